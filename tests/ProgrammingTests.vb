''' <summary>Program Sensor, pressed as a user presses it, with the sensor's stand-in.</summary>
Public Class ProgrammingTests
    <Fact>
    Public Sub EmbeddedImageIsProgrammedThroughTheBootloader()
        ' The sensor starts in application mode, so programming must first switch it into the
        ' bootloader before any record is sent.
        Using Run As New ProgramRun("101 application 78 4 0")
            Dim ProgressBar As Integer
            Run.Run({"COM1"}, PressProgram,
                    Function(Form)
                        ' The value is copied on each check because that is the only place the
                        ' form is in reach; asserting it above zero afterwards shows the progress
                        ' bar moved during the upload.
                        ProgressBar = Form.pbBL.Value
                        Return Programmed(Form)
                    End Function)
            Assert.True(Run.SensorSaid("entered the bootloader"))
            Assert.Contains("Sensor confirmed requested baud rate.", Run.Messages)
            ' The three records of the embedded image must appear in order, each followed by a
            ' newline and then the final report; SensorOutput is shown if the check fails.
            Assert.True(Run.SensorSaid("line 0: :020000000000FE" & vbLf & "line 1: :027DBC00654E12" & vbLf &
                                       "line 2: :00000001FF" & vbLf & "programming done"), Run.SensorOutput)
            Assert.True(ProgressBar > 0)
        End Using
        ' Here the sensor is already in the bootloader, so the enter-bootloader command 135 must
        ' not be sent.
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Run({"COM1"}, PressProgram, AddressOf Programmed)
            Assert.True(Run.SensorSaid("programming done"))
            Assert.False(Run.SensorSaid("command 135"))
        End Using
    End Sub

    <Fact>
    Public Sub BrowsedHexFileIsProgrammedLineByLine()
        Using Run As New ProgramRun("101 application 78 4 0")
            Dim FilePath As String = Run.HexFile(101, 40)
            Run.Answers("Open") = FilePath
            Dim Settings = Bootloader.My.MySettings.Default
            ' Mono's dialog opens nothing from the default c:\, which is no folder here.
            Settings.InitialBrowseFolder = Path.GetTempPath()
            Run.Run({"COM1"},
                    OnceStarted(Sub(Form)
                        ' The Open dialog is answered with FilePath through Run.Answers, so the
                        ' text box and both saved settings must take that path and its folder.
                        Form.btnBrowse.PerformClick()
                        Assert.Equal(FilePath, Form.txtHexFilePath.Text)
                        Assert.Equal(FilePath, Settings.LastHexFilePath)
                        Assert.Equal(Run.Folder, Settings.InitialBrowseFolder)
                        Assert.True(Form.btnProgram.Enabled)
                        Form.btnProgram.PerformClick()
                    End Sub),
                    Function(Form)
                        If Not Programmed(Form) Then Return False
                        ' A file made with 40 leaves the bar at 40 out of a maximum of 41 once
                        ' programming is reported.
                        Assert.Equal(41, Form.pbBL.Maximum)
                        Assert.Equal(40, Form.pbBL.Value)
                        Return True
                    End Function)
            Dim Lines As String() = File.ReadAllLines(FilePath)
            For I As Integer = 0 To Lines.Length - 1
                ' The trailing newline makes each record match whole, so a record that is only a
                ' prefix of the one sent can't pass.
                Assert.True(Run.SensorSaid("line " & I & ": " & Lines(I) & vbLf), "line " & I)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FileForAnotherModelIsRefusedUnlessTheFactoryVersionSaysYes()
        Using Run As New ProgramRun("101 application 78 4 0")
            ' Nobody answers the mismatch box, so it is refused: neither the enter-bootloader
            ' command nor any record may reach the sensor.
            Run.Run({"COM1"}, ProgramFile(Run.HexFile(102, 1)))
            Assert.Contains("File/Sensor Mismatch", Run.Boxes)
            Assert.False(Run.SensorSaid("command 135"))
            Assert.False(Run.SensorSaid("line "))
        End Using
        Using Run As New ProgramRun("101 application 78 4 0")
            Run.Answers("File/Sensor Mismatch") = "Yes"
            ' The file is built for 102 while the sensor reports 101; with the FACTORY argument
            ' and a Yes answer the upload runs to the end.
            Run.Run({"COM1", "FACTORY5550100123"}, ProgramFile(Run.HexFile(102, 1)), AddressOf Programmed)
            Assert.True(Run.SensorSaid("programming done"))
        End Using
    End Sub

    <Fact>
    Public Sub FileWithoutEndRecordIsSentOnlyWhenTheUserSaysYes()
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Run({"COM1"}, ProgramFile(Run.HexFile(101, 1, EndRecord:=False)))
            Assert.Contains("Suspicious File", Run.Boxes)
            Assert.False(Run.SensorSaid("start bootloading"))
        End Using
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Answers("Suspicious File") = "Yes"
            Run.Run({"COM1"}, ProgramFile(Run.HexFile(101, 1, EndRecord:=False)), Function(Form) Run.SensorSaid("line 1: "))
        End Using
    End Sub

    <Fact>
    Public Sub MissingFileAndBadRecordFailWithoutSuccess()
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Run({"COM1"}, ProgramFile(Path.Combine(Run.Folder, "missing.hex")))
            Assert.Contains("File Problem", Run.Boxes)
            Assert.False(Run.SensorSaid("start bootloading"))
        End Using
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Dim FilePath As String = Run.HexFile(101, 2)
            Dim Lines As String() = File.ReadAllLines(FilePath)
            ' In Intel HEX the last two characters are the record's checksum, so replacing them
            ' with 00 makes the second record fail its check.
            Lines(1) = Lines(1).Substring(0, Lines(1).Length - 2) & "00"
            File.WriteAllLines(FilePath, Lines)
            ' The run waits for both the failure box and the Program button being enabled again.
            Run.Run({"COM1"}, ProgramFile(FilePath), Function(Form) Run.Boxes.Contains("SENSOR NOT PROGRAMMED") AndAlso Form.btnProgram.Enabled)
            Assert.True(Run.SensorSaid("programming failed"))
            ' A failed record must leave the overall result false.
            Assert.False(OverallSuccess)
        End Using
    End Sub

    <Fact>
    Public Sub SensorThatAnswersIsProgrammedWhenTheMessageListIsLong()
        ' About what ten uploads leave in the list: under Mono each message then takes tens of
        ' milliseconds, and a reply and a timer's tick can be handled in one DoEvents call.
        Using Run As New ProgramRun("101 application 78 4 0")
            Run.Run({"COM1"},
                    OnceLooking(Sub(Form) Form.lstMessages.Items.AddRange(Enumerable.Range(1, 1000).Cast(Of Object).ToArray())),
                    PressProgram,
                    Function(Form) Programmed(Form) AndAlso Not Form.ProgButtonClickHandlerInProgress,
                    Function(Form)
                        ' A sensor that has gone still gets the box, also after a good upload.
                        Run.Socat.Kill()
                        Form.btnOrigProg.PerformClick()
                        Return True
                    End Function)
            Assert.True(Run.SensorSaid("programming done"))
            Assert.Equal({"Non Responsive Sensor"}, Run.Boxes)
        End Using
    End Sub
End Class
