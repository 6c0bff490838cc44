''' <summary>
''' Puts the sensor's stand-in behind a pseudo-terminal named COM1 in a new working folder, runs the
''' program as its own start does (My.MyApplication.Main) and drives it from a Windows Forms timer:
''' each step is tried on every tick until it returns True. Message boxes are answered with the
''' button that Answers names for their title (else No, or their only button), and their titles
''' are kept in Boxes.
''' </summary>
Friend Class ProgramRun
    Implements IDisposable

    Friend ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Friend ReadOnly Answers As New Dictionary(Of String, String)
    Friend ReadOnly Boxes As New List(Of String)
    Friend Messages As String = ""
    Friend ReadOnly Socat As Process
    Private ReadOnly SensorLog As New Text.StringBuilder

    Friend Sub New(ByVal SensorArgs As String)
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        Dim Sensor As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sensor.exe")
        Dim Info As New ProcessStartInfo("socat", "pty,raw,echo=0,link=COM1 ""EXEC:mono " & Sensor & " " & SensorArgs & """")
        Info.UseShellExecute = False
        Info.RedirectStandardError = True
        Socat = Process.Start(Info)
        AddHandler Socat.ErrorDataReceived, Sub(s, e) Append(e.Data)
        Socat.BeginErrorReadLine()
        Dim Deadline As Date = Now.AddSeconds(10)
        While Not SensorSaid("sensor code") And Now < Deadline
            Thread.Sleep(50)
        End While
        OnProgramThread(Sub() OverallSuccess = False)
    End Sub

    Private Sub Append(ByVal Line As String)
        SyncLock SensorLog
            SensorLog.AppendLine(Line)
        End SyncLock
    End Sub

    ''' <summary>What the stand-in has written to standard error so far.</summary>
    Friend ReadOnly Property SensorOutput As String
        Get
            SyncLock SensorLog
                Return SensorLog.ToString()
            End SyncLock
        End Get
    End Property

    Friend Function SensorSaid(ByVal Text As String) As Boolean
        Return SensorOutput.Contains(Text)
    End Function

    ''' <summary>
    ''' Runs the program with these arguments until every step has returned True and the program
    ''' has ended. The window is closed after the last step if it is still open; a program that
    ''' ends before its steps are done fails, unless the step is EndsByItself.
    ''' </summary>
    Friend Sub Run(ByVal Args() As String, ByVal ParamArray Steps() As Func(Of frmMain, Boolean))
        Dim StepIndex As Integer = 0
        Dim Failure As String = Nothing
        Try
            OnProgramThread(
            Sub()
                ' Two timers: under Mono a timer does not tick again while its own tick runs, and a
                ' step may be waiting on a message box.
                Dim Answerer As New Windows.Forms.Timer With {.Interval = 50}
                AddHandler Answerer.Tick, Sub() AnswerBoxes()
                Dim Driver As New Windows.Forms.Timer With {.Interval = 50}
                Dim Deadline As Date = Now.AddSeconds(60)
                Dim Last As frmMain = Nothing
                AddHandler Driver.Tick,
                    Sub()
                        Dim Form As frmMain = Application.OpenForms.OfType(Of frmMain).FirstOrDefault()
                        ' Mono loses the quit of a main window closed inside a nested DoEvents, which
                        ' Windows keeps: once the window is disposed, the message loop is ended here.
                        If Form Is Nothing AndAlso Last IsNot Nothing AndAlso Last.IsDisposed Then Application.ExitThread()
                        If Form Is Nothing Then Exit Sub
                        Last = Form
                        Messages = String.Join(vbLf, Form.lstMessages.Items.Cast(Of Object))
                        If Now > Deadline Then
                            Failure = "step " & StepIndex & " did not happen in time"
                            StepIndex = Steps.Length
                        End If
                        Try
                            If StepIndex < Steps.Length AndAlso Steps(StepIndex) IsNot Nothing AndAlso Steps(StepIndex)(Form) Then StepIndex += 1
                        Catch ex As Exception
                            Failure = "step " & StepIndex & ": " & ex.ToString()
                            StepIndex = Steps.Length
                        End Try
                        If StepIndex = Steps.Length Then Form.Close()
                    End Sub
                Answerer.Start()
                Driver.Start()
                Bootloader.My.MyApplication.Main(Args)
                Driver.Dispose()
                Answerer.Dispose()
                If Failure Is Nothing AndAlso StepIndex < Steps.Length AndAlso Steps(StepIndex) IsNot Nothing Then
                    Failure = "the program ended before step " & StepIndex
                End If
            End Sub)
        Catch ex As TimeoutException
            Failure = "the program did not end after step " & StepIndex
        End Try
        If Failure IsNot Nothing Then
            Throw New Xunit.Sdk.XunitException(Failure & vbLf & "Message boxes: " & String.Join(", ", Boxes) &
                                               vbLf & "Sensor: " & SensorOutput & vbLf & "Messages: " & Messages)
        End If
    End Sub

    ' Mono's Windows Forms posts every thread's work to the thread that first made a control, so
    ' everything that makes a control runs on this one thread, one job at a time.
    Private Shared ReadOnly Jobs As New Concurrent.BlockingCollection(Of Action)
    Private Shared ProgramThread As Thread

    Friend Shared Sub OnProgramThread(ByVal Job As Action)
        Dim Done As New ManualResetEventSlim
        Dim Failed As Exception = Nothing
        SyncLock Jobs
            If ProgramThread Is Nothing Then
                ' My.Settings saves itself when the My.Application of the thread that first reads it
                ' shuts down, so this thread reads it first.
                ProgramThread = New Thread(Sub()
                                               Dim Settings = Bootloader.My.MySettings.Default
                                               For Each Queued As Action In Jobs.GetConsumingEnumerable()
                                                   Queued()
                                               Next
                                           End Sub)
                ProgramThread.IsBackground = True
                ProgramThread.SetApartmentState(ApartmentState.STA)
                ProgramThread.Start()
            End If
        End SyncLock
        Jobs.Add(Sub()
                     Try
                         Job()
                     Catch ex As Exception
                         Failed = ex
                     End Try
                     Done.Set()
                 End Sub)
        If Not Done.Wait(90000) Then Throw New TimeoutException("the program did not end")
        If Failed IsNot Nothing Then Throw New Exception(Failed.Message, Failed)
    End Sub

    ' A message box under Mono is a form of its own; it is answered by pressing its button.
    Private Sub AnswerBoxes()
        For Each Box As Form In Application.OpenForms.Cast(Of Form).Where(Function(Open) Not TypeOf Open Is frmMain).ToList()
            Dim Title As String = Box.Text.Trim()
            Boxes.Add(Title)
            Dim Answer As String = Nothing
            If Not Answers.TryGetValue(Title, Answer) Then Answer = "No"
            Dim Buttons As List(Of Button) = Box.Controls.OfType(Of Button).ToList()
            Dim Chosen As Button = Buttons.FirstOrDefault(Function(B) B.Text.Replace("&", "") = Answer)
            Dim FileName As ComboBox = Box.Controls.OfType(Of ComboBox).FirstOrDefault(Function(C) C.DropDownStyle = ComboBoxStyle.DropDown)
            If Chosen IsNot Nothing Then
            ElseIf FileName IsNot Nothing Then
                ' A file dialog: the answer is the file's path, typed in and opened.
                FileName.Text = Answer
                Chosen = Buttons.First(Function(B) B.Text = "Open")
            Else
                Chosen = Buttons.First()
            End If
            Chosen.PerformClick()
        Next
    End Sub

    ''' <summary>
    ''' Writes a firmware file for the sensor code into the folder: Extra data records, then the
    ''' record at 7DBC that carries the code, then the end record unless told not to.
    ''' </summary>
    Friend Function HexFile(ByVal SensorCode As Byte, ByVal Extra As Integer, Optional ByVal EndRecord As Boolean = True) As String
        Dim Lines As New List(Of String)
        For I As Integer = 0 To Extra - 1
            Lines.Add(Record(I * 16, 0, CByte(I), 0))
        Next
        Lines.Add(Record(&H7DBC, 0, SensorCode, 1))
        If EndRecord Then Lines.Add(":00000001FF")
        Dim FilePath As String = Path.Combine(Folder, "firmware.hex")
        File.WriteAllLines(FilePath, Lines)
        Return FilePath
    End Function

    ' An Intel HEX record with its checksum.
    Private Shared Function Record(ByVal Address As Integer, ByVal RecordType As Integer, ByVal ParamArray Data() As Byte) As String
        Dim Bytes As New List(Of Byte) From {CByte(Data.Length), CByte(Address \ 256), CByte(Address Mod 256), CByte(RecordType)}
        Bytes.AddRange(Data)
        Bytes.Add(CByte((256 - Bytes.Sum(Function(B) CInt(B)) Mod 256) Mod 256))
        Return ":" & String.Concat(Bytes.Select(Function(B) B.ToString("X2")))
    End Function

    Friend Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = Path.GetTempPath()
        If Not Socat.HasExited Then Socat.Kill()
        Socat.WaitForExit(5000)
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>Steps for ProgramRun.Run.</summary>
Friend Module Steps
    ''' <summary>A step that waits for the program to end by itself.</summary>
    Friend ReadOnly EndsByItself As Func(Of frmMain, Boolean) = Nothing

    ''' <summary>Start-up is over: the path box has been filled.</summary>
    Friend Function Started(ByVal Form As frmMain) As Boolean
        Return Form.txtHexFilePath.Text <> ""
    End Function

    Friend Function Shows(ByVal Form As frmMain, ByVal Text As String) As Boolean
        Return Form.lstMessages.Items.Cast(Of Object).Any(Function(Item) Item.ToString().Contains(Text))
    End Function

    ''' <summary>
    ''' Once start-up looks for a sensor, adds the port to the list, as the list would show it, and
    ''' chooses it.
    ''' </summary>
    Friend Function ChoosePort(ByVal Port As String) As Func(Of frmMain, Boolean)
        Return OnceLooking(Sub(Form)
                               Form.cbbCOMPorts.Items.Add(Port)
                               Form.cbbCOMPorts.SelectedItem = Port
                           End Sub)
    End Function

    ''' <summary>A step that waits for start-up to look for a sensor, then does this once.</summary>
    Friend Function OnceLooking(ByVal Action As Action(Of frmMain)) As Func(Of frmMain, Boolean)
        Return Function(Form)
                   If Not Form.tmrDetectSensor.Enabled Then Return False
                   Action(Form)
                   Return True
               End Function
    End Function

    ''' <summary>A step that waits for start-up to be over, then does this once.</summary>
    Friend Function OnceStarted(ByVal Action As Action(Of frmMain)) As Func(Of frmMain, Boolean)
        Return Function(Form)
                   If Not Started(Form) Then Return False
                   Action(Form)
                   Return True
               End Function
    End Function

    Friend ReadOnly PressProgram As Func(Of frmMain, Boolean) = OnceStarted(Sub(Form) Form.btnProgram.PerformClick())

    ''' <summary>Types the path into the path box once start-up is over, then presses Program Sensor.</summary>
    Friend Function ProgramFile(ByVal FilePath As String) As Func(Of frmMain, Boolean)
        Return OnceStarted(Sub(Form)
                               Form.txtHexFilePath.Text = FilePath
                               Form.btnProgram.PerformClick()
                           End Sub)
    End Function

    Friend Function Programmed(ByVal Form As frmMain) As Boolean
        Return OverallSuccess AndAlso Form.btnProgram.Enabled
    End Function
End Module
