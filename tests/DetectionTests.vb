''' <summary>Start and sensor detection, through the program's own start and the sensor's stand-in.</summary>
Public Class DetectionTests
    <Fact>
    Public Sub ApplicationCodeIsDetectedAndItsCodeReadThroughCommand5()
        Using Run As New ProgramRun("101 application 78 4 0")
            Run.Run({"COM1"},
                    OnceStarted(Sub(Form)
                        Assert.Equal("YES", Form.lblSensorDetectedYesNo.Text)
                        Assert.Equal(Drawing.Color.LightGreen, Form.lblSensorDetectedYesNo.BackColor)
                        Assert.True(Form.btnProgram.Enabled)
                        Assert.Equal("PulStar V 95 ver78.hex", Form.txtHexFilePath.Text)
                    End Sub))
            Assert.Contains("Sensor Description Code of 101 received", Run.Messages)
            Assert.True(Run.SensorSaid("command 5"))
        End Using
    End Sub

    <Fact>
    Public Sub BootloaderIsDetectedAndItsCodeReadThrough0x82()
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Run({"COM1"}, Function(Form) Started(Form) AndAlso Form.txtHexFilePath.Text = "PulStar V 95 ver78.hex")
            Assert.Contains("Sensor's Bootloader is running", Run.Messages)
            Assert.Contains("Sensor Code = 101.", Run.Messages)
            Assert.Contains("Bootloader Version = 4.", Run.Messages)
            Assert.False(Run.SensorSaid("command 5"))
        End Using
        ' 0x82 and a code from 126 on sum past a byte.
        Using Run As New ProgramRun("141 bootloader 76 4 0")
            Run.Run({"COM1"}, Function(Form) Started(Form) AndAlso Form.txtHexFilePath.Text = "PulStar I 95 ver76.hex")
            Assert.Contains("Sensor Code = 141.", Run.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareFrom100OnPicksTheNewImageNamedForTheSensorMaker()
        Using Run As New ProgramRun("101 application 102 4 0")
            Run.Run({"COM1"}, Function(Form) Started(Form) AndAlso Form.txtHexFilePath.Text = "PulStar V 95 ver102.hex")
        End Using
        Using Run As New ProgramRun("101 application 102 4 0")
            ' With APPTITLE=OMEGA the same sensor expects a differently named file whose version
            ' is no longer the firmware's 102.
            Run.Run({"COM1", "APPTITLE=OMEGA"}, Function(Form) Started(Form) AndAlso Form.txtHexFilePath.Text = "LVU33A ver101.hex")
        End Using
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgramWhileNoSensorAnswers()
        ' EndsByItself leaves ending to the Exit press; the port error box gets No or its only
        ' button, and its title is kept in Boxes.
        Using Run As New ProgramRun("101 application 78 4 0")
            ' No COM2 here: the port does not open and start-up waits for a status reply.
            Run.Run({"COM2"}, OnceLooking(Sub(Form) Form.btnExit.PerformClick()), EndsByItself)
            Assert.Contains("Comm Port Problem", Run.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub UnknownSensorCodeKeepsTheLastHexFile()
        Using Run As New ProgramRun("200 application 78 4 0")
            Dim HexPath As String = Path.Combine(Run.Folder, "last.hex")
            ' An end record alone gives the setting a real file to point at.
            File.WriteAllText(HexPath, ":00000001FF")
            Bootloader.My.MySettings.Default.LastHexFilePath = HexPath
            ' Code 200 selects no embedded image, so the path box keeps the saved last file.
            Run.Run({"COM1"}, Function(Form) Started(Form) AndAlso Form.txtHexFilePath.Text = HexPath)
            Assert.Contains("Sensor Description Code of 200 received", Run.Messages)
        End Using
    End Sub
End Class
