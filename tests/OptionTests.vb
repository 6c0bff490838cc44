''' <summary>The command-line options, result reporting and exit, through the program's own start.</summary>
Public Class OptionTests
    Private Shared ReadOnly Property Settings As Bootloader.My.MySettings
        Get
            ' This is the same shared settings object the program reads, so values set here before
            ' Run are the ones the program starts with.
            Return Bootloader.My.MySettings.Default
        End Get
    End Property

    <Fact>
    Public Sub LastComArgumentIsThePortInsteadOfTheList()
        Using Run As New ProgramRun("101 application 78 4 0")
            ' The saved port is cleared so only the arguments can name it; of two COM arguments
            ' the last is used, and the first never appears in the messages.
            Settings.CommPort = ""
            Run.Run({"COM9", "com1"}, AddressOf Started)
            Assert.Contains("Port COM1 opened", Run.Messages)
            Assert.DoesNotContain("COM9", Run.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub CloseWhenDoneEndsTheProgramAfterASuccessfulUpload()
        Using Run As New ProgramRun("101 application 78 4 0")
            Run.Run({"COM1", "CLOSEWHENDONE"}, ProgramFile(Run.HexFile(101, 40)), EndsByItself)
            ' ProgramRun's constructor resets this flag, so True can only come from this run.
            Assert.True(OverallSuccess)
            Assert.True(Run.SensorSaid("programming done"))
        End Using
    End Sub

    <Fact>
    Public Sub FactoryVersionShowsItsToolsAndOffersToEndOnAnException()
        Using Run As New ProgramRun("101 application 78 4 0")
            Run.Run({"COM1"},
                    OnceStarted(Sub(Form)
                        ' Without a factory argument the client area ends before the utilities
                        ' group and the message list, so both lie outside it.
                        Assert.DoesNotContain("Factory Version", Form.Text)
                        Assert.True(Form.ClientSize.Width <= Form.gbUtilities.Left)
                        Assert.True(Form.ClientSize.Height <= Form.lstMessages.Top)
                    End Sub))
        End Using
        Using Run As New ProgramRun("101 application 78 4 0")
            ' Answering Yes to this title lets the exception end the program, which EndsByItself
            ' waits for.
            Run.Answers("Exception Encountered (Factory Version)") = "Yes"
            Run.Run({"COM1", "FACTORY5550100123"},
                    OnceStarted(Sub(Form)
                        Assert.Contains("Factory Version", Form.Text)
                        Assert.True(Form.ClientSize.Width >= Form.gbUtilities.Right)
                        Assert.True(Form.ClientSize.Height >= Form.lstMessages.Bottom)
                        ' An ID tag that is not a number makes the status request fail.
                        Form.txtIDTag.Text = "x"
                        Form.btnStatusRequest.PerformClick()
                    End Sub), EndsByItself)
            ' Two boxes are expected, both under the same title.
            Assert.Equal({"Exception Encountered (Factory Version)", "Exception Encountered (Factory Version)"}, Run.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub LogErrorsWritesTheErrorLogBesideTheProgram()
        Dim LogFile As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "BootloaderErrorLog.txt")
        Dim BadTag As Func(Of frmMain, Boolean) = OnceStarted(Sub(Form)
                                                                  Form.txtIDTag.Text = "x"
                                                                  Form.btnStatusRequest.PerformClick()
                                                              End Sub)
        ' The log is deleted first so the checks below see only what these two runs write.
        File.Delete(LogFile)
        Using Run As New ProgramRun("101 application 78 4 0")
            Run.Run({"COM1"}, BadTag)
        End Using
        ' Without LOGERRORS the same failure writes no log.
        Assert.False(File.Exists(LogFile))
        Using Run As New ProgramRun("101 application 78 4 0")
            Run.Run({"COM1", "LOGERRORS"}, BadTag)
        End Using
        Dim Log As String = File.ReadAllText(LogFile)
        Assert.StartsWith(Path.GetDirectoryName(Application.ExecutablePath), Log)
        Assert.Contains("Procedure: SendStatusRequest", Log)
        ' 13 is Visual Basic's type-mismatch error number, matching the non-numeric tag.
        Assert.Contains("Error Number = 13", Log)
    End Sub

    <Fact>
    Public Sub CrystalMHzSetsTheBaudDivisor()
        Dim ChangeBaud As Func(Of frmMain, Boolean) = OnceStarted(Sub(Form) Form.btnChangeBaud.PerformClick())
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Run({"COM1", "FACTORY5550100123", "CrystalMHz=16"}, ChangeBaud, Function(Form) Run.SensorSaid("baud divisor (BRG) 10"))
        End Using
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            ' A crystal value that is not a number gives a different divisor than 16 does.
            Run.Run({"COM1", "FACTORY5550100123", "CrystalMHz=sixteen"}, ChangeBaud, Function(Form) Run.SensorSaid("baud divisor (BRG) 21"))
        End Using
    End Sub

    <Fact>
    Public Sub ResultIsReportedUnderTheAppTitle()
        ' Reads the result that the program stores under the application name that APPTITLE
        ' chooses.
        Dim Result As Func(Of String, String) = Function(Title) GetSetting(Title, "UserSelections", "BootloaderCode")
        SaveSetting("Omega Sensors", "UserSelections", "BootloaderCode", "0")
        SaveSetting("SyrifenSonic Software", "UserSelections", "BootloaderCode", "0")
        Using Run As New ProgramRun("101 application 78 4 0")
            ' Without APPTITLE a successful run leaves the value under both names at 0.
            Run.Run({"COM1"}, PressProgram, AddressOf Programmed)
        End Using
        Assert.Equal("0", Result("Omega Sensors"))
        Assert.Equal("0", Result("SyrifenSonic Software"))

        ' The percent complete while the lines go, then 101 on close after success.
        Dim Seen As New List(Of Integer)
        Using Run As New ProgramRun("101 application 78 4 0")
            Run.Run({"COM1", "APPTITLE=OMEGA"}, ProgramFile(Run.HexFile(101, 40)),
                    Function(Form)
                        Dim Value As Integer = CInt(Result("Omega Sensors"))
                        ' Each tick samples the value, and only new values up to 100 are kept, so
                        ' Seen lists the percentages in the order they appeared.
                        If Value <= 100 AndAlso (Seen.Count = 0 OrElse Seen.Last() <> Value) Then Seen.Add(Value)
                        Return Programmed(Form)
                    End Function)
        End Using
        Assert.Equal("101", Result("Omega Sensors"))
        ' With 42 lines sent, at least three samples are expected, each at least 5 above the one
        ' before.
        Assert.True(Seen.Count >= 3, String.Join(" ", Seen))
        For I As Integer = 1 To Seen.Count - 1
            Assert.True(Seen(I) >= Seen(I - 1) + 5, String.Join(" ", Seen))
        Next

        ' 103 when a run starts (here one the user stops), then 102 on close.
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Run({"COM1", "APPTITLE=SYRIFEN"}, ProgramFile(Run.HexFile(101, 1, EndRecord:=False)),
                    Function(Form) Result("SyrifenSonic Software") = "103")
        End Using
        Assert.Equal("102", Result("SyrifenSonic Software"))
    End Sub

    <Fact>
    Public Sub ExitClosesThePortAndEndsTheProgramAndTheChosenSettingsLast()
        ' The file is kept outside the run folder, which Dispose deletes, so the saved path still
        ' exists for the second run.
        Dim FilePath As String = Path.Combine(Path.GetTempPath(), "exit-test.hex")
        Dim Port As String = Nothing
        Dim Closed As frmMain = Nothing
        Using Run As New ProgramRun("101 application 78 4 0")
            ' A known saved baud rate means 38400 afterwards can only come from this run.
            Settings.Baud = "9600"
            Settings.Save()
            File.Copy(Run.HexFile(101, 1), FilePath, True)
            Port = Path.Combine(Run.Folder, "COM1")
            ' The file dialog titled Open is answered by typing this path into it.
            Run.Answers("Open") = FilePath
            Run.Run({},
                    ChoosePort(Port),
                    OnceStarted(Sub(Form)
                        Form.cbbBaudRates.SelectedItem = "38400"
                        Form.btnBrowse.PerformClick()
                        Closed = Form
                        Form.btnExit.PerformClick()
                    End Sub), EndsByItself)
        End Using
        Assert.True(Closed.IsDisposed)
        ' The port field is private, so it is read by reflection from the closed form.
        Dim SerialPort As Object = GetType(frmMain).GetField("_SerialPort", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Closed)
        Assert.False(SerialPort.IsOpen)
        ' Reload rereads the stored values, showing that exit saved them.
        Settings.Reload()
        Assert.Equal(Port, Settings.CommPort)
        Assert.Equal("38400", Settings.Baud)
        Assert.Equal(FilePath, Settings.LastHexFilePath)

        ' The next start, with a sensor whose code has no embedded image, shows what was saved.
        Using Run As New ProgramRun("200 application 78 4 0")
            ' Code 200 has no embedded image, so the saved path and baud rate show unchanged.
            Run.Run({"COM1"}, Function(Form) Form.txtHexFilePath.Text = FilePath AndAlso Form.cbbBaudRates.Text = "38400")
        End Using
        File.Delete(FilePath)
    End Sub
End Class
