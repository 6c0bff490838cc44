' Stand-in for the sensor, a device this machine lacks. It reads the program's bytes on standard
' input and answers on standard output, so that socat can put it behind a pseudo-terminal:
'   socat pty,raw,echo=0,link=COM1 EXEC:"mono Sensor.exe 101 application 78 4 0"
' Its protocol is worked out from src/frmMain.vb, its only caller. What it does goes to standard
' error, for a person or a test to read.
Module Sensor
    Private Input, Output As Stream
    Private SensorCode, FirmwareVersion, BootloaderVersion, IDTag As Byte
    Private InBootloader As Boolean

    Function Main(ByVal Args() As String) As Integer
        If Args.Length <> 5 Then
            Console.Error.WriteLine("usage: Sensor.exe SENSORCODE application|bootloader FIRMWAREVERSION BOOTLOADERVERSION IDTAG")
            Return 2
        End If
        SensorCode = CByte(Args(0))
        InBootloader = LCase(Args(1)) = "bootloader"
        FirmwareVersion = CByte(Args(2))
        BootloaderVersion = CByte(Args(3))
        IDTag = CByte(Args(4))
        Input = Console.OpenStandardInput()
        Output = Console.OpenStandardOutput()
        Log("sensor code " & SensorCode & ", running its " & If(InBootloader, "bootloader", "application"))

        Do
            Dim B As Integer = Input.ReadByte()
            If B < 0 Then Exit Do
            If B = &HAA Then
                TaggedCommand(ReadFrame(B, 5))
            ElseIf Not InBootloader Then
                Log("ignored byte 0x" & Hex(B))
            ElseIf B = &H81 Then
                BootloaderCommand(ReadFrame(B, 2))
            ElseIf B = &H82 Or B = &H84 Or B = &H89 Then
                BootloaderCommand(ReadFrame(B, 1))
            ElseIf B = Asc(":") Then
                HexLine()
            Else
                Log("ignored byte 0x" & Hex(B))
            End If
        Loop
        Return 0
    End Function

    Private Sub Log(ByVal Text As String)
        Console.Error.WriteLine(Text)
    End Sub

    ' The first byte and Count more; the last byte must be the sum of the others modulo 256.
    Private Function ReadFrame(ByVal First As Integer, ByVal Count As Integer) As Byte()
        Dim Frame(Count) As Byte
        Frame(0) = CByte(First)
        For I As Integer = 1 To Count
            Dim B As Integer = Input.ReadByte()
            If B < 0 Then Return Nothing
            Frame(I) = CByte(B)
        Next
        If Frame(Count) <> Sum(Frame, Count) Then
            Log("bad checksum on command 0x" & Hex(First))
            Return Nothing
        End If
        Return Frame
    End Function

    Private Function Sum(ByVal Bytes() As Byte, ByVal Count As Integer) As Byte
        Dim Total As Integer = 0
        For I As Integer = 0 To Count - 1
            Total += Bytes(I)
        Next
        Return CByte(Total Mod 256)
    End Function

    ' Sends the bytes followed by their sum modulo 256.
    Private Sub Answer(ByVal ParamArray Bytes() As Byte)
        Dim Frame(Bytes.Length) As Byte
        Bytes.CopyTo(Frame, 0)
        Frame(Bytes.Length) = Sum(Bytes, Bytes.Length)
        Output.Write(Frame, 0, Frame.Length)
        Output.Flush()
    End Sub

    ' AA, tag, command, b3, b4, checksum; each answer is a header and four data bytes.
    Private Sub TaggedCommand(ByVal Frame() As Byte)
        If Frame Is Nothing Then Exit Sub
        If Frame(1) <> 0 And Frame(1) <> IDTag Then
            Log("command " & Frame(2) & " for ID tag " & Frame(1) & " ignored")
            Exit Sub
        End If
        Log("command " & Frame(2))
        If InBootloader Then
            If Frame(2) = 3 Then Answer(&HAA, &H84, &HFC, &HFD, &HFE)
            Exit Sub
        End If
        Select Case Frame(2)
            Case 3
                Answer(&HAA, 3, SensorCode, FirmwareVersion, IDTag)
            Case 5
                ' Program memory at BC 7D holds the sensor code; elsewhere it reads as erased.
                Answer(&HAA, Frame(3), Frame(4), If(Frame(3) = &HBC And Frame(4) = &H7D, SensorCode, CByte(&HFF)), 0)
            Case 123
                Answer(&HAA, &H83, SensorCode, FirmwareVersion, 0)
            Case &H87
                Answer(&HAA, &H87, Frame(3), Frame(4), IDTag)
                InBootloader = True
                Log("entered the bootloader")
        End Select
    End Sub

    Private Sub BootloaderCommand(ByVal Frame() As Byte)
        If Frame Is Nothing Then Exit Sub
        Select Case Frame(0)
            Case &H81
                Log("baud divisor (BRG) " & Frame(1))
                Answer(&H81, Frame(1))
            Case &H82
                Answer(&H82, SensorCode)
            Case &H89
                Answer(&H89, BootloaderVersion)
            Case &H84
                Log("start bootloading")
                RequestLine(0)
        End Select
    End Sub

    ' A real sensor takes milliseconds for each line (serial time and its flash write).
    Private Sub RequestLine(ByVal LineNumber As Integer)
        Threading.Thread.Sleep(20)
        Answer(&H88, CByte(LineNumber And &HFF), CByte((LineNumber \ 256) And &HFF))
    End Sub

    ' ':' has come; then the line number (low, high) and the rest of an Intel HEX record, whose
    ' length field says how many characters follow.
    Private Sub HexLine()
        Dim LineNumber As Integer = Input.ReadByte() + 256 * Input.ReadByte()
        Dim Record As String = ":" & ReadText(2)
        Dim Valid As Boolean = False
        Dim RecordType As Integer = -1
        Try
            Record &= ReadText(8 + 2 * Convert.ToInt32(Mid(Record, 2, 2), 16))
            Dim Total As Integer = 0
            For I As Integer = 2 To Len(Record) - 1 Step 2
                Total += Convert.ToInt32(Mid(Record, I, 2), 16)
            Next
            Valid = Total Mod 256 = 0
            RecordType = Convert.ToInt32(Mid(Record, 8, 2), 16)
        Catch ex As Exception
        End Try
        Log("line " & LineNumber & ": " & Record & If(Valid, "", " BAD CHECKSUM"))
        If Not Valid Then
            Log("programming failed")
            Answer(&H86)
        ElseIf RecordType = 1 Then
            Log("programming done")
            Answer(&H85)
        Else
            RequestLine(LineNumber + 1)
        End If
    End Sub

    Private Function ReadText(ByVal Count As Integer) As String
        Dim Text As String = ""
        For I As Integer = 1 To Count
            Dim B As Integer = Input.ReadByte()
            If B < 0 Then Exit For
            Text &= ChrW(B)
        Next
        Return Text
    End Function
End Module
