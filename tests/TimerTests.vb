Public Class TimerTests
    <Fact>
    Public Sub WaitUSecsWaitsAtLeastTheGivenMicroseconds()
        Using form As New Bootloader.frmMain
            form.InitializePrecisionTimer()
            Dim watch As Stopwatch = Stopwatch.StartNew()
            form.WaitUSecs(50000)
            Assert.True(watch.Elapsed.TotalMilliseconds >= 50, watch.Elapsed.ToString())
        End Using
    End Sub
End Class
