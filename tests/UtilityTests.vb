''' <summary>The factory version's utilities, each button's exchange with the sensor's stand-in.</summary>
Public Class UtilityTests
    ' Clears the message list, presses the button and returns True.
    Private Shared Function Press(ByVal Form As frmMain, ByVal Button As Button) As Boolean
        ' Clearing first means text left in the list by earlier steps can't satisfy the check that
        ' follows.
        Form.lstMessages.Items.Clear()
        Button.PerformClick()
        Return True
    End Function

    <Fact>
    Public Sub ApplicationCodeCommandsCarryTheIDTag()
        ' The response expected after the status request ends in 7, the same value typed into the
        ' ID tag box below.
        Using Run As New ProgramRun("101 application 78 4 7")
            Run.Run({"COM1", "FACTORY5550100123"},
                    Function(Form) Started(Form),
                    Function(Form)
                        Form.txtIDTag.Text = "7"
                        Return Press(Form, Form.btnStatusRequest)
                    End Function,
                    Function(Form) Shows(Form, "Response: 170 3 101 78 7"),
                    Function(Form)
                        Form.txtIDTag.Text = "5"
                        Return Press(Form, Form.btnEnterBootloader)
                    End Function,
                    Function(Form) Run.SensorSaid("command 135 for ID tag 5 ignored"),
                    Function(Form)
                        Assert.False(Shows(Form, "Sensor Verified"))
                        Form.txtIDTag.Text = "0"
                        Return Press(Form, Form.btnEnterBootloader)
                    End Function,
                    Function(Form) Shows(Form, "Sensor Verified it is entering the Bootloader"),
                    Function(Form) Press(Form, Form.btn19200Baud) AndAlso Shows(Form, "19200 baud, Port COM1 opened"),
                    Function(Form)
                        ' The button's text toggles with each press, and the second press must
                        ' also stop tmrDetectSensor.
                        Press(Form, Form.btnConstantStatusRequests)
                        Assert.Equal("&Disable Constant Status Requests", Form.btnConstantStatusRequests.Text)
                        Return True
                    End Function,
                    Function(Form) Shows(Form, "Response: 170 132 252 253 254"),
                    Function(Form)
                        Press(Form, Form.btnConstantStatusRequests)
                        Assert.Equal("&Enable Constant Status Requests", Form.btnConstantStatusRequests.Text)
                        Assert.False(Form.tmrDetectSensor.Enabled)
                        Return True
                    End Function)
        End Using
    End Sub

    <Fact>
    Public Sub BootloaderCommandsAndSingleBytes()
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Run({"COM1", "FACTORY5550100123"},
                    Function(Form) Started(Form) AndAlso Press(Form, Form.btnBLverRequest),
                    Function(Form) Shows(Form, "Bootloader Version = 4."),
                    Function(Form) Press(Form, Form.btnChangeBaud),
                    Function(Form) Shows(Form, "Sensor confirmed requested baud rate."),
                    Function(Form) Press(Form, Form.btnSensorCode),
                    Function(Form) Shows(Form, "Sensor Code = 101."),
                    Function(Form)
                        ' 0x89 in hex and then 137, its checksum, in decimal: the bootloader's
                        ' version request, sent a byte at a time.
                        Form.txtByteToSend.Text = "x89"
                        Press(Form, Form.btnSendByte)
                        Form.txtByteToSend.Text = "137"
                        ' PerformClick rather than Press keeps the list, so the reply to the two
                        ' bytes isn't cleared between them.
                        Form.btnSendByte.PerformClick()
                        Return True
                    End Function,
                    Function(Form) Shows(Form, "Serial Byte = 141"),
                    Function(Form)
                        ' 256 does not fit in a byte, so the factory version must show its
                        ' exception box and never report the byte as sent.
                        Form.txtByteToSend.Text = "256"
                        Return Press(Form, Form.btnSendByte)
                    End Function)
            Assert.True(Run.SensorSaid("baud divisor (BRG) 21"))
            Assert.Contains("Exception Encountered (Factory Version)", Run.Boxes)
            Assert.DoesNotContain("256 sent", Run.Messages)
        End Using
    End Sub
End Class
