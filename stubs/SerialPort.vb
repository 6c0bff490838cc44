' Stand-in for System.IO.Ports.SerialPort, compiled into the program only off Windows (see
' src/Bootloader.vbproj), where it takes the place of Mono's class. Mono's class cannot serve: it
' throws on ReceivedBytesThreshold, never raises DataReceived and cannot open a pseudo-terminal.
' This one does the real work on the file that PortName names, a tty such as socat's
' pseudo-terminal, or a file of that name in the working folder. Only the members frmMain calls.
Namespace Global.System.IO.Ports

    Public Class SerialPort
        Public Event DataReceived As SerialDataReceivedEventHandler

        Public Property ReceivedBytesThreshold As Integer = 1
        Public Property PortName As String = "COM1"
        Public Property BaudRate As Integer = 9600      ' kept as set: a pseudo-terminal has no line speed
        Public Property Parity As Parity = Parity.None
        Public Property DataBits As Integer = 8
        Public Property StopBits As StopBits = StopBits.One
        Public Property ReadBufferSize As Integer = 4096

        ' Mono cannot wake a read blocked on a closed file, and a stale reader would swallow the
        ' next reply. So one open file, with its reader thread, is kept for each port across Close
        ' and Open; Close only stops this port from taking what arrives.
        Private Shared ReadOnly OpenFiles As New Dictionary(Of String, PortFile)
        Private PortFile As PortFile

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return PortFile IsNot Nothing AndAlso PortFile.Owner Is Me
            End Get
        End Property

        Public Sub Open()
            If IsOpen Then Throw New InvalidOperationException("The port is already open.")
            Dim FullPath As String = Path.GetFullPath(PortName)
            SyncLock OpenFiles
                If Not OpenFiles.TryGetValue(FullPath, PortFile) OrElse PortFile.Ended Then
                    PortFile = New PortFile(FullPath)
                    OpenFiles(FullPath) = PortFile
                End If
            End SyncLock
            PortFile.Attach(Me)
        End Sub

        Public Sub Close()
            If IsOpen Then PortFile.Attach(Nothing)
        End Sub

        Public ReadOnly Property BytesToRead As Integer
            Get
                CheckOpen()
                SyncLock PortFile
                    Return PortFile.Received.Count
                End SyncLock
            End Get
        End Property

        Public Sub DiscardInBuffer()
            CheckOpen()
            SyncLock PortFile
                PortFile.Received.Clear()
            End SyncLock
        End Sub

        Public Sub Write(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer)
            CheckOpen()
            PortFile.Writer.Write(Buffer, Offset, Count)
            PortFile.Writer.Flush()
        End Sub

        ' Waits for a byte, as the real class does with no read timeout.
        Public Function ReadByte() As Integer
            CheckOpen()
            SyncLock PortFile
                While PortFile.Received.Count = 0
                    Threading.Monitor.Wait(PortFile)
                    CheckOpen()
                End While
                Return PortFile.Received.Dequeue()
            End SyncLock
        End Function

        Private Sub CheckOpen()
            If Not IsOpen Then Throw New InvalidOperationException("The port is closed.")
        End Sub

        ' Runs on a thread-pool thread, as the real class raises the event. A queued call can
        ' come after the bytes were read by an earlier one, and then there is nothing to report.
        Friend Sub RaiseDataReceived(ByVal State As Object)
            If IsOpen AndAlso BytesToRead >= ReceivedBytesThreshold Then RaiseEvent DataReceived(Me, Nothing)
        End Sub
    End Class

    ' One port's open file: an unbuffered stream for reading, read by its own thread, and another
    ' for writing (one stream used from two threads lost replies).
    Friend Class PortFile
        Friend ReadOnly Reader, Writer As FileStream
        Friend ReadOnly Received As New Queue(Of Byte)
        Friend Owner As SerialPort
        Friend Ended As Boolean

        Friend Sub New(ByVal FullPath As String)
            Reader = New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
            Writer = New FileStream(FullPath, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            Dim ReaderThread As New Threading.Thread(AddressOf ReadLoop)
            ReaderThread.IsBackground = True
            ReaderThread.Start()
        End Sub

        Friend Sub Attach(ByVal Port As SerialPort)
            SyncLock Me
                Owner = Port
                Received.Clear()
                Threading.Monitor.PulseAll(Me)
            End SyncLock
        End Sub

        Private Sub ReadLoop()
            Dim Buffer(4095) As Byte
            Try
                Do
                    Dim Count As Integer = Reader.Read(Buffer, 0, Buffer.Length)
                    If Count = 0 Then
                        ' A plain file may grow later; a tty whose other end has gone has ended.
                        If Not Reader.CanSeek Then Exit Do
                        Threading.Thread.Sleep(10)
                    Else
                        Dim Port As SerialPort
                        SyncLock Me
                            Port = Owner
                            ' Bytes that arrive while the port is closed are dropped.
                            If Port IsNot Nothing Then
                                For I As Integer = 0 To Count - 1
                                    Received.Enqueue(Buffer(I))
                                Next
                                Threading.Monitor.PulseAll(Me)
                            End If
                        End SyncLock
                        If Port IsNot Nothing Then Threading.ThreadPool.QueueUserWorkItem(AddressOf Port.RaiseDataReceived)
                    End If
                Loop
            Catch ex As Exception
            End Try
            Ended = True
        End Sub
    End Class
End Namespace
