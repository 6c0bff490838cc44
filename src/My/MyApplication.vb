' Resets a group of shared frmMain settings to defaults when the application starts, then reads
' each command-line argument and overrides those settings by matching uppercased tokens. Where two
' arguments set the same value, the later one wins. The shutdown handler does nothing.
Namespace My
    
    Partial Friend Class MyApplication
        
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup

            ' Defaults come first so any setting not named on the command line still has a known
            ' value.
            frmMain.CommPortFromCLO = ""
            frmMain.CloseWhenDone = False
            frmMain.FactoryVersion = False
            frmMain.LogErrors = False
            frmMain.SyrifenSensor = True
            frmMain.M300AppTitle = ""
            frmMain.OmegaSensor = False
            frmMain.CrystalMHz = 20

            Try
                For Each Str As String In My.Application.CommandLineArgs
                    ' Uppercasing makes every match case-insensitive; it changes only the loop
                    ' variable, not the argument collection.
                    Str = UCase(Str)
                    If Str = "CLOSEWHENDONE" Then
                        frmMain.CloseWhenDone = True
                    End If
                    If Str = "FACTORY5550100123" Then
                        frmMain.FactoryVersion = True
                    End If
                    ' Any token starting with COM is stored whole, so "com3" becomes "COM3".
                    If Mid(Str, 1, 3) = "COM" Then
                        frmMain.CommPortFromCLO = Str
                    End If
                    If Str = "LOGERRORS" Then
                        frmMain.LogErrors = True
                    End If
                    If Mid(Str, 1, 9) = "APPTITLE=" Then
                        ' Only characters 10 to 14 are compared, so "APPTITLE=OMEGA2" also
                        ' matches; an unrecognised title leaves the defaults.
                        If Mid(Str, 10, 5) = "OMEGA" Then
                            frmMain.OmegaSensor = True
                            ' Omega and Syrifen are exclusive, so Omega clears the Syrifen
                            ' default.
                            frmMain.SyrifenSensor = False
                            frmMain.M300AppTitle = "Omega Sensors"
                        End If
                        If Mid(Str, 10, 7) = "SYRIFEN" Then
                            frmMain.SyrifenSensor = True
                            frmMain.M300AppTitle = "SyrifenSonic Software"
                        End If

                    End If
                    If Mid(Str, 1, 11) = UCase("CrystalMHz=") Then
                        Try
                            ' Takes everything after the 11-character prefix: "CRYSTALMHZ=16"
                            ' gives 16, while "CRYSTALMHZ=" or "CRYSTALMHZ=ABC" makes CInt throw
                            ' and falls back to 20.
                            frmMain.CrystalMHz = CInt(Mid(Str, 12, Len(Str) - 11))
                        Catch ex As Exception
                            frmMain.CrystalMHz = 20 ' default to 20 MHz for those times when the command line parameter is invalid
                        End Try

                    End If
                Next

            Catch ex As Exception
                '' do nothing
            End Try

        End Sub

        ''' <summary>
        ''' Nothing runs at shutdown, so settings chosen at startup are not saved here.
        ''' </summary>
        Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown

        End Sub
    End Class
End Namespace
