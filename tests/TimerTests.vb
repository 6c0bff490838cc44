''' <summary>
''' Checks, on the program's thread, that WaitUSecs after InitializePrecisionTimer blocks at least
''' as long as asked: 50000 microseconds must take at least 50 milliseconds by a Stopwatch.
''' </summary>
Public Class TimerTests
    <Fact>
    Public Sub WaitUSecsWaitsAtLeastTheGivenMicroseconds()
        ProgramRun.OnProgramThread(
            Sub()
                Using form As New frmMain
                    form.InitializePrecisionTimer()
                    Dim watch As Stopwatch = Stopwatch.StartNew()
                    form.WaitUSecs(50000)
                    Assert.True(watch.Elapsed.TotalMilliseconds >= 50, watch.Elapsed.ToString())
                End Using
            End Sub)
    End Sub
End Class
