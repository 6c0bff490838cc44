' Drives a serial firmware loader for a sensor from one form. It finds the sensor and learns
' whether its application or its bootloader is running and which code it reports. It then loads a
' hex image from disk or from an embedded resource, checks the image against that code, and feeds
' it line by line at a raised baud rate. Button and timer handlers send short framed commands, and
' SerialPort_DataReceived, run on the window thread, parses replies with a state machine keyed on
' ResponseExpected1stByte and sets shared flags such as BootloaderIsRunning, SensorCode and
' FwVersion. Sequential steps wait by pumping messages with Application.DoEvents until a flag
' changes or a one-shot timer (tmrWait, tmrSensorResponseTimeout) disables itself. Once the start
' command is answered, each line request from the sensor draws the next line until an end or
' failure frame arrives.
Imports System.IO

Partial Public Class frmMain
    ''' <summary>
    ''' Both counter calls fill a Large_Integer, a 64-bit count split into two 32-bit halves; a zero
    ''' return means the call failed, which only the frequency query checks.
    ''' </summary>
    Private Declare Function QueryPerformanceCounter Lib "kernel32" (ByRef lpPerformanceCount As Large_Integer) As Integer
    Private Declare Function QueryPerformanceFrequency Lib "kernel32" (ByRef lpFrequency As Large_Integer) As Integer
    ''' <summary>
    ''' Low half is declared first so the layout matches the 64-bit value the kernel writes;
    ''' CLargeToDbl recombines the halves.
    ''' </summary>
    Private Structure Large_Integer
        Dim LowBits As Integer
        Dim HighBits As Integer
    End Structure

    ''' <summary>
    ''' Holds the last kernel32 return value; only InitializePrecisionTimer tests it.
    ''' </summary>
    Dim Response As Integer
    Dim Ticks As Large_Integer
    ''' <summary>
    ''' LargeBase is the start mark set by StartTimer and LargeTime the latest reading; there is one
    ''' base, so any StartTimer call resets every measurement in progress.
    ''' </summary>
    Dim LargeBase As Large_Integer
    Dim LargeTime As Large_Integer
    Dim LargeFreq As Large_Integer
    ''' <summary>
    ''' Scratch values for the counter conversions, overwritten on each call.
    ''' </summary>
    Dim Base As Double
    Dim Time As Double
    Dim Freq As Double
    Dim TempLow, TempHigh As Double
    ''' <summary>
    ''' Counter ticks per microsecond, set by InitializePrecisionTimer; ElapsedTime divides by it,
    ''' so that call must come first. A 10,000,000 Hz counter gives 10.
    ''' </summary>
    Public TicksPerUsec As Double

    ''' <summary>
    ''' Busy-waits without pumping messages, so the window does not repaint and serial replies
    ''' handed to the window thread wait until it returns. It also moves the shared start mark.
    ''' </summary>
    Public Sub WaitUSecs(ByRef uSecs As Double)
        StartTimer()
        Do
        Loop While ElapsedTime() < uSecs
    End Sub
    ''' <summary>
    ''' Rereads the counter on each call and converts both marks to Double; 5,000 ticks since
    ''' StartTimer at 10 ticks per microsecond returns 500.
    ''' </summary>
    Friend Function ElapsedTime() As Double
        Response = QueryPerformanceCounter(LargeTime)
        Base = CLargeToDbl(LargeBase.LowBits, LargeBase.HighBits)
        Time = CLargeToDbl(LargeTime.LowBits, LargeTime.HighBits)
        Return (Time - Base) / TicksPerUsec   'Time since start of timing in usecs
    End Function
    ''' <summary>
    ''' Must run before ElapsedTime or WaitUSecs; frmMain_Load calls it first. Without a counter it
    ''' raises a numbered error, which the load handler's Catch reports. Returns the frequency in
    ''' ticks per second.
    ''' </summary>
    Friend Function InitializePrecisionTimer() As Double
        Response = QueryPerformanceFrequency(LargeFreq)
        If Response = 0 Then
            Err.Source = "uSecTimer Object"
            Err.Description = "The hardware does not support high resolution timing"
            Err.Raise(vbObjectError + 1111)
        End If
        Freq = CLargeToDbl(LargeFreq.LowBits, LargeFreq.HighBits)
        TicksPerUsec = Freq / 1000000.0 '# of ticks in 1 usec
        Return Freq
    End Function
    Friend Sub StartTimer()
        Response = QueryPerformanceCounter(LargeBase)
    End Sub

    ''' <summary>
    ''' Each half arrives as a signed Integer; a negative half is lifted by 2^32 to its unsigned
    ''' value, then high times 2^32 plus low rebuilds the count. For Low = -2 and High = 1, TempLow
    ''' becomes 4,294,967,294 and the result 8,589,934,590.
    ''' </summary>
    Private Function CLargeToDbl(ByRef Low As Integer, ByRef High As Integer) As Double
        TempLow = Low
        TempHigh = High
        If TempLow < 0 Then TempLow = 2 ^ 32 + TempLow  'Low part is signed, convert it to an unsigned double
        If TempHigh < 0 Then TempHigh = 2 ^ 32 + TempHigh  'High part is signed, convert it to an unsigned double
        Return TempHigh * 2 ^ 32 + TempLow
    End Function

    ''' <summary>
    ''' When not empty, this port name overrides the combo box in OpenPort.
    ''' </summary>
    Friend CommPortFromCLO As String
    ''' <summary>
    ''' FactoryVersion turns on the title suffix, the full-size form, error message boxes and the
    ''' option to program a mismatched image; CloseWhenDone ends the program after the final
    ''' acknowledgement.
    ''' </summary>
    Friend FactoryVersion, CloseWhenDone As Boolean
    ''' <summary>
    ''' Enables both the fresh log file at startup and appending errors to it.
    ''' </summary>
    Friend LogErrors As Boolean
    ''' <summary>
    ''' Application name used as the SaveSetting key; when empty, UpdateBootloaderResultIf stores
    ''' nothing.
    ''' </summary>
    Friend M300AppTitle As String
    Friend SyrifenSensor, OmegaSensor As Boolean
    ''' <summary>
    ''' Selects which of the two baud-divisor tables is used; only 20 picks the first table, any
    ''' other value the second.
    ''' </summary>
    Friend CrystalMHz As Integer
    ''' <summary>
    ''' Firmware versions that DigiSensor accepts for the two M300 codes; filled in tmrStartUp_Tick.
    ''' </summary>
    Dim colDigiFwVersions95, colDigiFwVersions150 As New Collection
    ''' <summary>
    ''' Default pause after a command and the default reply timeout, in milliseconds.
    ''' </summary>
    Private Const WaitTimeMSec As Integer = 300
    ''' <summary>
    ''' ProgButtonClickHandlerInProgress is True while btnProgram_Click runs;
    ''' ShowedCyclePowerMessage is set whenever the cycle-power box is shown and is not cleared
    ''' here.
    ''' </summary>
    Friend ProgButtonClickHandlerInProgress, ShowedCyclePowerMessage As Boolean
    ''' <summary>
    ''' Shared: True from the sensor's confirmation of the new baud rate until it acknowledges the
    ''' last line.
    ''' </summary>
    Friend Shared BootloadingInProgress As Boolean
    ''' <summary>
    ''' WithEvents wires DataReceived; OpenPort reuses this one object, closing and reopening it for
    ''' every baud change.
    ''' </summary>
    Private WithEvents SerialPort As New System.IO.Ports.SerialPort
    Private SensorBaud As Integer
    ''' <summary>
    ''' True after a line is sent until the next request, end or failure frame;
    ''' tmrSensorResponseTimeout_Tick warns of lost contact only while it is set.
    ''' </summary>
    Private WaitingForFwInitiatedMessage As Boolean
    ''' <summary>
    ''' SensorCode is -1 while a code query is outstanding; Progress is the last percentage written
    ''' by UpdateBootloaderResultIf.
    ''' </summary>
    Private SensorCode, Progress As Integer
    Private SendMessagesToFileToo As Boolean = True
    ''' <summary>
    ''' Suppresses cbbCOMPorts_SelectedIndexChanged while the list is rebuilt at startup, so filling
    ''' the list neither saves a setting nor opens a port.
    ''' </summary>
    Private InhibitEvent As Boolean
    ''' <summary>
    ''' Command whose six-byte reply the parser awaits (3, 5, 123 or 135); the parser sets it to 0
    ''' after any such reply that passes its checksum.
    ''' </summary>
    Private CommandSent As Byte
    ''' <summary>
    ''' BootloaderIsRunning is 2 while unknown, 1 when the status reply shows the bootloader and 0
    ''' when it shows the application. The other two record acknowledgements as 1 for yes and 0 for
    ''' no; ValidBLverAnswer holds 2 while its query is pending.
    ''' </summary>
    Private BootloaderIsRunning, SensorAckEnterBLcmd, ValidBLverAnswer As Integer
    Private BaudCommandAcknowledged As Integer
    ''' <summary>
    ''' InitArrayToSend tells AddToArrayToSend to overwrite element 0 before appending; GotResponse
    ''' is set by each complete line request and cleared only by the start command.
    ''' </summary>
    Private InitArrayToSend, GotResponse As Boolean
    ''' <summary>
    ''' Parser state in SerialPort_DataReceived: 0 waits for a sensor-initiated frame, 1 collects a
    ''' six-byte reply, and a command byte collects that command's shorter reply.
    ''' </summary>
    Private ResponseExpected1stByte As Byte
    Private MessageFromSerialReceived As String
    Private RequestedBaudRate As Integer
    ''' <summary>
    ''' LineNumber is the hex line the sensor asked for; BytesReceivedBack counts bytes of the
    ''' current frame and indexes ResponseArray.
    ''' </summary>
    Private LineNumber, BytesReceivedBack As Integer
    ''' <summary>
    ''' Receive buffer for one frame; PrepareForResponse reallocates it as 51 zero bytes before each
    ''' command.
    ''' </summary>
    Private ResponseArray(50) As Byte
    ''' <summary>
    ''' Divisor sent with the last baud command; the &amp;H81 reply must echo it.
    ''' </summary>
    Private BRGVALRequested As Byte
    Private Timeout, BaudResponseOK As Boolean
    ''' <summary>
    ''' Reader for a hex file on disk; HexFileToArray disposes it, and the end, failure and closing
    ''' handlers close it again inside guards.
    ''' </summary>
    Public SR As StreamReader
    ''' <summary>
    ''' One element per line of the image, filled by HexFileToArray and indexed by the line numbers
    ''' the sensor requests.
    ''' </summary>
    Private HexFile As String() = New String(0) {}
    ''' <summary>
    ''' Frame for one hex line, built by SendHexFileLine through AddToArrayToSend.
    ''' </summary>
    Private ArrayToSend() As Byte = New Byte(0) {}
    ''' <summary>
    ''' EmbeddedFileName is a display name with no path separators; when txtHexFilePath holds such a
    ''' name, HexFileToArray reads the ResourceFile text instead of a file.
    ''' </summary>
    Private EmbeddedFileName, ResourceFile As String
    ''' <summary>
    ''' BootLoaderFwVer comes from the &amp;H89 reply and FwVersion from the command 123 reply;
    ''' DigiSensor clears FwVersion before querying.
    ''' </summary>
    Private BootLoaderFwVer, FwVersion As Integer

    ''' <summary>
    ''' Sensor codes compared with SensorCode in SetEmbeddedFileName and DigiSensor.
    ''' </summary>
    Public Const M300_95 As Long = 101
    Public Const M300_150 As Long = 102
    Public Const M305_150 As Long = 104
    Public Const M305_95 As Long = 105
    Public Const M400_160 As Long = 106
    Public Const M400_95 As Long = 107
    Public Const M320_95 As Long = 141
    Public Const M320_150 As Long = 142
    Public Const M420_160 As Long = 146
    Public Const M420_95 As Long = 147
    Public Const M306_95 As Long = 108

    ' + + + + + + + + + + + + + + + +  F O R M   B E G I N S    H E R E + + + + + + + + + + + + + + + +
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The form stays hidden during load; the visible startup work runs in tmrStartUp_Tick once
        ' the message loop is running.
        Try
            InitializePrecisionTimer()
            Me.Visible = False

            ' Creates a fresh log file only when LogErrors is set.
            InitErrorLogFileIf()
            tmrStartUp.Enabled = True
        Catch ex As Exception
            FactoryErrorMessage(Err, "frmMain_Load")
        End Try
        Exit Sub
    End Sub
    ''' <summary>
    ''' Disables itself first so startup runs once. It sizes and centers the form, fills the port
    ''' and baud lists, opens the port at 19200, polls until the sensor answers a status request,
    ''' then reads the sensor code and picks the image to offer.
    ''' </summary>
    Private Sub tmrStartUp_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrStartUp.Tick
        Try
            tmrStartUp.Enabled = False
            Application.DoEvents()
            Message("-- tmrStartUp.Tick --")
            ' DataReceived hands its work to this thread (see SerialPort_DataReceived), so no
            ' cross-thread update needs this check off.
            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False

            ' The title gets the program version, plus a suffix in factory builds.
            Me.Text = Me.Text + "  " + Application.ProductVersion
            If FactoryVersion Then
                Me.Text = Me.Text + " Factory Version"
            End If

            ' Non-factory builds cut the form to the bottom-right corner of lblForSizingForm,
            ' hiding the controls placed beyond it.
            If Not FactoryVersion Then
                lblForSizingForm.Visible = False
                Dim nonClientHeight As Integer = Me.Height - Me.ClientSize.Height
                Me.Height = lblForSizingForm.Top + lblForSizingForm.Height + nonClientHeight
                Me.Width = lblForSizingForm.Left + lblForSizingForm.Width
            End If

            'Center the form
            Dim rectWorkingArea As Rectangle
            ' Screen.GetBounds returns a screen's full bounds, taskbar area included, and the form
            ' is centered on that size.
            rectWorkingArea = Screen.GetBounds(rectWorkingArea)
            Me.Left = (rectWorkingArea.Width - Me.Width) / 2
            Me.Top = (rectWorkingArea.Height - Me.Height) / 2

            lbl19200.Text = "Application code always uses 19200 baud " + vbCrLf + "(These  2 buttons change it to 19200)"

            ' ID tag byte placed in every framed command; CByte converts this text each time a
            ' frame is built.
            txtIDTag.Text = "0"
            ResponseExpected1stByte = 0

            lblSensorDetectedYesNo.BackColor = Color.Red
            lblSensorDetectedYesNo.Width = 40
            lblSensorDetectedYesNo.Text = "NO"

            InhibitEvent = True
            PopulateCommPortList()
            InhibitEvent = False

            cbbBaudRates.Items.Clear()
            cbbBaudRates.Items.Add("9600")
            cbbBaudRates.Items.Add("14400")
            cbbBaudRates.Items.Add("19200")
            cbbBaudRates.Items.Add("28800")
            cbbBaudRates.Items.Add("38400")
            cbbBaudRates.Items.Add("57600")
            cbbBaudRates.Items.Add("115200")
            Try
                ' FindString returns -1 when the saved rate is missing, and the next line falls
                ' back to 19200; the Catch takes the same fallback if the lookup throws.
                cbbBaudRates.SelectedIndex = cbbBaudRates.FindString(My.Settings.Baud)
                If cbbBaudRates.SelectedIndex < 0 Then cbbBaudRates.SelectedIndex = cbbBaudRates.FindString("19200")
            Catch ex As Exception
                cbbBaudRates.SelectedIndex = cbbBaudRates.FindString("19200")
            End Try

            ' Tracks the sensor's current rate; only a confirmed baud reply changes it.
            SensorBaud = 19200

            ' Cleared before filling; DigiSensor treats membership in these lists as acceptance.
            colDigiFwVersions95.Clear()
            colDigiFwVersions95.Add(72)
            colDigiFwVersions95.Add(74)
            colDigiFwVersions95.Add(76)
            colDigiFwVersions95.Add(78)

            colDigiFwVersions150.Clear()
            colDigiFwVersions150.Add(72)
            colDigiFwVersions150.Add(74)
            colDigiFwVersions150.Add(76)
            colDigiFwVersions150.Add(78)
            colDigiFwVersions150.Add(80)

            ' Opens the selected port at 19200 and waits 300 ms before any command is sent.
            PcAndSensor19200Baud()
            Me.Visible = True

            btnProgram.Enabled = False    'This will get enabled when a sensor connection is established

            BootloaderIsRunning = 2
            tmrDetectSensor.Interval = 1000
            tmrDetectSensor.Enabled = True
            ' Startup blocks here, pumping messages, while tmrDetectSensor sends a status request
            ' every second. The loop ends when a status reply sets 0 (application) or 1
            ' (bootloader), or when the polling stops with neither (a reply that sets no state, or
            ' the window closing), and then startup ends here.
            While BootloaderIsRunning = 2 And tmrDetectSensor.Enabled
                Application.DoEvents()
            End While
            If BootloaderIsRunning = 2 Then Exit Sub
            Message("BootloaderIsRunning = " + BootloaderIsRunning.ToString)   '0 = No, timeoutocurred 1=Yes

            WaitMSecs(100)

            ' BootloaderIsRunning is 0 or 1 here and converts to False or True, choosing the
            ' application or bootloader query. With no answer the rest of startup is skipped and
            ' the path box is not filled.
            If Not SetSensorCode(BootloaderIsRunning) Then Exit Sub

            SetEmbeddedFileName()

            ' A sensor code with an embedded image puts its name in the box, which HexFileToArray
            ' later reads as a resource; otherwise the last browsed file is offered if it still
            ' exists, and a stale setting is cleared.
            If EmbeddedFileName <> "" Then
                txtHexFilePath.Text = EmbeddedFileName
            Else
                If File.Exists(My.Settings.LastHexFilePath) Then
                    txtHexFilePath.Text = My.Settings.LastHexFilePath
                Else
                    My.Settings.LastHexFilePath = ""
                End If
            End If

        Catch ex As Exception
            FactoryErrorMessage(Err, "tmrStartUp_Tick")
        End Try
    End Sub

    ''' <summary>
    ''' Disables the button so a click during the message pumping inside Plan_D cannot start a
    ''' second run; the button comes back with the end, failure or sensor-contact frames, or by
    ''' browsing.
    ''' </summary>
    Private Sub btnProgram_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnProgram.Click
        Try
            btnProgram.Enabled = False
            ProgButtonClickHandlerInProgress = True
            Plan_D()
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnProgram_Click")
        End Try
        Try
            ProgButtonClickHandlerInProgress = False
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs the programming steps in order: stop polling, reset to 19200, confirm which program
    ''' runs, read the sensor code, load and check the image, move the sensor into its bootloader if
    ''' needed, then change baud and start. A failed check ends it early; after btnOrigProg_Click
    ''' returns, the line-by-line transfer continues in SerialPort_DataReceived.
    ''' </summary>
    Private Sub Plan_D()
        Try
            OverallSuccess = False
            Progress = 0
            pbBL.Value = 0.01 * pbBL.Maximum  'Give the use visual confirmation that they've successfully connected
            ' Polling stopped so status requests do not interleave with the programming commands.
            tmrDetectSensor.Enabled = False

            ' Stores result code 103 for the start of an attempt; 101 and 102 are stored when the
            ' form closes.
            UpdateBootloaderResultIf(-103)

            'Set up for 19200 baud, where if the bootloader is running, it'll be communicating.
            PcAndSensor19200Baud()

            If Not DetermineBootloaderIsRunningStatus() Then Exit Sub

            If Not SetSensorCode(BootloaderIsRunning) Then Exit Sub

            ' The image must be loaded before CorrectFirmwareForModel, which searches HexFile for
            ' the code byte.
            If Not HexFileToArray() Then Exit Sub
            If Not CorrectFirmwareForModel() Then Exit Sub

            ' Only a sensor running its application gets the enter-bootloader command; one already
            ' in its bootloader goes straight to the baud change.
            If BootloaderIsRunning <> 1 Then
                btnEnterBootloader_Click(Nothing, Nothing)
                Message("Waiting for Sensor to enter the bootloader")
                ' The acknowledgement reply, if any, is parsed during this pumped wait.
                WaitMSecs(WaitTimeMSec)
            Else
                Application.DoEvents()
            End If

            ' Both branches continue with the baud change and the start command.
            btnOrigProg_Click(Nothing, Nothing)
            WaitMSecs(WaitTimeMSec)

        Catch ex As Exception
            FactoryErrorMessage(Err, "Plan_D")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Sends a status request and waits 300 ms until the parser sets BootloaderIsRunning to 0 or 1.
    ''' After three silent tries the user chooses to retry, which resets the count, or to stop,
    ''' which returns False. Each request reopens the port at 19200.
    ''' </summary>
    Private Function DetermineBootloaderIsRunningStatus() As Boolean
        Dim FailedCount, FailedLimit As Long

        BootloaderIsRunning = 2

        FailedLimit = 3
        FailedCount = 0
        While True
            btnStatusRequest_Click(Nothing, Nothing)
            WaitMSecs(WaitTimeMSec)
            ' The parser sets the flag during the message pumping inside WaitMSecs.
            If BootloaderIsRunning <> 2 Then Exit While
            FailedCount += 1
            If FailedCount >= FailedLimit Then
                If MsgBox("There is a problem communicating with the sensor." + vbCrLf + vbCrLf + _
                          "Try again?", MsgBoxStyle.YesNo, "Communication Problem") _
                                                   <> vbYes Then Return False
                FailedCount = 0
            End If
        End While
        Return True
    End Function

    ''' <summary>
    ''' Only the PC side changes to 19200; no command goes to the sensor.
    ''' </summary>
    Private Sub PcAndSensor19200Baud()
        btn19200Baud_Click(Nothing, Nothing)
        WaitMSecs(WaitTimeMSec)
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the system's port names and selects the saved port, or the first
    ''' entry when it is absent. With no ports, setting index 0 throws again inside the Catch and
    ''' the outer handler reports it.
    ''' </summary>
    Private Sub PopulateCommPortList()
        Try
            cbbCOMPorts.Items.Clear()
            For I As Integer = 0 To My.Computer.Ports.SerialPortNames.Count - 1
                cbbCOMPorts.Items.Add(My.Computer.Ports.SerialPortNames(I))
            Next

            Try
                cbbCOMPorts.SelectedIndex = cbbCOMPorts.FindString(My.Settings.CommPort)
                If cbbCOMPorts.SelectedIndex < 0 Then cbbCOMPorts.SelectedIndex = 0
            Catch ex As Exception
                'If it was not found, use the 1st port in the list
                cbbCOMPorts.SelectedIndex = 0
            End Try

        Catch ex As Exception
            FactoryErrorMessage(Err, "PopulateCommPortList")
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExit.Click
        Try
            EndProgram()
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnExit_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Closes the port before the form; On Error Resume Next lets closing continue past any
    ''' failure. Error and baud-conversion paths call it, so it can run in the middle of an
    ''' operation.
    ''' </summary>
    Private Sub EndProgram()
        On Error Resume Next
        Application.DoEvents()

        ClosePort()
        Me.Close()

        Exit Sub
    End Sub

    ''' <summary>
    ''' Status polling pauses while the dialog is open and resumes only if it was running. Choosing
    ''' a file stores its folder and path in settings; the Program button is enabled even if the
    ''' dialog is cancelled.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBrowse.Click
        Try
            Dim RestartDetectSensor As Boolean
            RestartDetectSensor = tmrDetectSensor.Enabled
            tmrDetectSensor.Enabled = False

            btnProgram.Enabled = True
            Dim BrowseDialog As New OpenFileDialog
            If My.Settings.InitialBrowseFolder = "" Then
                BrowseDialog.InitialDirectory = "c:\"
            Else
                BrowseDialog.InitialDirectory = My.Settings.InitialBrowseFolder
            End If
            BrowseDialog.Filter = "Firmware files (*.hex)|*.hex|All files (*.*)|*.*"
            BrowseDialog.FilterIndex = 1
            BrowseDialog.RestoreDirectory = True

            If BrowseDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                My.Settings.InitialBrowseFolder = Path.GetDirectoryName(BrowseDialog.FileName)
                My.Settings.LastHexFilePath = BrowseDialog.FileName
                txtHexFilePath.Text = BrowseDialog.FileName
            End If
            tmrDetectSensor.Enabled = RestartDetectSensor
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnBrowse_Click")
        End Try
        Exit Sub
    End Sub
    ' + + + + + + + + + + + + + + + +  F O R M   E N D S    H E R E + + + + + + + + + + + + + + + +

    Public Function OpenPort(Optional ByVal BaudRate As Integer = 19200) As Boolean

        ' Closes and reopens the port on every call, so it also serves as the baud switch. Returns
        ' False, after telling the user, when no port is chosen or the open fails.
        Message("OpenPort; BaudRate = " + BaudRate.ToString)

        OpenPort = True         'Return value
        Try
            Dim CommPortName As String
            If CommPortFromCLO <> "" Then
                CommPortName = CommPortFromCLO
            Else
                CommPortName = cbbCOMPorts.Text
                If CommPortName = "" Then
                    MsgBox("Please select a Comm Port", MsgBoxStyle.OkOnly, "No Comm Port is Selected")
                    OpenPort = False
                    Exit Function
                End If
            End If

            ' DataReceived fires as soon as one byte waits, so the parser runs byte by byte.
            SerialPort.ReceivedBytesThreshold = 1

            Try
                Try
                    ' Closing first lets the same object take a new name and rate.
                    If SerialPort.IsOpen Then SerialPort.Close()
                Catch ex As Exception
                End Try
                SerialPort.PortName = CommPortName
                SerialPort.BaudRate = BaudRate
                SerialPort.Parity = IO.Ports.Parity.None
                SerialPort.DataBits = 8
                SerialPort.StopBits = IO.Ports.StopBits.One
                Try
                    ' If the driver refuses this size, the error is ignored and the default kept.
                    SerialPort.ReadBufferSize = 65536
                Catch ex As Exception
                End Try
                Message("--------- Opening Port within OpenPort --------------")
                SerialPort.Open()
                Message(SerialPort.BaudRate.ToString + " baud, Port " + SerialPort.PortName + " opened")
            Catch ex As Exception
                ' Err.Description carries the text of the open failure.
                MsgBox("Cannot Open Comm Port " + CommPortName + ". It may be in use." + vbCrLf + vbCrLf + _
                       Err.Description, MsgBoxStyle.OkOnly, "Comm Port Problem")
                OpenPort = False
            End Try
        Catch ex As Exception
            FactoryErrorMessage(Err, "OpenPort")
        End Try
    End Function
    ''' <summary>
    ''' Returns after the first attempt unless closing throws; then it waits one second, pumping
    ''' messages, and tries once more.
    ''' </summary>
    Public Sub ClosePort()
        Try
            Try
                If SerialPort.IsOpen Then
                    SerialPort.Close()
                End If
                Exit Sub
            Catch ex As Exception
            End Try
            Try
                WaitMSecs(1000)
                If SerialPort.IsOpen Then SerialPort.Close()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            FactoryErrorMessage(Err, "ClosePort")
        End Try

    End Sub

    ''' <summary>
    ''' Selecting the new last item keeps the list scrolled to the latest line.
    ''' </summary>
    Public Sub Message(ByVal NewMessage As String)
        Try
            lstMessages.Items.Add(NewMessage)
            lstMessages.SelectedIndex = lstMessages.Items.Count - 1
        Catch ex As Exception
            FactoryErrorMessage(Err, "Message")
        End Try
        Exit Sub
    End Sub

    ''' <summary>
    ''' Arms the parser for a command's reply: 3, 5, 135 and 123 share the six-byte state 1, 132
    ''' maps to state 0, and any other number is its own state, so &amp;H81 makes the parser collect
    ''' a three-byte baud reply. Also resets the count and the buffer.
    ''' </summary>
    Private Sub PrepareForResponse(ByVal CommandNumber As Byte)
        Try
            ResponseExpected1stByte = CommandNumber
            If CommandNumber = 3 Or CommandNumber = 5 _
                                Or CommandNumber = 135 _
                                Or CommandNumber = 123 Then ResponseExpected1stByte = 1
            If CommandNumber = 132 Then ResponseExpected1stByte = 0
            BytesReceivedBack = 0
            ReDim ResponseArray(50)   'Set array so that the maximum number of expected bytes can definitely be accommodated.
        Catch ex As Exception
            FactoryErrorMessage(Err, "PrepareForResponse")
        End Try
    End Sub

    ''' <summary>
    ''' Frame &amp;HAA, ID tag, command 3 and two zero bytes; SendSerialBytes appends the checksum.
    ''' With tag 0 that is (170 + 3) Mod 256 = 173, &amp;HAD, so six bytes go out.
    ''' </summary>
    Private Sub SendStatusRequest()
        Try
            Dim StatusReqArray(4) As Byte

            StatusReqArray(0) = &HAA
            StatusReqArray(1) = CByte(txtIDTag.Text)
            StatusReqArray(2) = 3
            StatusReqArray(3) = 0
            StatusReqArray(4) = 0

            PrepareForResponse(3)
            CommandSent = 3

            SendSerialBytes(StatusReqArray)
            Message("Status Request sent to the sensor.")
        Catch ex As Exception
            FactoryErrorMessage(Err, "SendStatusRequest")
        End Try
    End Sub

    ''' <summary>
    ''' Asks the application code for its sensor code; the parser accepts the reply only if bytes 1
    ''' and 2 echo &amp;HBC and &amp;H7D, and takes byte 3 as the code. Those two bytes are the low
    ''' and high bytes of &amp;H7DBC, 32188, the address CorrectFirmwareForModel reads in the image.
    ''' </summary>
    Private Sub ProgMemSensorCodeRequest()
        Try
            Dim SensorCodeBytes(4) As Byte

            SensorCodeBytes(0) = &HAA
            SensorCodeBytes(1) = CByte(txtIDTag.Text)
            SensorCodeBytes(2) = 5
            SensorCodeBytes(3) = &HBC
            SensorCodeBytes(4) = &H7D

            PrepareForResponse(5)
            CommandSent = 5

            SendSerialBytes(SensorCodeBytes)
            Message("Sensor Code request sent to the sensor via user code.")
        Catch ex As Exception
            FactoryErrorMessage(Err, "ProgMemSensorCodeRequest")
        End Try
    End Sub


    ''' <summary>
    ''' Discards unread input first so the parser sees only bytes that follow this command. With the
    ''' checksum on, the sum of all bytes Mod 256 is appended: AA 00 05 BC 7D gives 488 Mod 256 =
    ''' 232, &amp;HE8. ReDim Preserve gives the local parameter a new array, so the caller's array
    ''' keeps its length.
    ''' </summary>
    Private Sub SendSerialBytes(ByVal X() As Byte, Optional ByVal CalcAndSendChecksum As Boolean = True)
        Try
            Dim Length As Integer
            Dim Checksum As Long
            Dim ChecksumByte As Byte

            ' Upper bound, not count; the write below sends Length + 1 bytes.
            Length = X.GetUpperBound(0)
            SerialPort.DiscardInBuffer()

            If CalcAndSendChecksum Then
                Checksum = 0
                For I As Integer = 0 To Length
                    Checksum += X(I)
                Next
                Checksum = Checksum Mod 256 ' (L0 + L1 + L2) Mod 256
                ChecksumByte = CByte(Checksum)
                Length += 1
                ReDim Preserve X(Length)
                X(Length) = ChecksumByte
            End If
            SerialPort.Write(X, 0, Length + 1)


            Dim Temp As String
            Temp = "PC Sent: "
            ' Hex does not pad, so &H0A is logged as A.
            For I As Integer = 0 To X.GetUpperBound(0)
                Temp += " " + Hex(X(I))
            Next
            Message(Temp)
        Catch ex As Exception
            FactoryErrorMessage(Err, "SendSerialBytes")
        End Try
    End Sub

    ''' <summary>
    ''' Sends on whatever port is open without reopening it; while this timer runs a request goes
    ''' out every Interval, 1000 ms at startup.
    ''' </summary>
    Private Sub tmrDetectSensor_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrDetectSensor.Tick
        Application.DoEvents()
        Try
            SendStatusRequest()
        Catch ex As Exception
            FactoryErrorMessage(Err, "tmrDetectSensor_Tick")
        End Try

    End Sub
    ''' <summary>
    ''' Validates a four-byte line request: byte 3 must equal bytes 0 to 2 summed Mod 256. For
    ''' &amp;H88, &amp;H2C, &amp;H01 that is (136 + 44 + 1) Mod 256 = 181, and the requested line is
    ''' 44 + 256 * 1 = 300.
    ''' </summary>
    Private Sub ProcessRequestForHexLine()
        Try
            ' A request has arrived, so the reply timeout stops.
            tmrSensorResponseTimeout.Enabled = False

            Dim SumRcvdBytes As Integer = 0
            For I As Integer = 0 To 2
                SumRcvdBytes += ResponseArray(I)
            Next
            SumRcvdBytes = SumRcvdBytes Mod 256

            ' Both the frame type and the checksum must match before a line is sent.
            If ResponseArray(0) = &H88 And ResponseArray(3) = SumRcvdBytes Then
                LineNumber = ResponseArray(1) + 256 * ResponseArray(2)
                If LineNumber > 0 Then pbBL.Value = ((LineNumber - 1) Mod (pbBL.Maximum + 1)) 'use modulo to wrap; for display purposes
                WaitingForFwInitiatedMessage = False
                SendHexFileLine()

                ' Progress is saved after the line goes out.
                UpdateBootloaderResultIf(pbBL.Value)

            Else
                ' A rejected frame is only logged; no line is sent.
                If ResponseArray(0) <> &H88 Then Message("ResponseArray(0) <> &H88")
                If ResponseArray(3) <> SumRcvdBytes Then Message("Invalid Checksum.")
            End If

        Catch ex As Exception
            FactoryErrorMessage(Err, "ProcessRequestForHexLine")
        End Try
        Exit Sub
    End Sub

    ''' <summary>
    ''' Writes only when M300AppTitle is set. A negative argument stores its magnitude as a result
    ''' code (101, 102, 103). Otherwise the bar value becomes a percentage capped at 100, stored
    ''' only when it has risen by 5 or more since the last write; falling below the last value
    ''' resets the base to 0. With maximum 499, value 25 gives 5.01, stored as 5. The codes exceed
    ''' 100, so they never equal a stored percentage.
    ''' </summary>
    Friend Sub UpdateBootloaderResultIf(ByVal PbVal As Integer)
        If M300AppTitle = "" Then

        Else
            Try
                If PbVal < 0 Then
                    SaveSetting(M300AppTitle, "UserSelections", "BootloaderCode", Math.Abs(PbVal).ToString)
                    Exit Sub
                End If
                Dim PercentComplete As Integer
                PercentComplete = 100 * PbVal / pbBL.Maximum
                If PercentComplete > 100 Then PercentComplete = 100
                If PercentComplete < Progress Then Progress = 0
                If PercentComplete >= Progress + 5 Then
                    Progress = PercentComplete
                    SaveSetting(M300AppTitle, "UserSelections", "BootloaderCode", Progress.ToString)
                End If
            Catch ex As Exception
                FactoryErrorMessage(Err, "UpdateBootloaderResultIf")
            End Try
        End If
    End Sub

    Private Sub SendHexFileLine()
        Try
            ReDim ArrayToSend(0)
            InitArrayToSend = True
            Dim X As String
            ' LineNumber comes from the sensor; an index past the end of HexFile throws and the
            ' handler reports it without sending.
            X = HexFile(LineNumber)
            Dim I As Integer
            Dim C As String
            Dim ByteVal As Byte
            For I = 1 To Len(X)
                C = Mid(X, I, 1)
                If I = 1 Then
                    If C <> ":" Then
                        If MsgBox("Unexpected character in the firmware file." + vbCrLf + "Continue?", MsgBoxStyle.YesNo, "Unexpected Character") = MsgBoxResult.No Then Exit Sub
                    End If
                    ByteVal = CByte(Asc(C))
                    AddToArrayToSend(ByteVal)
                    ByteVal = LowByte(LineNumber)
                    AddToArrayToSend(ByteVal)
                    ByteVal = HighByte(LineNumber)
                    AddToArrayToSend(ByteVal)
                Else
                    ByteVal = CByte(Asc(C))
                    AddToArrayToSend(ByteVal)
                End If
            Next
            Message("Line Number " + LineNumber.ToString + ":")
            SendSerialBytes(ArrayToSend, False)
            ' The sensor's next request, end or failure frame is now due.
            WaitingForFwInitiatedMessage = True
        Catch ex As Exception
            FactoryErrorMessage(Err, "SendHexFileLine")
        End Try
    End Sub
    ''' <summary>
    ''' The array starts with one element, so the first byte after a reset overwrites element 0 and
    ''' each later byte grows the array by one.
    ''' </summary>
    Private Sub AddToArrayToSend(ByVal B As Byte)
        Try
            If InitArrayToSend Then
                InitArrayToSend = False
                ArrayToSend(0) = B
            Else
                Dim I As Integer = ArrayToSend.GetUpperBound(0)
                ReDim Preserve ArrayToSend(I + 1)
                ArrayToSend(I + 1) = B
            End If
        Catch ex As Exception
            FactoryErrorMessage(Err, "AddToArrayToSend")
        End Try
    End Sub

    ''' <summary>
    ''' Sends the code query that suits the running program, then pumps messages until a reply sets
    ''' SensorCode, either from the &amp;H82 frame or from the command 5 frame.
    ''' </summary>
    Private Function SetSensorCode(ByVal ViaBootloader As Boolean) As Boolean
        SetSensorCode = False

        ' -1 marks the code as outstanding; both reply paths overwrite it.
        SensorCode = -1
        Message("SetSensorCode Routine; ViaBootloader = " + ViaBootloader.ToString)

        If ViaBootloader Then       'If we know the sensor is running the bootloader
            SendSensorCodeCommand()   'use the bootloader SensorCode command
            Message("Sensor Code query sent to the sensor via bootloader code.")
        Else
            ProgMemSensorCodeRequest()   'otherwise use the sensor code ASM legacy read prog mem code
            Message("Sensor Code query sent to the sensor via user code.")
        End If

        ' The answer has 300 ms. After that, the user is told to cycle power and False is
        ' returned. An answer handled in the same DoEvents as the timer's tick still counts.
        InitTimeOut(WaitTimeMSec)
        While SensorCode = -1
            Application.DoEvents()
            If SensorCode = -1 And Not tmrSensorResponseTimeout.Enabled Then
                MsgBox("No valid response from sensor. Cycle sensor power before trying again.", MsgBoxStyle.OkOnly, "Non-responsive Sensor")
                ShowedCyclePowerMessage = True
                Exit Function
            End If
        End While

        Return True
    End Function

    ''' <summary>
    ''' Scans the image from its last line back for a data record (type 0) whose bytes cover address
    ''' 32188, and compares the byte there with SensorCode. Data starts at character 10, two
    ''' characters per byte: a 16-byte record at &amp;H7DB0 (32176) gives offset 12, so characters
    ''' 34 and 35 are read. The first covering record decides; with none, False returns silently,
    ''' and a line that will not parse returns False after the File Problem box.
    ''' </summary>
    Private Function CorrectFirmwareForModel() As Boolean
        Dim RetVal As Boolean

        Try
            For I As Integer = HexFile.GetUpperBound(0) To 0 Step -1
                Dim S As String = HexFile(I)

                'The standard .hex program data line format is:
                'Length(2), Start Address(4), Record Type(2), ... which will then be followed by the actual data, then the checksum.
                Dim Length As Integer = Convert.ToInt32(Mid(S, 2, 2), 16)
                Dim StartAdd As Integer = Convert.ToInt32(Mid(S, 4, 4), 16)
                Dim RecType As Integer = Convert.ToInt32(Mid(S, 8, 2), 16)

                If StartAdd <= 32188 And StartAdd + Length > 32188 And RecType = 0 Then
                    Dim SensorCodeInFile As Integer = Convert.ToInt32(Mid(S, 10 + (32188 - StartAdd) * 2, 2), 16)
                    If SensorCode <> SensorCodeInFile Then   'This means we're trying to program sensor with the wrong firmware.
                        ' In factory builds a Yes sets the return to True, and the caller then
                        ' proceeds. Otherwise the user is told that programming will not occur.
                        If FactoryVersion Then
                            If MsgBox("Factory Version Message:" + vbCrLf + "Wrong File (" + txtHexFilePath.Text + ") for Sensor (Sensor Code = " + CStr(SensorCode) + ")" + vbCrLf + "Continue Programming Anyway?", MsgBoxStyle.YesNo, "File/Sensor Mismatch") = MsgBoxResult.Yes Then
                                RetVal = True
                            End If
                        End If
                        If Not RetVal Then MsgBox("The selected file is not a proper firmware file for the on-line sensor. Programming will not occur.", MsgBoxStyle.OkOnly, "File/Sensor Mismatch")
                        Return RetVal
                    End If
                    ' The codes match, so the image is accepted.
                    RetVal = True
                    Return RetVal
                End If
            Next
        Catch ex As Exception
            MsgBox("File Problem. Programming will not occur.", MsgBoxStyle.OkOnly, "File Not Verified")
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Sends &amp;H84; with the appended checksum the bytes on the wire are 84 84.
    ''' </summary>
    Private Sub SendStartBootloadingCommand()
        Dim CommandArray(0) As Byte

        Try

            CommandArray(0) = &H84

            ' 0 makes the next byte read as bootloader-initiated (0x85, 0x86 or 0x88). The next
            ' line request starts from zero. GotResponse is cleared only here, so the first line
            ' request still counts after later frames have come.
            PrepareForResponse(0)
            GotResponse = False
            SendSerialBytes(CommandArray)
            Message("'Start Bootloading' command sent to the sensor.")
            LineNumber = 0
        Catch ex As Exception
            FactoryErrorMessage(Err, "SendStartBootloadingCommand")
        End Try
    End Sub
    ''' <summary>
    ''' Baud 0, the default, or a rate missing from BaudToBrgVal falls back to the rate selected in
    ''' cbbBaudRates, using the same two divisor tables. The divisor is mapped back to a rate, which
    ''' OpenPort uses once the sensor echoes the divisor in its &amp;H81 reply.
    ''' </summary>
    Private Sub SendBaudCommand(Optional ByVal Baud As Integer = 0)
        Dim CommandArray(1) As Byte

        Try

            ' For 57600 this gives &H15 (21) with a 20 MHz crystal and &H0A (10) otherwise.
            Dim BrgVal As Byte = BaudToBrgVal(Baud)
            If BrgVal = 0 Then
                If CrystalMHz = 20 Then
                    If cbbBaudRates.SelectedItem.ToString = "9600" Then BrgVal = 129
                    If cbbBaudRates.SelectedItem.ToString = "14400" Then BrgVal = 86
                    If cbbBaudRates.SelectedItem.ToString = "19200" Then BrgVal = 64
                    If cbbBaudRates.SelectedItem.ToString = "28800" Then BrgVal = 42
                    If cbbBaudRates.SelectedItem.ToString = "38400" Then BrgVal = 32
                    If cbbBaudRates.SelectedItem.ToString = "57600" Then BrgVal = 21
                    If cbbBaudRates.SelectedItem.ToString = "115200" Then BrgVal = 10
                Else
                    If cbbBaudRates.SelectedItem.ToString = "9600" Then BrgVal = 64
                    If cbbBaudRates.SelectedItem.ToString = "14400" Then BrgVal = 42
                    If cbbBaudRates.SelectedItem.ToString = "19200" Then BrgVal = 32
                    If cbbBaudRates.SelectedItem.ToString = "28800" Then BrgVal = 21
                    If cbbBaudRates.SelectedItem.ToString = "38400" Then BrgVal = 15
                    If cbbBaudRates.SelectedItem.ToString = "57600" Then BrgVal = 10
                    If cbbBaudRates.SelectedItem.ToString = "115200" Then BrgVal = 4
                End If
            End If
            RequestedBaudRate = BrgValToBaud(BrgVal)
            ' Kept so the &H81 reply can be checked against it.
            BRGVALRequested = BrgVal
            Message("BaudRate being sent to sensor = " + RequestedBaudRate.ToString)

            ' Frame &H81 then the divisor; the reply must be &H81, the same divisor and their sum
            ' Mod 256.
            CommandArray(0) = &H81              '129
            CommandArray(1) = BrgVal

            PrepareForResponse(&H81)
            ' Becomes True only when the reply confirms the divisor.
            BaudResponseOK = False

            SendSerialBytes(CommandArray)
            Message("Baud rate command sent to the sensor.")
        Catch ex As Exception
            FactoryErrorMessage(Err, "SendBaudCommand")
        End Try
    End Sub

    ''' <summary>
    ''' Reverse of the divisor tables. An unknown divisor shows a message and calls EndProgram, and
    ''' 0 is still returned. By the formula in the comment below, 20 MHz and divisor 64 give
    ''' 20,000,000 / (16 * 65) = 19,231, nearest to 19200.
    ''' </summary>
    Private Function BrgValToBaud(ByVal BrgValue As Byte) As Integer
        Dim RetVal As Integer
        RetVal = 0
        Try
            If CrystalMHz = 20 Then
                If BrgValue = &H81 Then RetVal = 9600         'Make pulstar sensor into a 9600 baud device
                If BrgValue = &H56 Then RetVal = 14400
                If BrgValue = &H40 Then RetVal = 19200
                If BrgValue = &H2A Then RetVal = 28800
                If BrgValue = &H20 Then RetVal = 38400
                If BrgValue = &H15 Then RetVal = 57600
                If BrgValue = &H0A Then RetVal = 115200
            Else
                If BrgValue = &H81 Then RetVal = 4800   '129    'Baud = Clock Speed/(16 * (BRG + 1))
                If BrgValue = &H40 Then RetVal = 9600   '64
                If BrgValue = &H2A Then RetVal = 14400  '42
                If BrgValue = &H20 Then RetVal = 19200  '32
                If BrgValue = &H15 Then RetVal = 28800  '21
                If BrgValue = &H0F Then RetVal = 38400  '15
                If BrgValue = &H0A Then RetVal = 57600  '10
                If BrgValue = &H04 Then RetVal = 115200  '4
            End If
            If RetVal = 0 Then
                MsgBox("Illegal Baud Rate value. Bootloading will terminate.", MsgBoxStyle.OkOnly, "Incorrect Conversion to Baud Rate")
                OverallSuccess = False
                EndProgram()
            End If
        Catch ex As Exception
            FactoryErrorMessage(Err, "BrgValToBaud")
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Any rate not listed returns 0, which SendBaudCommand takes as a cue to use the combo box.
    ''' </summary>
    Private Function BaudToBrgVal(ByVal Baud As Integer) As Byte
        Dim RetVal As Byte
        RetVal = 0
        Try
            If CrystalMHz = 20 Then
                If Baud = 9600 Then RetVal = &H81
                If Baud = 14400 Then RetVal = &H56
                If Baud = 19200 Then RetVal = &H40
                If Baud = 28800 Then RetVal = &H2A
                If Baud = 38400 Then RetVal = &H20
                If Baud = 57600 Then RetVal = &H15
                If Baud = 115200 Then RetVal = &HA
            Else
                If Baud = 9600 Then RetVal = &H40
                If Baud = 14400 Then RetVal = &H2A
                If Baud = 19200 Then RetVal = &H20
                If Baud = 28800 Then RetVal = &H15
                If Baud = 38400 Then RetVal = &HF
                If Baud = 57600 Then RetVal = &HA
                If Baud = 115200 Then RetVal = &H4
            End If
        Catch ex As Exception
            FactoryErrorMessage(Err, "BaudToBrgVal")
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Turning the timer off and on restarts its interval, so each call opens a fresh window.
    ''' Callers poll Enabled; the tick handler turns it off, which marks the timeout.
    ''' </summary>
    Private Sub InitTimeOut(Optional ByVal mSec As Integer = WaitTimeMSec)
        Try
            tmrSensorResponseTimeout.Interval = mSec
            tmrSensorResponseTimeout.Enabled = False
            tmrSensorResponseTimeout.Enabled = True
        Catch ex As Exception
            FactoryErrorMessage(Err, "InitTimeOut")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the rate for the next start; it is used only when SendBaudCommand falls back to the
    ''' combo box.
    ''' </summary>
    Private Sub cbbBaudRates_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbbBaudRates.SelectedIndexChanged
        Try
            My.Settings.Baud = cbbBaudRates.SelectedItem.ToString
        Catch ex As Exception
            FactoryErrorMessage(Err, "cbbBaudRates_SelectedIndexChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Reopens the port at 19200 before each request, so it also returns the PC to that rate.
    ''' </summary>
    Private Sub btnStatusRequest_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStatusRequest.Click
        Try
            Message("--------- btnStatusRequest.Click --------------")

            Message("--------- Open Port --------------")

            If Not OpenPort(19200) Then
                Message("Opening Comm Port Failed.")
                Exit Sub
            End If
            SendStatusRequest()
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnStatusRequest_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the chosen port and reopens it at 19200; skipped while InhibitEvent is set.
    ''' </summary>
    Private Sub cbbCOMPorts_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbbCOMPorts.SelectedIndexChanged
        Try

            If InhibitEvent Then Exit Sub
            My.Settings.CommPort = cbbCOMPorts.SelectedItem.ToString

            Message("--------- cbbCOMPorts_SelectedIndexChanged --------------")
            Message("----------------------------")

            If Not OpenPort(19200) Then Message("Opening Comm Port Failed.")
        Catch ex As Exception
            FactoryErrorMessage(Err, "cbbCOMPorts_SelectedIndexChanged")
        End Try
    End Sub

    ''' <summary>
    ''' One-shot: it disables itself, which is how polling loops see the timeout. The lost-contact
    ''' box appears only while a line reply is awaited.
    ''' </summary>
    Private Sub tmrSensorResponseTimeout_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrSensorResponseTimeout.Tick
        Try
            Application.DoEvents()
            tmrSensorResponseTimeout.Enabled = False
            If WaitingForFwInitiatedMessage Then
                MsgBox("Lost contact with sensor. Cycle sensor power and try again.", MsgBoxStyle.OkOnly, "Non Responsive Sensor")
            End If
        Catch ex As Exception
            FactoryErrorMessage(Err, "tmrSensorResponseTimeout_Tick")
        End Try
    End Sub

    Private Sub txtHexFilePath_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtHexFilePath.TextChanged
    End Sub
    ''' <summary>
    ''' Low eight bits: 300 gives 44; negative input is masked too, so -1 gives 255.
    ''' </summary>
    Private Function LowByte(ByVal L As Integer) As Byte
        Dim RetVal As Byte
        RetVal = 0
        Try
            RetVal = CByte(L And &HFF)
        Catch ex As Exception
            FactoryErrorMessage(Err, "LowByte")
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Integer division then masking: 300 \ 256 gives 1, and bits above the second byte are
    ''' dropped.
    ''' </summary>
    Private Function HighByte(ByVal L As Integer) As Byte
        Dim RetVal As Byte
        RetVal = 0
        Try
            L \= 256
            L = L And &HFF
            RetVal = CByte(L)
        Catch ex As Exception
            FactoryErrorMessage(Err, "HighByte")
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Always requests 57600, the rate used for sending the image.
    ''' </summary>
    Private Sub btnChangeBaud_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnChangeBaud.Click
        Try
            Message("---------- btnChangeBaud_Click -------------")
            SendBaudCommand(57600)
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnChangeBaud_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Sends &amp;H89 (89 89 with checksum) and marks the answer pending; the &amp;H89 parser case
    ''' stores BootLoaderFwVer.
    ''' </summary>
    Private Sub btnBLverRequest_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBLverRequest.Click
        Dim CmndArray(0) As Byte
        Try
            Message("------------ btnBLverRequest_Click ---------")
            ValidBLverAnswer = 2    '1=OK; 0 = Not OK; 2 = Testing in progress
            CmndArray(0) = &H89
            PrepareForResponse(&H89)
            SendSerialBytes(CmndArray)
            Message("Bootloader Version query sent to the sensor.")
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnBLverRequest_Click")
        End Try
    End Sub
    Private Sub btnSensorCode_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSensorCode.Click
        Try
            SendSensorCodeCommand()
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnSensorCode_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Bootloader form of the code query; the reply is &amp;H82, the code and a checksum.
    ''' </summary>
    Private Sub SendSensorCodeCommand()
        Try
            Dim CmndArray(0) As Byte

            CmndArray(0) = &H82

            PrepareForResponse(&H82)

            SendSerialBytes(CmndArray)
            Message("Sensor Code query sent to the sensor.")
        Catch ex As Exception
            FactoryErrorMessage(Err, "SendSensorCodeCommand")
        End Try
    End Sub
    ''' <summary>
    ''' One-shot: shows MessageFromSerialReceived once and stops.
    ''' </summary>
    Private Sub tmrMessage_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrMessage.Tick
        Application.DoEvents()
        Try
            tmrMessage.Enabled = False
            Message(MessageFromSerialReceived)
        Catch ex As Exception
            FactoryErrorMessage(Err, "tmrMessage_Tick")
        End Try
    End Sub

    ''' <summary>
    ''' Pumps messages until tmrWait's tick disables it, so serial replies and other events run
    ''' during the wait. The timer is shared: a nested call from a handler resets the interval, and
    ''' both waits end on the same tick.
    ''' </summary>
    Private Sub WaitMSecs(ByVal mSecs As Integer)
        Try
            tmrWait.Interval = mSecs
            tmrWait.Enabled = True
            While tmrWait.Enabled
                Application.DoEvents()
            End While
        Catch ex As Exception
            FactoryErrorMessage(Err, "WaitMSecs")
        End Try
    End Sub

    ''' <summary>
    ''' Disabling the timer is what ends the loop in WaitMSecs.
    ''' </summary>
    Private Sub tmrWait_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrWait.Tick
        Application.DoEvents()
        Try
            tmrWait.Enabled = False
        Catch ex As Exception
            FactoryErrorMessage(Err, "tmrWait_Tick")
        End Try
    End Sub

    ''' <summary>
    ''' Reopens only the PC side at 19200; no command goes to the sensor.
    ''' </summary>
    Private Sub btn19200Baud_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn19200Baud.Click
        Try
            Message("------------ btn19200Baud_Click ---------")
            If Not OpenPort(19200) Then
                Message("Opening Comm Port Failed.")
            End If
        Catch ex As Exception
            FactoryErrorMessage(Err, "btn19200Baud_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Frame &amp;HAA, tag, &amp;H87 and two zeros plus checksum; a reply echoing &amp;H87 in byte
    ''' 1 sets SensorAckEnterBLcmd to 1.
    ''' </summary>
    Private Sub btnEnterBootloader_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEnterBootloader.Click
        Try
            Message("--------- btnEnterBootloader.Click --------------")
            If Not OpenPort(19200) Then
                Message("Opening Comm Port Failed.")
                Exit Sub
            End If
            Dim BootloaderEntryRequestArray(4) As Byte

            BootloaderEntryRequestArray(0) = &HAA
            BootloaderEntryRequestArray(1) = CByte(txtIDTag.Text)
            BootloaderEntryRequestArray(2) = &H87
            BootloaderEntryRequestArray(3) = 0
            BootloaderEntryRequestArray(4) = 0

            PrepareForResponse(135)
            CommandSent = 135 				'makes us watch for the "135" (0x87) 3rd character

            SendSerialBytes(BootloaderEntryRequestArray)
            Message("Enter Bootloader command sent to the sensor.")
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnEnterBootloader_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Asks the application for its firmware version; a six-byte reply with &amp;H83 in byte 1
    ''' stores byte 3 in FwVersion.
    ''' </summary>
    Private Sub SendModelAndFwVerCommand()
        Try
            Message("--------- SendModelAndFwVerCommand --------------")
            If Not OpenPort(19200) Then
                Message("Opening Comm Port Failed.")
                Exit Sub
            End If
            Dim ModelCommArray(4) As Byte

            ModelCommArray(0) = &HAA
            ModelCommArray(1) = CByte(txtIDTag.Text)
            ModelCommArray(2) = &H7B          '123
            ModelCommArray(3) = 0
            ModelCommArray(4) = 0

            PrepareForResponse(123)
            CommandSent = 123 				'makes us watch for the "7B" (123) 3rd character

            SendSerialBytes(ModelCommArray)
            Message("Send Model And Fw Ver command sent to the sensor.")
        Catch ex As Exception
            FactoryErrorMessage(Err, "SendModelAndFwVerCommand")
        End Try
    End Sub

    ''' <summary>
    ''' Switches the link to 57600 first; within the 300 ms wait the &amp;H81 reply reopens the port
    ''' at that rate. The start command then has 100 ms to draw a line request. A request sets
    ''' GotResponse and the method returns, leaving the transfer to the parser; otherwise the user
    ''' is told to cycle power.
    ''' </summary>
    Private Sub btnOrigProg_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOrigProg.Click
        Try
            Message("---------- btnOrigProg_Click -------------")

            btnChangeBaud_Click(Nothing, Nothing)
            WaitMSecs(WaitTimeMSec)

            ' Polling is stopped so its requests do not go out during the transfer.
            tmrDetectSensor.Enabled = False
            SendStartBootloadingCommand()
            ' 100 ms window for the first line request.
            InitTimeOut(100)
            While tmrSensorResponseTimeout.Enabled
                Application.DoEvents()
                If GotResponse Then Exit Sub
            End While
            Message("No valid response from sensor for 'StartBootloading' command. Aborting Programming.")
            Message("Timeout = " + Timeout.ToString + ";  BaudOK = " + _
                      BaudResponseOK.ToString)
            MsgBox("No valid response from sensor. Cycle sensor power before trying again.", MsgBoxStyle.OkOnly, "Non Responsive Sensor")
            ShowedCyclePowerMessage = True
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnOrigProg_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the image into HexFile, one element per line. A path with no / or \ is read from the
    ''' ResourceFile text; anything else is read from disk. The bar maximum becomes the last line
    ''' index, and a last line other than the standard hex end-of-file record needs the user's
    ''' consent. Returns True only when all of this succeeds.
    ''' </summary>
    Private Function HexFileToArray() As Boolean
        Dim RetVal As Boolean
        RetVal = False

        Try
            Message("---------- HexFileToArray -------------")

            Message("Opening " + txtHexFilePath.Text)
            ReDim HexFile(0)
            Dim LineOfText As String
            Dim I As Integer = 0

            If (Not txtHexFilePath.Text.Contains("/")) And (Not txtHexFilePath.Text.Contains("\")) Then
                Dim ResourceReader As New StringReader(ResourceFile)
                Try
                    ' Peek returns -1 at the end of the text.
                    While (ResourceReader.Peek() > 0)
                        Application.DoEvents()
                        LineOfText = ResourceReader.ReadLine
                        If LineOfText Is Nothing Then Exit While
                        ReDim Preserve HexFile(I)
                        HexFile(I) = LineOfText
                        I += 1
                    End While
                Catch ex As Exception
                    MsgBox(Err.Description)
                End Try
                ResourceReader.Dispose()
            Else
                Try
                    SR = New StreamReader(txtHexFilePath.Text)
                Catch ex As Exception
                    Message("Problem opening file. " + txtHexFilePath.Text + " Aborting programming.")
                    MsgBox("Problem opening " + txtHexFilePath.Text + ". Aborting programming.", MsgBoxStyle.OkOnly, "File Problem")
                    SR.Dispose()
                    Exit Function
                End Try
                Do While SR.EndOfStream = False   '	Do While there is more text in the file.
                    Application.DoEvents()
                    ReDim Preserve HexFile(I)
                    HexFile(I) = SR.ReadLine()
                    I += 1
                Loop
                SR.Dispose()
            End If

            pbBL.Maximum = I - 1
            ' The comparison is exact, so any trailing characters fail it.
            If HexFile(I - 1) <> ":00000001FF" Then
                If MsgBox("Unexpected data in file." + vbCrLf + _
                          "Are you sure you want to program using this file?", _
                          MsgBoxStyle.YesNo, "Suspicious File") = MsgBoxResult.No Then Exit Function
            End If

            'At this point we have & HexFile() where each element represents a line of the hex file.

            RetVal = True

        Catch ex As Exception
            FactoryErrorMessage(Err, "HexFileToArray")
        End Try
        Return RetVal
    End Function

    Private Sub btnRefreshPortList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRefreshPortList.Click
        Try
            PopulateCommPortList()
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnRefreshPortList_Click")
        End Try
    End Sub

    Private Sub SerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort.DataReceived
        Dim SerialByte As Byte
        Try
            ' The port raises this on a worker thread. The work is handed to the window's thread,
            ' which owns the controls, timers and flags below.
            If InvokeRequired Then
                BeginInvoke(New IO.Ports.SerialDataReceivedEventHandler(AddressOf SerialPort_DataReceived), sender, e)
                Exit Sub
            End If
            ' An earlier handing-on may have read these bytes already, and ReadByte would wait.
            If SerialPort.BytesToRead = 0 Then Exit Sub
            Do
                Dim ResponseText As String
                SerialByte = SerialPort.ReadByte()
                Message("SerialPort_DataReceived; Serial Byte = " + SerialByte.ToString)

                ' In state 0 only &H85, &H86 and &H88 open a frame; any other byte is logged and
                ' overwritten by the next. State 1 collects six bytes with the checksum in byte 5.
                ' The other states collect fixed lengths: &H81, &H82 and &H89 three bytes, &H85
                ' and &H86 two, &H88 four.
                Select Case ResponseExpected1stByte
                    Case 0
                        If SerialByte = &H85 Or SerialByte = &H86 Or SerialByte = &H88 Then
                            ' PrepareForResponse switches state and zeroes the count and buffer
                            ' first, then the opening byte is stored at index 0.
                            PrepareForResponse(SerialByte)
                        Else
                            Message("Unexpected byte (0x" + Hex(SerialByte) + ") received.")
                        End If
                        ' The count is set to 1 so the frame continues from index 1.
                        ResponseArray(0) = SerialByte
                        BytesReceivedBack = 1
                    Case 1 To 32  'Found response header byte. Based on the type of command, how many more bytes should we expect?
                        Message("3 CommandSent = " + CommandSent.ToString)
                        ResponseArray(BytesReceivedBack) = SerialByte
                        BytesReceivedBack += 1
                        Message("BytesReceivedBack just incremented to " + BytesReceivedBack.ToString)
                        ' State and count reset before the checks, so a bad checksum drops the
                        ' frame and the parser returns to state 0.
                        If BytesReceivedBack = 6 Then
                            Message("6 bytes received, check commands; CommandSent = " + CommandSent.ToString)
                            BytesReceivedBack = 0
                            ResponseExpected1stByte = 0

                            ' CInt on the first byte makes the sum an Integer before Mod 256.
                            Dim SumRcvdBytes As Integer = (CInt(ResponseArray(0)) + ResponseArray(1) + ResponseArray(2) + ResponseArray(3) + ResponseArray(4)) Mod 256
                            If ResponseArray(5) <> SumRcvdBytes Then
                                Message("Bad Checksum")
                                Exit Sub
                            End If

                            ResponseText = "Response:"
                            For i As Integer = 0 To 5
                                ResponseText += " " + CStr(ResponseArray(i))
                            Next
                            Message(ResponseText)
                            Message("CommandSent = " + CommandSent.ToString)

                            ' Status reply: &H84 in byte 1 followed by &HFC, &HFD, &HFE means the
                            ' bootloader; &H84 with other bytes sets nothing, and any other byte 1
                            ' means the application.
                            If CommandSent = 3 Then 'If byes received, lets make sure there is a bootloader running
                                If ResponseArray(1) = &H84 Then      '&H84 = 'This response indicate that the expected bootloader is present'
                                    If ResponseArray(2) = &HFC And ResponseArray(3) = &HFD And ResponseArray(4) = &HFE Then
                                        BootloaderIsRunning = 1
                                        Message("Sensor's Bootloader is running")
                                    End If
                                Else
                                    Message("Sensor's Application code is running (Bootloader NOT running)")
                                    BootloaderIsRunning = 0
                                End If
                            End If

                            If CommandSent = 5 Then
                                If (ResponseArray(1) = &HBC) And (ResponseArray(2) = &H7D) Then
                                    SensorCode = ResponseArray(3)
                                    Message("Sensor Description Code of " + ResponseArray(3).ToString + " received from the user code read prog mem command response.")
                                Else
                                    Message("Obtaining the Sensor Description Code using the user read prog mem code command failed.")
                                End If
                            End If

                            If CommandSent = 123 Then 'If bytes received (typically, 1st byte 7B), lets make sure there is an expected "response". (Ignore the other 5)
                                SumRcvdBytes = (CInt(ResponseArray(0)) + ResponseArray(1) + ResponseArray(2) + ResponseArray(3) + ResponseArray(4)) Mod 256
                                If ResponseArray(5) <> SumRcvdBytes Then
                                    Message("Bad Checksum")
                                    Exit Sub
                                End If
                                If ResponseArray(1) = &H83 Then
                                    FwVersion = ResponseArray(3)
                                    Message("Firmware Version of " + ResponseArray(3).ToString + " received from the user code command 123 response.")
                                Else
                                    Message("Obtaining the Firmware Version using the user command 123 failed.")
                                End If
                            End If


                            If CommandSent = 135 Then 'Command 0x87 (135): Enter Bootloader Code

                                If ResponseArray(1) = &H87 Then     'Rcvd byte 3 should = 135 for this case
                                    Message("Sensor Verified it is entering the Bootloader")
                                    Message("About to set SensorAckEnterBLcmd = 1")
                                    SensorAckEnterBLcmd = 1
                                Else
                                    Message("Sensor did NOT Verify that it is entering the Bootloader")
                                    Message("About to set SensorAckEnterBLcmd = 0")
                                    SensorAckEnterBLcmd = 0
                                End If
                            End If

                            ' Any six-byte reply that passes its checksum marks the sensor as
                            ' found, enables Program and stops status polling, which also ends the
                            ' startup wait loop.
                            lblSensorDetectedYesNo.BackColor = Color.LightGreen
                            lblSensorDetectedYesNo.Width = 40
                            lblSensorDetectedYesNo.Text = "YES"
                            btnProgram.Enabled = True

                            tmrDetectSensor.Enabled = False

                            Message("Setting CommandSent = 0")
                            CommandSent = 0
                            Message("Sensor Contact Established")
                        End If

                    ' Baud reply: on a valid echo the PC port moves to the new rate; otherwise it
                    ' stays at its old rate.
                    Case &H81
                        ResponseArray(BytesReceivedBack) = SerialByte
                        BytesReceivedBack += 1
                        If BytesReceivedBack = 3 Then
                            ResponseExpected1stByte = 0
                            tmrSensorResponseTimeout.Enabled = False

                            ResponseText = "Response:"
                            For i As Integer = 0 To 2
                                ResponseText += " " + CStr(ResponseArray(i))
                            Next
                            Message(ResponseText)

                            ' For divisor &H15 the expected checksum is (129 + 21) Mod 256 = 150.
                            Dim SumRcvdBytes As Integer = (&H81 + BRGVALRequested) Mod 256
                            If ResponseArray(0) = &H81 And _
                               ResponseArray(1) = BRGVALRequested And _
                               ResponseArray(2) = SumRcvdBytes Then

                                ' From here the port runs at RequestedBaudRate, 57600 after
                                ' btnChangeBaud_Click.
                                If Not OpenPort(RequestedBaudRate) Then
                                    Message("Opening Comm Port Failed.")
                                    Exit Sub
                                End If

                                SensorBaud = RequestedBaudRate
                                BootloadingInProgress = True
                                btnProgram.Enabled = False

                                BaudResponseOK = True
                                Message("Sensor confirmed requested baud rate.")
                                BaudCommandAcknowledged = 1
                            Else
                                Message("Sensor did NOT confirm baud rate.")
                                BaudCommandAcknowledged = 0
                            End If
                        End If

                    Case &H82 'Command 0x82 (130): Send Sensor Code
                        ResponseArray(BytesReceivedBack) = SerialByte
                        BytesReceivedBack += 1
                        If BytesReceivedBack = 3 Then
                            ResponseExpected1stByte = 0

                            Dim SumRcvdBytes As Integer = (CInt(ResponseArray(0)) + ResponseArray(1)) Mod 256
                            If ResponseArray(0) = &H82 And ResponseArray(2) = SumRcvdBytes Then
                                Message("Sensor Code = " + ResponseArray(1).ToString + ".")
                                SensorCode = ResponseArray(1)
                            Else
                                Message("Sensor Description message did not validate.")
                            End If
                        End If

                    ' End of image: closes the disk reader if one is open, records success for the
                    ' closing result code, and ends the program when CloseWhenDone is set.
                    Case &H85 'Last line of hexfile was received
                        ResponseArray(BytesReceivedBack) = SerialByte
                        BytesReceivedBack += 1
                        If BytesReceivedBack = 2 Then
                            ResponseExpected1stByte = 0
                            WaitingForFwInitiatedMessage = False
                            Message("Last Line from Hex File Detected and acknowledged by the firmware.")
                            Try
                                SR.Close()
                            Catch ex As Exception
                            End Try

                            BootloadingInProgress = False

                            btnProgram.Enabled = True
                            OverallSuccess = True

                            ' EndProgram closes the port and the form, whose closing handler then
                            ' stores code 101.
                            If CloseWhenDone Then EndProgram()

                        End If
                    ' Failure frame: re-enables Program and tells the user; closing stores 102
                    ' unless an end frame had set success.
                    Case &H86 'A failure occured
                        ResponseArray(BytesReceivedBack) = SerialByte
                        BytesReceivedBack += 1
                        If BytesReceivedBack = 2 Then
                            ResponseExpected1stByte = 0
                            WaitingForFwInitiatedMessage = False
                            Message(">>>>>> failure <<<<<<")
                            btnProgram.Enabled = True
                            Try
                                SR.Close()
                            Catch ex As Exception
                            End Try
                            MsgBox("Sensor programming did not succeed. Cycle sensor power before trying again.", MsgBoxStyle.OkOnly, "                 SENSOR NOT PROGRAMMED")
                        End If
                    ' Line request: after four bytes the frame goes to ProcessRequestForHexLine,
                    ' which sends the requested line; GotResponse lets btnOrigProg_Click stop
                    ' waiting.
                    Case &H88      'Request for another Hex File Line
                        ResponseArray(BytesReceivedBack) = SerialByte
                        BytesReceivedBack += 1
                        If BytesReceivedBack = 4 Then
                            GotResponse = True
                            ResponseExpected1stByte = 0
                            ProcessRequestForHexLine()
                        End If
                    Case &H89  'Response to Request for Bootloader Version
                        ResponseArray(BytesReceivedBack) = SerialByte
                        BytesReceivedBack += 1
                        If BytesReceivedBack = 3 Then
                            ResponseExpected1stByte = 0

                            Dim SumRcvdBytes As Integer = (CInt(ResponseArray(0)) + ResponseArray(1)) Mod 256
                            If ResponseArray(0) = &H89 And ResponseArray(2) = SumRcvdBytes Then
                                Message("Bootloader Version = " + ResponseArray(1).ToString + ".")
                                ValidBLverAnswer = 1    '1=YES; 0 = NO; 2 = Testing in progress)
                                BootLoaderFwVer = ResponseArray(1)
                            Else
                                Message("Bootloader Version message did not validate.")
                                ValidBLverAnswer = 0
                            End If
                        End If

                End Select
            Loop While SerialPort.BytesToRead > 0

        Catch ex As Exception
            If Err.Number = &H5 Then    'Invalid output. (This can happen during bootloading if the scan was not completed when we shut off the port.
                Exit Sub
            End If
            FactoryErrorMessage(Err, "SerialPort_DataReceived")
        End Try
    End Sub

    ''' <summary>
    ''' Static keeps the toggle between clicks; it starts False, so the first click starts polling.
    ''' </summary>
    Private Sub btnConstantStatusRequests_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConstantStatusRequests.Click
        Static StatusRequestsOn As Boolean
        Try
            StatusRequestsOn = Not StatusRequestsOn
            If StatusRequestsOn Then
                tmrDetectSensor.Enabled = True
                btnConstantStatusRequests.Text = "&Disable Constant Status Requests"
            Else
                tmrDetectSensor.Enabled = False
                btnConstantStatusRequests.Text = "&Enable Constant Status Requests"
            End If
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnConstantStatusRequests_Click")
        End Try
    End Sub

    ''' <summary>
    ''' A leading x or X means hex: x1F becomes &amp;H1F&amp; and Val gives 31. Other text goes
    ''' through CByte as decimal, so values above 255 throw and are reported. Empty text sends 0.
    ''' The byte goes out raw, without a checksum.
    ''' </summary>
    Private Sub btnSendByte_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSendByte.Click
        Dim LegalByte As Byte
        Dim B As String
        Try
            Dim BytesToSend(0) As Byte
            B = txtByteToSend.Text
            If B = "" Then B = "0"

            If Mid(B, 1, 1) = "x" Or Mid(B, 1, 1) = "X" Then
                B = Mid(txtByteToSend.Text, 2, Len(txtByteToSend.Text) - 1)
                B = "&H" + B + "&"
                LegalByte = Val(B)
                BytesToSend(0) = LegalByte
            Else
                LegalByte = CByte(B)
                BytesToSend(0) = LegalByte
            End If

            SendSerialBytes(BytesToSend, False)

            Message(txtByteToSend.Text + " sent to the sensor.")
        Catch ex As Exception
            FactoryErrorMessage(Err, "btnSendByte_Click")
        End Try
    End Sub

    ''' <summary>
    ''' An empty routine name or Spot -1 leaves that line out of the text. LogErrorIf tests
    ''' LogErrors again.
    ''' </summary>
    Private Sub FactoryErrorMessage(ByVal E As ErrObject, Optional ByVal RoutineName As String = "", Optional ByVal Spot As Integer = -1)
        'This procedure will message box the user if FactoryVersion = True. Else, it will write to the log file.
        'On FactoryVersion, it will also terminate the application if the user wishes it to.

        Dim FactoryErrMsg As String = ""

        If FactoryVersion Then
            FactoryErrMsg = E.Description + vbCrLf + _
                                                 "Error Number = " + CStr(E.Number)
            If Not RoutineName = "" Then FactoryErrMsg += vbCrLf + "Procedure: " + RoutineName
            If Not Spot = -1 Then FactoryErrMsg += vbCrLf + "Spot " + Spot.ToString

            MsgBox(FactoryErrMsg, MsgBoxStyle.OkOnly, "Exception Encountered (Factory Version)")
            If MsgBox("End Program?", MsgBoxStyle.YesNo, "Exception Encountered (Factory Version)") = MsgBoxResult.Yes Then EndProgram()
        End If
        If Not LogErrors Then Exit Sub

        LogErrorIf(E, RoutineName, Spot)


    End Sub

    ''' <summary>
    ''' Appends a separator, the current time and the message to BootloaderErrorLog.txt beside the
    ''' executable; a failure to write is ignored.
    ''' </summary>
    Friend Sub LogErrorIf(ByVal E As ErrObject, Optional ByVal RoutineName As String = "", Optional ByVal Spot As Integer = -1)
        If LogErrors Then
            Try
                Dim LogErrMsg As String
                LogErrMsg = E.Description + vbCrLf + _
                                                     "Error Number = " + CStr(E.Number)
                If Not RoutineName = "" Then LogErrMsg += vbCrLf + "Procedure: " + RoutineName
                If Not Spot = -1 Then LogErrMsg += vbCrLf + "Spot " + Spot.ToString


                Dim tmpSW As StreamWriter
                tmpSW = New StreamWriter(Path.GetDirectoryName(Application.ExecutablePath) + "\" _
                                                                                     + "BootloaderErrorLog.txt", True)
                tmpSW.WriteLine("---------------------------------------")
                tmpSW.WriteLine(DateTime.Now.ToString)
                tmpSW.WriteLine(LogErrMsg)
                tmpSW.Dispose()
            Catch e1 As Exception
            End Try
        End If

        Exit Sub
    End Sub

    ''' <summary>
    ''' Stores result code 101 after a successful transfer, else 102. On Error Resume Next covers SR
    ''' never having been opened.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        On Error Resume Next
        If OverallSuccess Then
            UpdateBootloaderResultIf(-101)
        Else
            UpdateBootloaderResultIf(-102)
        End If
        SR.Close()
    End Sub

    ''' <summary>
    ''' Overwrites rather than appends, so each run starts a new log headed by its path and the
    ''' start time.
    ''' </summary>
    Private Sub InitErrorLogFileIf()
        Dim LogFilePathName As String

        If LogErrors Then
            Try
                LogFilePathName = Path.GetDirectoryName(Application.ExecutablePath) + "\" _
                                                                                     + "BootloaderErrorLog.txt"

                Dim tmpSW As StreamWriter
                tmpSW = New StreamWriter(LogFilePathName)
                tmpSW.WriteLine(LogFilePathName)

                tmpSW.WriteLine(DateTime.Now.ToString)
                tmpSW.Dispose()
            Catch e1 As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Chooses the embedded image and its display name from SensorCode. For the two M300 codes
    ''' DigiSensor decides first; then, as for the M320 codes, FwVersion below 100 picks the older
    ''' image, and SyrifenSensor picks one of two names for the same resource. An unlisted code
    ''' leaves EmbeddedFileName empty, so startup offers the last browsed file.
    ''' </summary>
    Private Sub SetEmbeddedFileName()
        EmbeddedFileName = ""

        Select Case SensorCode
            Case M300_95

                If DigiSensor() Then
                    EmbeddedFileName = "PulStar V 95 ver78.hex"
                    ResourceFile = My.Resources.M300_95v78
                Else
                    If FwVersion < 100 Then
                        ResourceFile = My.Resources.M300_95v77
                        If SyrifenSensor Then
                            EmbeddedFileName = "PulStar V 95 ver77.hex"
                        Else
                            EmbeddedFileName = "LVU33A ver77.hex"
                        End If
                    Else
                        ResourceFile = My.Resources.M300_95v102
                        If SyrifenSensor Then
                            EmbeddedFileName = "PulStar V 95 ver102.hex"
                        Else
                            EmbeddedFileName = "LVU33A ver101.hex"
                        End If
                    End If
                End If

            Case M300_150

                If DigiSensor() Then
                    ResourceFile = My.Resources.M300_150v80
                    EmbeddedFileName = "PulStar V 150 ver80.hex"
                Else
                    If FwVersion < 100 Then
                        ResourceFile = My.Resources.M300_150v79
                        If SyrifenSensor Then
                            EmbeddedFileName = "PulStar V 150 ver79.hex"
                        Else
                            EmbeddedFileName = "LVU32A ver79.hex"
                        End If
                    Else
                        ResourceFile = My.Resources.M300_150v102
                        If SyrifenSensor Then
                            EmbeddedFileName = "PulStar V 150 ver102.hex"
                        Else
                            EmbeddedFileName = "LVU32A ver101.hex"
                        End If
                    End If
                End If
            Case M305_150
                EmbeddedFileName = "PulStar TTL 150 ver76"
                ResourceFile = My.Resources.M305_150v76
            Case M305_95
                EmbeddedFileName = "PulStar TTL 95 ver76"
                ResourceFile = My.Resources.M305_95v76
            Case M400_160
                ResourceFile = My.Resources.M400_160v74
                If SyrifenSensor Then
                    EmbeddedFileName = "FlatPack V 160 ver74"
                Else
                    EmbeddedFileName = "LVTX-12-V ver74.hex"
                End If

            Case M400_95
                ResourceFile = My.Resources.M400_95v76
                If SyrifenSensor Then
                    EmbeddedFileName = "FlatPack V 95 ver76.hex"
                Else
                    EmbeddedFileName = "LVTX-11-V ver76.hex"
                End If

            Case M320_95
                ' Called for its effect on FwVersion; the result is not used.
                DigiSensor()
                If FwVersion < 100 Then
                    ResourceFile = My.Resources.M320_95v76
                    If SyrifenSensor Then
                        EmbeddedFileName = "PulStar I 95 ver76.hex"
                    Else
                        EmbeddedFileName = "LVU33A-E-I ver76.hex"
                    End If
                Else
                    ResourceFile = My.Resources.M320_95v102
                    If SyrifenSensor Then
                        EmbeddedFileName = "PulStar I 95 ver102.hex"
                    Else
                        EmbeddedFileName = "LVU33A-E-I ver101.hex"
                    End If
                End If
            Case M320_150
                DigiSensor()
                If FwVersion < 100 Then
                    ResourceFile = My.Resources.M320_150v76
                    If SyrifenSensor Then

                        EmbeddedFileName = "PulStar I 150 ver76.hex"
                    Else
                        EmbeddedFileName = "LVU32A-E-I ver76.hex"
                    End If
                Else
                    ResourceFile = My.Resources.M320_150v102
                    If SyrifenSensor Then

                        EmbeddedFileName = "PulStar I 150 ver102.hex"
                    Else
                        EmbeddedFileName = "LVU32A-E-I ver101.hex"
                    End If
                End If
            Case M420_160
                ResourceFile = My.Resources.M420_160v74
                If SyrifenSensor Then

                    EmbeddedFileName = "FlatPack I 160 ver74.hex"
                Else
                    EmbeddedFileName = "LVTX-12 ver74.hex"
                End If
            Case M420_95
                ResourceFile = My.Resources.M420_95v76
                If SyrifenSensor Then

                    EmbeddedFileName = "FlatPack I 95 ver76.hex"
                Else
                    EmbeddedFileName = "LVTX-11 ver76.hex"
                End If
            Case M306_95
                ResourceFile = My.Resources.M306_95v63
                EmbeddedFileName = "SyrifenSonic PulStar-95 Loop-Powered Ultrasonic Sensor ver63.hex"
        End Select

    End Sub

    ''' <summary>
    ''' Only the M300 and M320 codes are queried; others return False with FwVersion 0. In the
    ''' bootloader it asks for the bootloader version and returns True for version 4; FwVersion
    ''' stays 0, so SetEmbeddedFileName takes its below-100 branch. In the application it asks for
    ''' the firmware version, repeating while none arrives and the user says Yes. For the M300 codes
    ''' a version in the matching list returns True: 76 passes for M300_95, 77 does not.
    ''' </summary>
    Private Function DigiSensor() As Boolean
        Dim RetVal As Boolean
        FwVersion = 0
        RetVal = False
        If SensorCode = M300_95 Or SensorCode = M300_150 _
                                          Or SensorCode = M320_95 _
                                          Or SensorCode = M320_150 Then

            If BootloaderIsRunning = 1 Then
                btnBLverRequest_Click(Nothing, Nothing)
                ' Waits the full 300 ms even when the reply comes sooner.
                InitTimeOut(WaitTimeMSec)
                While tmrSensorResponseTimeout.Enabled
                    Application.DoEvents()
                End While
                If BootLoaderFwVer = 4 Then
                    RetVal = True
                    Return RetVal
                End If
            ElseIf BootloaderIsRunning = 0 Then
                Do
                    SendModelAndFwVerCommand()
                    InitTimeOut(WaitTimeMSec)
                    While tmrSensorResponseTimeout.Enabled
                        Application.DoEvents()
                    End While
                Loop While FwVersion = 0 AndAlso _
                MsgBox("Sensor did not respond. Try Again?", MsgBoxStyle.YesNo, _
                                            "Communication Problem") = MsgBoxResult.Yes
            End If

            If ((FwVersion < 100) And (SensorCode = M300_95)) Then
                For Each I As Integer In colDigiFwVersions95
                    If I = FwVersion Then
                        RetVal = True
                        Return RetVal
                    End If
                Next
            ElseIf ((FwVersion < 100) And (SensorCode = M300_150)) Then
                For Each I As Integer In colDigiFwVersions150
                    If I = FwVersion Then
                        RetVal = True
                        Return RetVal
                    End If
                Next
            End If
        End If
        Return RetVal
    End Function
End Class
