''' <summary>Program Sensor, pressed as a user presses it, with the sensor's stand-in.</summary>
Public Class ProgrammingTests
    ' An Intel HEX record with its checksum.
    Private Shared Function Record(ByVal Address As Integer, ByVal RecordType As Integer, ByVal ParamArray Data() As Byte) As String
        Dim Bytes As New List(Of Byte) From {CByte(Data.Length), CByte(Address \ 256), CByte(Address Mod 256), CByte(RecordType)}
        Bytes.AddRange(Data)
        Bytes.Add(CByte((256 - Bytes.Sum(Function(B) CInt(B)) Mod 256) Mod 256))
        Return ":" & String.Concat(Bytes.Select(Function(B) B.ToString("X2")))
    End Function

    ' A firmware file for the sensor code, with Extra data records before the code's record.
    Private Shared Function HexFile(ByVal Run As ProgramRun, ByVal SensorCode As Byte, ByVal Extra As Integer, Optional ByVal EndRecord As Boolean = True) As String
        Dim Lines As New List(Of String)
        For I As Integer = 0 To Extra - 1
            Lines.Add(Record(I * 16, 0, CByte(I), 0))
        Next
        Lines.Add(Record(&H7DBC, 0, SensorCode, 1))
        If EndRecord Then Lines.Add(":00000001FF")
        Dim FilePath As String = Path.Combine(Run.Folder, "firmware.hex")
        File.WriteAllLines(FilePath, Lines)
        Return FilePath
    End Function

    Private Shared Function PressProgram(ByVal Form As frmMain) As Boolean
        If Not ProgramRun.Started(Form) Then Return False
        Form.btnProgram.PerformClick()
        Return True
    End Function

    ' Types the path into the path box once start-up is over, then presses Program Sensor.
    Private Shared Function ProgramFile(ByVal FilePath As String) As Func(Of frmMain, Boolean)
        Return Function(Form)
                   If Not ProgramRun.Started(Form) Then Return False
                   Form.txtHexFilePath.Text = FilePath
                   Return PressProgram(Form)
               End Function
    End Function

    Private Shared Function Programmed(ByVal Form As frmMain) As Boolean
        Return OverallSuccess AndAlso Form.btnProgram.Enabled
    End Function

    <Fact>
    Public Sub EmbeddedImageIsProgrammedThroughTheBootloader()
        Using Run As New ProgramRun("101 application 78 4 0")
            Dim ProgressBar As Integer
            Run.Run({"COM1"}, AddressOf PressProgram,
                    Function(Form)
                        ProgressBar = Form.pbBL.Value
                        Return Programmed(Form)
                    End Function)
            Assert.True(Run.SensorSaid("entered the bootloader"))
            Assert.Contains("Sensor confirmed requested baud rate.", Run.Messages)
            Assert.True(Run.SensorSaid("line 0: :020000000000FE" & vbLf & "line 1: :027DBC00654E12" & vbLf &
                                       "line 2: :00000001FF" & vbLf & "programming done"), Run.SensorOutput)
            Assert.True(ProgressBar > 0)
        End Using
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Run({"COM1"}, AddressOf PressProgram, AddressOf Programmed)
            Assert.True(Run.SensorSaid("programming done"))
            Assert.False(Run.SensorSaid("command 135"))
        End Using
    End Sub

    <Fact>
    Public Sub BrowsedHexFileIsProgrammedLineByLine()
        Using Run As New ProgramRun("101 application 78 4 0")
            Dim FilePath As String = HexFile(Run, 101, 40)
            Run.Answers("Open") = FilePath
            Dim Settings = Bootloader.My.MySettings.Default
            ' Mono's dialog opens nothing from the default c:\, which is no folder here.
            Settings.InitialBrowseFolder = Path.GetTempPath()
            Run.Run({"COM1"},
                    Function(Form)
                        If Not ProgramRun.Started(Form) Then Return False
                        Form.btnBrowse.PerformClick()
                        Assert.Equal(FilePath, Form.txtHexFilePath.Text)
                        Assert.Equal(FilePath, Settings.LastHexFilePath)
                        Assert.Equal(Run.Folder, Settings.InitialBrowseFolder)
                        Assert.True(Form.btnProgram.Enabled)
                        Return PressProgram(Form)
                    End Function,
                    Function(Form)
                        If Not Programmed(Form) Then Return False
                        Assert.Equal(41, Form.pbBL.Maximum)
                        Assert.Equal(40, Form.pbBL.Value)
                        Return True
                    End Function)
            Dim Lines As String() = File.ReadAllLines(FilePath)
            For I As Integer = 0 To Lines.Length - 1
                Assert.True(Run.SensorSaid("line " & I & ": " & Lines(I) & vbLf), "line " & I)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FileForAnotherModelIsRefusedUnlessTheFactoryVersionSaysYes()
        Using Run As New ProgramRun("101 application 78 4 0")
            Run.Run({"COM1"}, ProgramFile(HexFile(Run, 102, 1)))
            Assert.Contains("File/Sensor Mismatch", Run.Boxes)
            Assert.False(Run.SensorSaid("command 135"))
            Assert.False(Run.SensorSaid("line "))
        End Using
        Using Run As New ProgramRun("101 application 78 4 0")
            Run.Answers("File/Sensor Mismatch") = "Yes"
            Run.Run({"COM1", "FACTORY5550100123"}, ProgramFile(HexFile(Run, 102, 1)), AddressOf Programmed)
            Assert.True(Run.SensorSaid("programming done"))
        End Using
    End Sub

    <Fact>
    Public Sub FileWithoutEndRecordIsSentOnlyWhenTheUserSaysYes()
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Run({"COM1"}, ProgramFile(HexFile(Run, 101, 1, EndRecord:=False)))
            Assert.Contains("Suspicious File", Run.Boxes)
            Assert.False(Run.SensorSaid("start bootloading"))
        End Using
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Answers("Suspicious File") = "Yes"
            Run.Run({"COM1"}, ProgramFile(HexFile(Run, 101, 1, EndRecord:=False)), Function(Form) Run.SensorSaid("line 1: "))
        End Using
    End Sub

    <Fact>
    Public Sub MissingFileAndBadRecordFailWithoutSuccess()
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Run.Run({"COM1"}, ProgramFile(Path.Combine(Run.Folder, "missing.hex")))
            Assert.Contains("File Problem", Run.Boxes)
            Assert.False(Run.SensorSaid("start bootloading"))
        End Using
        Using Run As New ProgramRun("101 bootloader 78 4 0")
            Dim FilePath As String = HexFile(Run, 101, 2)
            Dim Lines As String() = File.ReadAllLines(FilePath)
            Lines(1) = Lines(1).Substring(0, Lines(1).Length - 2) & "00"
            File.WriteAllLines(FilePath, Lines)
            Run.Run({"COM1"}, ProgramFile(FilePath), Function(Form) Run.Boxes.Contains("SENSOR NOT PROGRAMMED") AndAlso Form.btnProgram.Enabled)
            Assert.True(Run.SensorSaid("programming failed"))
            Assert.False(OverallSuccess)
        End Using
    End Sub
End Class
