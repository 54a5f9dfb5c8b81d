Imports System.IO
Imports System.Text

Public Class CanTests
    Inherits ProgramTest

    ''' <summary>
    ''' Node 3 has every object read, but node 12 lacks 2002-00, so its GMR head line carries the
    ''' read error and the zip is still written.
    ''' </summary>
    <Fact>
    Public Sub SromJobZipsEachModulesSromAndOptions()
        MakeFile("C:\QDDynaCool\MultiVu\a.log")
        ' The trailing null is cut off, so the name, and thus the SROM file name, is "VSM Motor".
        MakeObject(3, "1008-00", Encoding.UTF8.GetBytes("VSM Motor" & vbNullChar))
        MakeObject(3, "2000-00", {1, 2, 3, 255})
        MakeObject(3, "2001-00", BitConverter.GetBytes(5))
        MakeObject(3, "2002-00", BitConverter.GetBytes(-7))
        MakeObject(12, "1008-00", Encoding.UTF8.GetBytes("Temp"))
        MakeObject(12, "2000-00", {9, 8})
        MakeObject(12, "2001-00", BitConverter.GetBytes(42))
        Dim form As MainForm = StartForm()
        ' With software versions off, zipping does not need the Versions tool, whose absence stops
        ' the zip.
        form.cbIncludeSW.Checked = False

        Dim zipPath As String = ZipFileName(ZipLogs(form))
        Assert.Equal(New Byte() {1, 2, 3, 255}, ZipEntryBytes(zipPath, "SROMs/3_VSM Motor.srom"))
        Assert.Equal(New Byte() {9, 8}, ZipEntryBytes(zipPath, "SROMs/12_Temp.srom"))
        Assert.Equal({"Node 3: VSM Motor", "Module options: 5", "GMR head option: -7",
                      "Node 12: Temp", "Module options: 42",
                      "GMR head option: ReadSDO returned error ""object does not exist in object directory"" while reading 12: 0x2002, 0x0"},
                     Encoding.UTF8.GetString(ZipEntryBytes(zipPath, "DynaCool/OptionDump.txt")).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' StartForm records every status text through TextChanged, so passing progress messages
        ' can be checked afterwards.
        Assert.Contains(StatusTexts, Function(text) text.EndsWith("Reading SROM from node 12..."))
    End Sub

    ' QdCan.Instance keeps its first board, so test.sh runs this test alone.
    <Fact, Trait("Category", "NoCanBoard")>
    Public Sub StartWithoutCanBoardDisablesCanOptions()
        ' With no nodes folder there is no board, so starting shows one "CAN Error" box and turns
        ' the CAN options off.
        Environment.SetEnvironmentVariable("CANCOMM_NODES", Nothing)
        MakeFile("C:\QDDynaCool\MultiVu\a.log")
        Dim form As MainForm = StartForm()
        Assert.Equal({"CAN Error"}, MessageCaptions)
        Assert.False(form.cbIncludeSROMs.Checked OrElse form.cbIncludeSROMs.Enabled)
        Assert.False(form.cbIncludeFW.Checked OrElse form.cbIncludeFW.Enabled)
    End Sub

    ''' <summary>
    ''' The same bytes are read as several widths. FF is -1 as S8, returned as a Short, and 255 as
    ''' U8. -3L read as U64 is 2^64 - 3 = 18446744073709551613.
    ''' </summary>
    <Fact>
    Public Sub ReadSdoConvertsEachType()
        MakeObject(5, "3000-01", {&HFF})
        MakeObject(5, "3000-02", {&HFF, &HFF})
        MakeObject(5, "3000-03", {&HFE, &HFF, &HFF, &HFF})
        MakeObject(5, "3000-04", BitConverter.GetBytes(-3L))
        MakeObject(5, "3000-05", BitConverter.GetBytes(1.5F))
        MakeObject(5, "3000-06", BitConverter.GetBytes(2.25))
        ' A string ends at its first null byte, or at the end of the object when it has none.
        MakeObject(5, "3000-07", Encoding.UTF8.GetBytes("Name" & vbNullChar & "junk"))
        MakeObject(5, "3000-08", Encoding.UTF8.GetBytes("Name"))
        MakeObject(5, "3000-09", {0, 1, 2})
        Dim can As QdCan = QdCan.Instance
        Assert.Equal(CShort(-1), can.ReadSDO(5, &H3000, 1, TCanType.S8))
        Assert.Equal(CByte(255), can.ReadSDO(5, &H3000, 1, TCanType.U8))
        Assert.Equal(CShort(-1), can.ReadSDO(5, &H3000, 2, TCanType.S16))
        Assert.Equal(CUShort(65535), can.ReadSDO(5, &H3000, 2, TCanType.U16))
        Assert.Equal(-2, can.ReadSDO(5, &H3000, 3, TCanType.S32))
        Assert.Equal(4294967294UI, can.ReadSDO(5, &H3000, 3, TCanType.U32))
        Assert.Equal(-3L, can.ReadSDO(5, &H3000, 4, TCanType.S64))
        Assert.Equal(18446744073709551613UL, can.ReadSDO(5, &H3000, 4, TCanType.U64))
        Assert.Equal(1.5F, can.ReadSDO(5, &H3000, 5, TCanType.F32))
        Assert.Equal(2.25, can.ReadSDO(5, &H3000, 6, TCanType.F64))
        Assert.Equal("Name", can.ReadSDO(5, &H3000, 7, TCanType.STR))
        Assert.Equal("Name", can.ReadSDO(5, &H3000, 8, TCanType.STR))
        Assert.Equal(New Byte() {0, 1, 2}, can.ReadSDO(5, &H3000, 9, TCanType.Bin))
        ' This object is made after Instance was taken, so reads look objects up at call time.
        MakeObject(100, "1008-00", Encoding.UTF8.GetBytes("Far"))
        Assert.Equal("Far", can.ReadSDO(100, &H1008, 0, TCanType.STR))
    End Sub

    <Fact>
    Public Sub WriteSdoThenReadSdoGivesTheValueBack()
        Directory.CreateDirectory(Path.Combine(NodesFolder, "7"))
        Dim can As QdCan = QdCan.Instance
        can.WriteSDO(7, &H2001, 0, -123456, TCanType.S32)
        can.WriteSDO(7, &H1008, 0, "Module", TCanType.STR)
        Assert.Equal(-123456, can.ReadSDO(7, &H2001, 0, TCanType.S32))
        Assert.Equal("Module", can.ReadSDO(7, &H1008, 0, TCanType.STR))
    End Sub

    <Fact>
    Public Sub ReadErrorsThrowCanExceptionWithTheirCodes()
        MakeObject(5, "3000-02", {1, 2})
        Dim can As QdCan = QdCan.Instance
        ' 3000-01 does not exist, which gives R_ABORT with SDO abort code 0x06020000.
        Dim missing As CANException = Assert.Throws(Of CANException)(Function() can.ReadSDO(5, &H3000, 1, TCanType.U32))
        Assert.Equal(CInt(CANCOMMReturnCode.R_ABORT), missing.Data("CANError"))
        Assert.Equal(&H6020000, missing.Data("SDOError"))
        Dim tooShort As CANException = Assert.Throws(Of CANException)(Function() can.ReadSDO(5, &H3000, 2, TCanType.U32))
        Assert.Equal(CANOpenError.COP_k_DATATYPE_LENGTH_TO_LOW, tooShort.Data("SDOError"))
        ' Node 6 has no folder at all, and reading it still throws CANException.
        Assert.Throws(Of CANException)(Function() can.ReadSDO(6, &H1008, 0, TCanType.STR))
    End Sub

    <Fact>
    Public Sub ReadSdoRetryAfterAnErrorGetsTheWholeValue()
        Directory.CreateDirectory(Path.Combine(NodesFolder, "5"))
        Dim can As QdCan = QdCan.Instance
        ' Calls go 1 before the first attempt, 2 after it fails (creating the object), and 3
        ' before the second attempt, which then succeeds.
        Dim calls As Integer
        ' The hook runs before and after each attempt: the object appears once the first has failed.
        can.MyDoEventsMethod = Sub()
                                   calls += 1
                                   If calls = 2 Then MakeObject(5, "1008-00", Encoding.UTF8.GetBytes("VSM Motor"))
                               End Sub
        can.numberOfAttempts = 2
        ' QdCan.Instance is shared by every test, so its settings are restored even when the
        ' assertion fails.
        Try
            Assert.Equal("VSM Motor", can.ReadSDO(5, &H1008, 0, TCanType.STR))
        Finally
            can.numberOfAttempts = 1
            can.MyDoEventsMethod = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub DomainConversionsRejectWrongSizes()
        Dim can As QdCan = QdCan.Instance
        ' Offset 1 of {1, 2, 3} leaves bytes 2 and 3, and little-endian that is 0x0302. Offset 2
        ' leaves one byte, too few for S16.
        Assert.Equal(CShort(&H302), can.GetValueFromDomain({1, 2, 3}, 1, TCanType.S16))
        Assert.Throws(Of CANException)(Function() can.GetValueFromDomain({1, 2, 3}, 2, TCanType.S16))
        Assert.Equal("ab", can.GetValueFromDomain(Encoding.UTF8.GetBytes("xab"), 1, TCanType.STR))
        ' Twelve bytes make three Integers; ten bytes are not a multiple of four and throw.
        Assert.Equal({1, 2, 3}, can.ConvertDomainToArray(BitConverter.GetBytes(1).Concat(BitConverter.GetBytes(2)).Concat(BitConverter.GetBytes(3)).ToArray, GetType(Integer)))
        Assert.Throws(Of CANException)(Function() can.ConvertDomainToArray(New Byte(9) {}, GetType(Integer)))
    End Sub
End Class
