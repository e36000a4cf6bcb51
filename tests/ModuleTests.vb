''' <summary>
''' The App's helper modules and message dialog, as the App calls them.
''' </summary>
Public Class ModuleTests
    Inherits TempDirTest

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test starts with the shared base path on its
    ''' own temp folder and the language set to English.
    ''' </summary>
    Public Sub New()
        gcBasePath = dir
        gLanguage = "English"
    End Sub

    ''' <summary>
    ''' Parent folders are created first, so names such as "m/A/BUFFER0.PAR" work.
    ''' </summary>
    Private Function Write(ByVal name As String, ByVal text As String) As String
        Dim fn As String = Path.Combine(dir, name)
        Directory.CreateDirectory(Path.GetDirectoryName(fn))
        File.WriteAllText(fn, text)
        Return fn
    End Function

    <Fact>
    Public Sub FormMsgBoxShowsInfoAndGivesOkOrCancel()
        ' CancelVisible = False is expected to leave ButtonCancel disabled.
        Using f As New FormMsgBox With {.Title = "T", .Info = "Hello", .CancelVisible = False}
            f.Show()
            Windows.Forms.Application.DoEvents()
            Assert.Equal("Hello", f.LabelInfo.Text)
            Assert.False(f.ButtonCancel.Enabled)
        End Using
        Using f As New FormMsgBox With {.Info = "Again"}
            f.Show()
            Windows.Forms.Application.DoEvents()
            f.ButtonOk.PerformClick()
            Assert.True(f.Ok)
            ' The same form is shown again after OK, to check that Cancel turns Ok back to False.
            f.Show()
            Windows.Forms.Application.DoEvents()
            f.ButtonCancel.PerformClick()
            Assert.False(f.Ok)
        End Using
    End Sub

    <Fact>
    Public Sub LanguagePicksTheText()
        gLanguage = "Chinese"
        Assert.Equal("中", Lang("中", "en"))
        gLanguage = "English"
        Assert.Equal("en", Lang("中", "en"))
        ' Only "Chinese" picks the first text; any other language, even an unknown one, gives the
        ' English text.
        gLanguage = "Russian"
        Assert.Equal("en", Lang("中", "en"))
        Dim m() As String = {"zh", "en", "big5", "ru"}
        ' With gLanguage still "Russian", LangM(m) with no language gives the first entry. An
        ' unlisted language such as French also falls back to the first entry.
        Assert.Equal({"zh", "en", "big5", "ru", "zh"}, {LangM(m), LangM(m, "English"), LangM(m, "ChineseBig5"), LangM(m, "Russian"), LangM(m, "French")})
    End Sub

    <Fact>
    Public Sub ChecksumsAndHashes()
        ' These are the standard check values for CRC-32 of "123456789" and SHA-256 of "abc".
        Assert.Equal(&HCBF43926L, CalcCrc32(Text.Encoding.ASCII.GetBytes("123456789")))
        Dim sum() As Byte = Nothing
        Assert.Equal("BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD", CalcSHA256(Text.Encoding.ASCII.GetBytes("abc"), sum))
        Assert.Equal(32, sum.Length)
        Dim fn As String = Path.Combine(dir, "c.bin")
        File.WriteAllBytes(fn, New Byte(99) {})
        Assert.Equal(0L, CalcFileChecksum(fn))
        File.WriteAllBytes(fn, Enumerable.Repeat(CByte(&HFF), 100).ToArray())
        Assert.Equal(25500L, CalcFileChecksum(fn))
        File.WriteAllBytes(fn, {0, &HFF, &H12, 0, 3})
        ' The byte sum is 0 + 255 + 18 + 0 + 3 = 276 = &H114. The first three bytes alone sum to
        ' 273 = &H111.
        Assert.Equal(&H114L, CalcFileChecksum(fn))
        Assert.Equal(&H111L, CalcFileChecksum(fn, 0, 3))
        Dim md5 As String = ""
        Assert.True(ModuleOption.CalcFileMd5(fn, md5) > 0)
        Assert.Equal(String.Concat(Security.Cryptography.MD5.Create().ComputeHash(File.ReadAllBytes(fn)).Select(Function(b) b.ToString("X2"))), md5)
        Assert.Equal(0, ModuleOption.CalcFileMd5(Path.Combine(dir, "none"), md5))
        ' The value is kept to its low 32 bits in eight digits, so &H123456789 gives "23456789".
        ' True prints the high and low halves.
        Assert.Equal({"00001234", "23456789", "00000000 00001234"}, {HexCheckSum32(&H1234), HexCheckSum32(&H123456789L), HexCheckSum32(&H1234, True)})
        ' The area name is padded to eight characters: index 1 is CE1 and index 4 is PART.
        Assert.Equal({"CE1     : 00001234", "PART    : 00000001 23456789"}, {HexCheckSum(1, &H1234), HexCheckSum(4, &H123456789L, True)})
    End Sub

    <Fact>
    Public Sub DiskRoomOnTheRoot()
        ' Long.MaxValue \ 4 is far beyond any disk, so every check asking for it must fail.
        Dim huge As Long = Long.MaxValue \ 4, free, size As Long
        Assert.True(ModuleOption.CheckDiskFreeSpace("/", 1))
        Assert.False(ModuleOption.CheckDiskFreeSpace("/", huge))
        Assert.True(ModuleOption.CheckDiskFreeSpace(1, "/", free))
        Assert.True(free > 0)
        Assert.False(ModuleOption.CheckDiskFreeSpace(huge, "/", free))
        Dim fn As String = Write("f.bin", "12345")
        Assert.True(ModuleOption.CheckDiskFreeSpace(fn, size, "/", free))
        ' The four-argument form also returns the file's size, here the five bytes written.
        Assert.Equal(5L, size)
        Assert.False(ModuleOption.CheckDiskFreeSpace(Path.Combine(dir, "none"), size, "/", free))
    End Sub

    <Fact>
    Public Sub TextFileLinesAndKeys()
        Dim fn As String = Write("t.txt", "a=1" & vbCrLf & vbCrLf & "b=2=3" & vbCrLf & "  c=4  " & vbCrLf)
        Dim lines() As String = Nothing
        Assert.True(ReadAllTextLine(fn, lines))
        Assert.Equal({"a=1", "b=2=3", "c=4"}, lines)
        ' With a key filter, only the lines whose key matches are kept; no match gives False.
        Assert.True(ReadAllTextLine(fn, lines, False, "c"))
        Assert.Equal({"c=4"}, lines)
        Assert.False(ReadAllTextLine(fn, lines, False, "zz"))
        ' GetS is expected to give "0" for a line holding two "=" and for a missing key.
        Assert.Equal({"4", "0", "0"}, {GetS("c", {"a=1", "b=2=3", "c=4"}), GetS("b", {"b=2=3"}), GetS("x", {"a=1"})})
    End Sub

    <Fact>
    Public Sub ComboItemsAreAppendedOnce()
        Using f As New Windows.Forms.Form, combo As New Windows.Forms.ComboBox
            f.Controls.Add(combo)
            SetComboBoxItems(combo, {"A", "B"}, "C", "A")
            SetComboBoxItems(combo, {"A", "B"}, "C", "D")
            ' Items already present are skipped, so the second call adds only D.
            Assert.Equal({"A", "B", "C", "D"}, combo.Items.Cast(Of String).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub MasterParametersAreFoundAndCopied()
        Dim m As String = Path.Combine(dir, "m")
        Write("m/A/BUFFER0.PAR", "W,X,ScanMaster,CID1,0")
        Write("m/A/buffer0.buf", "data")
        Write("m/B/BUFFER0.PAR", "W,X,ScanMaster,CID2,0")
        Write("m/C/BUFFER0.PAR", "W,X,Other,CID1,0")
        Dim names() As String = Nothing
        ' Only PAR files whose third field is ScanMaster count, so C is left out. The fourth field
        ' is matched against the id filter, and "" matches any id.
        Assert.True(ScanMasterPar(m, names, ""))
        Assert.Equal({"A", "B"}, names.OrderBy(Function(n) n).ToArray())
        Assert.True(ScanMasterPar(m, names, "CID1"))
        Assert.Equal({"A"}, names)
        Assert.False(ScanMasterPar(m, names, "CID9"))
        Dim buf As String = Path.Combine(dir, "buf")
        Directory.CreateDirectory(buf)
        ' The master folder's buffer files are copied into the buffer folder; a folder that does
        ' not exist gives False.
        Assert.True(OpenMasterPar(buf, Path.Combine(m, "A")))
        Assert.Equal("data", File.ReadAllText(Path.Combine(buf, "buffer0.buf")))
        Assert.False(OpenMasterPar(buf, Path.Combine(m, "Z")))
    End Sub

    <Fact>
    Public Sub NandSwBitsAutomaticAndGiven()
        Dim bits, bytes, bad As Integer
        Assert.True(GetInitSwbit(128L << 20, 2048, 1024, "X", bits, bytes, bad))
        Assert.Equal({1, 512, 20}, {bits, bytes, bad})
        Assert.True(GetInitSwbit(512L << 20, 4224, 2048, "X", bits, bytes, bad))
        Assert.Equal({4, 528, 41}, {bits, bytes, bad})
        Assert.True(GetInitSwbit(512L << 20, 8640, 2048, "X", bits, bytes, bad))
        Assert.Equal(540, bytes)
        Assert.True(GetInitSwbit(512L << 20, 2048, 2048, "4/528+40", bits, bytes, bad))
        ' A given spec such as "4/528+40" is taken as bits/bytes+bad.
        Assert.Equal({4, 528, 40}, {bits, bytes, bad})
    End Sub

    <Fact>
    Public Sub AppFlow()
        Dim ini As New ModuleFile.AppIniStructure With {.CheckId = True, .CheckBadBlock = True, .Blank = True, .Program = True, .Verify = True}
        ' Steps are joined with "+" in this order. CheckBadBlock adds no text of its own, and an
        ' empty structure gives "".
        Assert.Equal("Check Device+Blank-check+Program+Verify", GetAppFlow(ini))
        Assert.Equal("", GetAppFlow(New ModuleFile.AppIniStructure))
    End Sub

    <Fact>
    Public Sub UidSupportAndMode()
        Dim mode As Integer = 5
        ' mode is overwritten whichever way the check goes: the starting 5 becomes 1 when
        ' supported and 0 when not.
        Assert.True(IsUidSuport("W25N01GVZEIG", "WINBOND", mode))
        Assert.Equal(1, mode)
        Assert.False(IsUidSuport("MX25L6406E", "MXIC", mode))
        Assert.Equal(0, mode)
    End Sub

    <Fact>
    Public Sub LogsAppendToTheDaysFile()
        ' The log name uses year-month-day without leading zeros.
        Dim day As String = Now.Year & "-" & Now.Month & "-" & Now.Day
        SaveLogSite(0, "one", dir)
        SaveLogSite(0, "two", dir)
        SaveLogNormal("three", dir)
        ' Site index 0 writes to the Site1 file, and each call appends one line.
        Dim site() As String = File.ReadAllLines(Path.Combine(dir, "Up848ProLog Site1 " & day & ".log"))
        Assert.Equal(2, site.Length)
        Assert.EndsWith(", two", site(1))
        Assert.EndsWith(", three", File.ReadAllText(Path.Combine(dir, "Up848ProLog Normal " & day & ".log")).TrimEnd())
    End Sub

    <Fact>
    Public Sub EmmcMakersFromEmDat()
        Dim idm() As String = Nothing, manu() As String = Nothing
        ' Before DAT\EM.DAT exists under the base path, the call fails. Afterwards the header row
        ' is skipped and the values are trimmed.
        Assert.False(GetEmmcMidList(idm, manu))
        Write("DAT/EM.DAT", "MID,Manufacturer" & vbLf & "15, Samsung" & vbLf & "90,Hynix")
        Assert.True(GetEmmcMidList(idm, manu))
        Assert.Equal({"15", "90"}, idm)
        Assert.Equal({"Samsung", "Hynix"}, manu)
    End Sub

    <Fact>
    Public Sub RandomDataFillsTheLength()
        Dim buf() As Byte = Nothing
        Assert.True(GetRandomData(buf, 300))
        Assert.Equal(300, buf.Length)
        ' More than one distinct value shows the buffer is not a single repeated byte.
        Assert.True(buf.Distinct().Count() > 1)
    End Sub

    <Fact>
    Public Sub HexStringConversions()
        Assert.Equal("0A", Hex00(10))
        ' Sixteen bytes go on each line, with CRLF between lines but none after the last.
        Assert.Equal(New String("0"c, 32) & vbCrLf & New String("0"c, 32), HexALL16B(New Byte(31) {}, 0, 32))
        Assert.Equal("", HexALL16B(New Byte(3) {}, 0, 0))
        ' Values are not zero-padded, and each one is followed by the separator, including the
        ' last.
        Assert.Equal("1,AB,", HexAllInt({1UI, &HABUI}, ","))
        Assert.Equal({"12 34", "34 12"}, {HexALL({&H12, &H34}, , , " "), HexALL({&H12, &H34}, , , " ", True)})
        ' Only every other byte from index 0 is taken: 01 and 03.
        Assert.Equal("0103", HexAllDb({1, 2, 3, 4}))
        ' True reads the bytes little-endian, so "0102" becomes &H0201 = 513.
        Assert.Equal({258L, 513L, 0L}, {StringToLong("0102", False), StringToLong("0102", True), StringToLong("", False)})
        Assert.Equal({258L, 513L}, {LBEndianStrToLng("0102", False), LBEndianStrToLng("0102", True)})
        Assert.Equal(New Byte() {&HA, &H1B}, StringToBytes("0A1B"))
        Assert.Empty(StringToBytes(""))
        Assert.Equal(New Byte() {&H40, &H40}, ArrByteFromStrHex("4040"))
        Assert.Equal(New Byte() {&H1A, &H2B}, StrToHex("1A2B"))
    End Sub

    <Fact>
    Public Sub BitConversions()
        Dim b() As Byte = BytesToBits128({&H1, &H80}, 0, 2)
        ' BytesToBits128 puts bit 0 of byte 0 at index 7. BytesToBits puts it at index 0, so bit 7
        ' of byte 1 lands at index 15.
        Assert.Equal({7, 8}, Enumerable.Range(0, 16).Where(Function(i) b(i) = 1).ToArray())
        b = BytesToBits({&H1, &H80}, 0, 2)
        Assert.Equal({0, 15}, Enumerable.Range(0, 16).Where(Function(i) b(i) = 1).ToArray())
        Assert.Equal(b, BytesToBits({&H1, &H80}, 0, 2, True))
        Dim bits() As Byte = {1, 0, 0, 0, 0, 0, 0, 0, 1, 1}
        ' Here the third argument acts as the last bit index and gives the same bytes as
        ' BitsToBytes with count 10. True packs from the top bit, so a single 1 becomes &H80 and
        ' 1,1 becomes &HC0.
        Assert.Equal(New Byte() {1, 3}, BitsToBytesByLast(bits, 0, 9))
        Assert.Equal(New Byte() {&H80, &HC0}, BitsToBytesByLast(bits, 0, 9, True))
        Assert.Equal(New Byte() {1, 3}, BitsToBytes(bits, 0, 10))
        Assert.Empty(BitsToBytes(bits, 0, 0))
        ' Bits come lowest first: 5 is 1,0,1,0,0,0,0,0.
        Assert.Equal(New Byte() {1, 0, 1, 0, 0, 0, 0, 0}, ByteToBits(CByte(5)))
        Dim s As String = ""
        Assert.Equal("10100000", ByteToBits(5))
        ByteToBits(5, s)
        Assert.Equal("10100000", s)
    End Sub

    <Fact>
    Public Sub PaddingAndEndianStrings()
        Assert.Equal({"0A", "00"}, {AddPre00("A"), AddPre00("")})
        Assert.Equal({"aba5", "5aba"}, {AddPreString("5", "ab", 4), AddSufString("5", "ab", 4)})
        ' A negative value is not cut to the width: -1 gives all 16 digits.
        Assert.Equal({"00FF", "FFFFFFFFFFFFFFFF"}, {AddPre00Long(4, 255), AddPre00Long(4, -1)})
        Assert.Equal({"001234", "3412", "12"}, {HexLongValue(6, &H1234), HexLongValue(4, &H1234, True), HexLongValue(2, &H1234, True)})
    End Sub

    <Fact>
    Public Sub ArrayConversions()
        ' By default the bytes come out in reverse order; the last flag keeps the given order.
        Assert.Equal({"255,2,1", "1,2,255"}, {ArrByteToStrNum({1, 2, 255}, ","), ArrByteToStrNum({1, 2, 255}, ",", , , True)})
        ' With these flags a zero is written as an empty field.
        Assert.Equal("1,,2", ArrIntToStrNum({1, 0, 2}, ",", True, , , True))
        Assert.Equal({"FF 0A", "0a ff"}, {ArrByteToStrHex({&HA, &HFF}, " "), ArrByteToStrHex({&HA, &HFF}, " ", , , True, True)})
        ' ArrByteToStrChr reverses the bytes and keeps the 0. ArrByteToStrChrValid keeps the order
        ' and stops at the first 0, so a leading 0 gives "".
        Assert.Equal("B" & vbNullChar & "A", ArrByteToStrChr({65, 0, 66}))
        Assert.Equal("AB", ArrByteToStrChrValid({65, 66, 0, 67}))
        Assert.True(ArrByteToStrChrValid({0, 65}) = "")
        Dim buf() As Byte = {1, 2, 3}
        Assert.True(RepeatArrByte(buf, , &H11))
        Assert.Equal(New Byte() {&H11, &H11, &H11}, buf)
        ' Each byte is inverted bit by bit: &H0F becomes &HF0.
        Assert.Equal(New Byte() {&HF0, &HFF}, ArrByteToXor({&HF, 0}))
        Assert.Equal(New Byte() {7, 7}, ArrByteToInit(Nothing, 2, 7))
        Assert.Empty(ArrByteToInit(Nothing, 0, 7))
        Dim moto() As Integer = {30, 10, 20}
        ' The indexes of the values are returned in ascending order (10 at 1, 20 at 2, 30 at 0),
        ' and the array itself is sorted in place.
        Assert.Equal({1, 2, 0}, ArraySortL2U(moto))
        Assert.Equal({10, 20, 30}, moto)
    End Sub

    <Fact>
    Public Sub KeyFilters()
        ' Hex keys are uppercased, non-hex keys give Chr(0), and backspace passes through so the
        ' field can still be edited.
        Assert.Equal({"A"c, Chr(0), ChrW(8)}, {GetKeyCharHex("a"c), GetKeyCharHex("g"c), GetKeyCharHex(ChrW(8))})
        Assert.Equal({"5"c, Chr(0)}, {GetKeyCharNumeral("5"c), GetKeyCharNumeral("a"c)})
        Assert.Equal({","c, "-"c, "7"c, Chr(0)}, {GetKeyCharNumeralCommaDashes(","c), GetKeyCharNumeralCommaDashes("-"c), GetKeyCharNumeralCommaDashes("7"c), GetKeyCharNumeralCommaDashes("a"c)})
        Assert.Equal({"A"c, "_"c, Chr(0)}, {GetKeyCharPassword("a"c), GetKeyCharPassword("_"c), GetKeyCharPassword("!"c)})
    End Sub
End Class
