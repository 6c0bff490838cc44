''' <summary>Choosing the port and the baud rate in the window.</summary>
Public Class PortTests
    <Fact>
    Public Sub ChoosingPortAndBaudRateSavesThemAndOpensThePort()
        Using Run As New ProgramRun("101 application 78 4 0")
            Dim Port As String = Path.Combine(Run.Folder, "COM1")
            Dim Settings = Bootloader.My.MySettings.Default
            Settings.CommPort = ""
            ' No COM argument, so the list decides; the stand-in's port is chosen while start-up
            ' looks for a sensor.
            Run.Run({},
                    ChoosePort(Port),
                    AddressOf Started,
                    Function(Form)
                        Assert.Equal(Port, Settings.CommPort)
                        Form.cbbBaudRates.SelectedItem = "57600"
                        Form.btnRefreshPortList.PerformClick()
                        Assert.Equal(New Microsoft.VisualBasic.Devices.Ports().SerialPortNames.Count, Form.cbbCOMPorts.Items.Count)
                        Assert.DoesNotContain(Port, Form.cbbCOMPorts.Items.Cast(Of String))
                        Return True
                    End Function)
            Assert.Contains("Port " & Port & " opened", Run.Messages)
            Assert.Equal("57600", Settings.Baud)
        End Using
    End Sub
End Class
