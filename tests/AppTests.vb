''' <summary>
''' Each job run through ClassApp as the host runs it, on a 4 KiB USER area (two areas where said).
''' </summary>
Public Class AppTests
    Inherits TempDirTest
    ''' <summary>
    ''' Each test gets its own ClassApp. reports keeps every ReportApp string in the order it was
    ''' raised.
    ''' </summary>
    Private ReadOnly app As New ClassApp
    Private ReadOnly reports As New List(Of String)
    Private dev As gDeviceStructure
    Private opt As gOptionStructure

    ''' <summary>
    ''' The base path is pointed at the test's temp folder so the App's Buf folder lives there. The
    ''' five-entry arrays match what the host builds, and SelectArea stays False until Give selects
    ''' an area.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(dir, "Buf"))
        gcBasePath = dir
        AddHandler app.ReportApp, Sub(rep) reports.Add(rep)
        ' A single area of &H1000 bytes (4 KiB) serves as USER unless a test widens SizeNor.
        dev.Manu = "TEST" : dev.Device = "NOR4K" : dev.SizeNor = {&H1000L}
        opt.AppName = gcAppName
        opt.Language = "English"
        opt.BufferPath = gcBasePath & "\Buf"
        opt.ChecksumAlgo = "Checksum32"
        ReDim opt.FileName(4), opt.SelectArea(4), opt.SelectAreaSize(4), opt.ChecksumValue(4)
        For i As Integer = 0 To 4
            opt.FileName(i) = ""
        Next
    End Sub

    Private Function Buf(ByVal area As Integer) As Byte()
        ' The tests expect each area's buffer at Buf\buffer{area}.buf, for example buffer1.buf for
        ' CE1.
        Return File.ReadAllBytes(Path.Combine(dir, "Buf", "buffer" & area & ".buf"))
    End Function

    ' Writes a file of the test's and selects it as the area's file.
    Private Function Give(ByVal area As Integer, ByVal name As String, ByVal data() As Byte) As String
        Dim fn As String = Path.Combine(dir, name)
        File.WriteAllBytes(fn, data)
        opt.FileName(area) = fn
        opt.SelectArea(area) = True
        Return fn
    End Function

    Private Shared Function Bytes(ByVal n As Integer, Optional ByVal start As Integer = 0) As Byte()
        Return Enumerable.Range(start, n).Select(Function(i) CByte(i Mod 256)).ToArray()
    End Function

    Private Shared Function Md5(ByVal b() As Byte) As String
        Return String.Concat(Security.Cryptography.MD5.Create().ComputeHash(b).Select(Function(x) x.ToString("X2")))
    End Function

    ''' <summary>
    ''' This is the plain byte sum as uppercase hex padded to eight digits, the form the App
    ''' reports.
    ''' </summary>
    Private Shared Function Sum(ByVal b() As Byte) As String
        Return Hex(b.Sum(Function(x) CLng(x))).PadLeft(8, "0"c)
    End Function

    ''' <summary>
    ''' opt goes ByRef, so each Run leaves the App's results, such as ChecksumValue, in the test's
    ''' own opt.
    ''' </summary>
    Private Function Run(ByVal oper As String) As Boolean
        Return app.RunOper(oper, dev, opt)
    End Function

    <Fact>
    Public Sub CreateBufferMakesAnAreaSizedBuffer()
        Assert.True(Run("CreateBuffer"))
        Assert.Equal(&H1000, Buf(0).Length)
    End Sub

    <Fact>
    Public Sub ClearBufferFillsWithTheEraseValue()
        app.BufferEraseValue = &H5A
        Assert.True(Run("ClearBuffer"))
        Assert.True(Buf(0).All(Function(b) b = &H5A))
    End Sub

    <Fact>
    Public Sub OpenBinPadsAShortFileAndCutsALongOne()
        app.BufferEraseValue = 0
        ' Cancel is set before the run, yet OpenFile is expected to succeed, so a stale Cancel
        ' must not stop a new operation.
        app.Cancel = True ' left over from an earlier operation
        Give(0, "short.bin", Bytes(100, 1))
        Assert.True(Run("OpenFile"))
        ' Bytes(100, 1) is 1 to 100. Padding with the erase value 0 adds &H1000 - 100 = 3996 zero
        ' bytes to fill the 4096-byte area.
        Dim want() As Byte = Bytes(100, 1).Concat(New Byte(&H1000 - 101) {}).ToArray()
        Assert.Equal(want, Buf(0))
        Assert.Equal("USER : " & Sum(want), opt.ChecksumValue(0))
        ' The test expects a SelectAreaSize of 512 for this 100-byte file.
        Assert.Equal(512L, opt.SelectAreaSize(0))
        Give(0, "long.bin", Bytes(&H1800, 3))
        Assert.True(Run("OpenFile"))
        ' A file of &H1800 bytes is cut to its first &H1000 bytes.
        Assert.Equal(Bytes(&H1000, 3), Buf(0))
    End Sub

    <Fact>
    Public Sub OpenHexConvertsIntoTheBufferTheChecksumReads()
        app.OpenFileType = 6
        ' This Intel HEX file has a data record but no end-of-file record, and opening it is
        ' expected to fail.
        Give(0, "blank.hex", Text.Encoding.ASCII.GetBytes(":0400100001020304E2" & vbLf & vbLf))
        Assert.False(Run("OpenFile"))
        ' One record puts 05 06 at &H100, one puts 01 02 03 04 at &H10, and the last is the end
        ' record. Every byte no record writes stays FF.
        Dim hexFile As String = ":020100000506F2" & vbLf & ":0400100001020304E2" & vbLf & ":00000001FF" & vbLf
        Give(0, "a.hex", Text.Encoding.ASCII.GetBytes(hexFile))
        Assert.True(Run("OpenFile"))
        Dim want() As Byte = Enumerable.Repeat(CByte(&HFF), &H1000).ToArray()
        Array.Copy(New Byte() {1, 2, 3, 4}, 0, want, &H10, 4)
        Array.Copy(New Byte() {5, 6}, 0, want, &H100, 2)
        Assert.Equal(want, Buf(0))
        Assert.Equal("USER : " & Sum(want), opt.ChecksumValue(0))
    End Sub

    <Fact>
    Public Sub OpenS19WritesItsRecordsAndMcsIsRefused()
        ' The S1 record writes AA BB CC DD at address &H20. Reading from &H1F shows that the
        ' untouched neighbours stay FF.
        Give(0, "a.s19", Text.Encoding.ASCII.GetBytes("S0030000FC" & vbLf & "S1070020AABBCCDDE6" & vbLf & "S9030000FC" & vbLf))
        app.OpenFileType = 8
        Assert.True(Run("OpenFile"))
        Assert.Equal(New Byte() {&HFF, &HAA, &HBB, &HCC, &HDD, &HFF}, Buf(0).Skip(&H1F).Take(6).ToArray())
        app.OpenFileType = 7
        ' Type 7 (Mcs) is expected to be refused.
        Assert.False(Run("OpenFile"))
    End Sub

    <Fact>
    Public Sub OpenFileNormalLoadsTwoAreas()
        ' With two areas, index 1 is labelled CE1 in its checksum text.
        dev.SizeNor = {&H1000L, &H800L}
        Give(0, "u.bin", Bytes(&H1000))
        Give(1, "c.bin", Bytes(&H800, 7))
        Assert.True(Run("OpenFileNormal"))
        Assert.Equal(Bytes(&H1000), Buf(0))
        Assert.Equal(Bytes(&H800, 7), Buf(1))
        Assert.Equal("CE1 : " & Sum(Bytes(&H800, 7)), opt.ChecksumValue(1))
    End Sub

    <Fact>
    Public Sub OpenWebFileStopsWhenTheMesChecksumDiffers()
        ' Mes.ini sits on the root of the temp folder's drive under UpAutoIni. The Finally block
        ' removes it so other runs do not see it.
        Dim mes As String = Path.Combine(Path.GetPathRoot(dir), "UpAutoIni", "Mes.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(mes))
        Try
            Give(0, "w.bin", Enumerable.Repeat(CByte(&HFF), &H1000).ToArray())
            ' &H1000 bytes of FF sum to 4096 × 255 = &HFF000, which matches this expected
            ' checksum.
            File.WriteAllText(mes, "[MES]" & vbLf & "Checksum=0x000FF000" & vbLf)
            Assert.True(Run("OpenWebFile"))
            ' A differing checksum is expected to be refused with a dialog. DialogCloser closes
            ' the dialog, and the report carries ECM073.
            File.WriteAllText(mes, "Checksum=12345678" & vbLf)
            Using New DialogCloser()
                Assert.False(Run("OpenWebFile"))
            End Using
            Assert.Contains(reports, Function(r) r.Contains("ECM073"))
        Finally
            File.Delete(mes)
        End Try
    End Sub

    <Fact>
    Public Sub SaveFileWritesTheBufferItsNoteAndMd5()
        Give(0, "in.bin", Bytes(&H1000, 5))
        Assert.True(Run("OpenFile"))
        ' Selecting an empty file makes it the area-0 target that SaveFile overwrites.
        Dim out As String = Give(0, "out.bin", {})
        app.IsCalcFileMd5 = True
        app.DataNote = "lot 7"
        Assert.True(Run("SaveFile"))
        Assert.Equal(Bytes(&H1000, 5), File.ReadAllBytes(out))
        ' The note goes beside the output file, with the same base name and .txt.
        Dim note As String = File.ReadAllText(Path.Combine(dir, "out.txt"))
        Assert.StartsWith("lot 7", note)
        Assert.Contains("MD5: " & Md5(Bytes(&H1000, 5)), note)
    End Sub

    <Fact>
    Public Sub SaveFileNormalCopiesTheBufferAndWritesTheNote()
        Give(0, "in.bin", Bytes(&H1000, 9))
        Assert.True(Run("OpenFileNormal"))
        Dim out As String = Give(0, "n.bin", {})
        app.DataNote = "normal note"
        Assert.True(Run("SaveFileNormal"))
        Assert.Equal(Bytes(&H1000, 9), File.ReadAllBytes(out))
        Assert.Equal("normal note", File.ReadAllText(Path.Combine(dir, "n.txt")))
    End Sub

    <Fact>
    Public Sub CalcChecksumIn32And64Bits()
        dev.SizeNor = {&H1000L, &H800L}
        Give(0, "in.bin", Bytes(&H1000))
        Assert.True(Run("OpenFile"))
        opt.SelectArea(1) = True
        Assert.True(Run("CalcChecksum"))
        ' Bytes(&H1000) is 0 to 255 repeated 16 times. Each cycle sums to 32640, and 16 × 32640 =
        ' 522240 = &H7F800.
        Assert.Equal("USER : 0007F800", opt.ChecksumValue(0))
        ' The blocks of CE1's .par are its own, and cover it.
        Dim blocks = File.ReadAllLines(Path.Combine(dir, "Buf", "buffer1.par")).Skip(1)
        Assert.Equal(&H800L, blocks.Sum(Function(l) CLng("&H" & l.Split(","c)(3))))
        opt.ChecksumAlgo = "Checksum64"
        Assert.True(Run("CalcChecksum"))
        ' Checksum64 prints the high and low 32-bit halves as two eight-digit groups.
        Assert.Equal("USER : 00000000 0007F800", opt.ChecksumValue(0))
    End Sub

    <Fact>
    Public Sub CalcChecksum32SumsBuffer0AndCalcFileMd5HashesTheFile()
        Give(0, "in.bin", Bytes(&H1000, 2))
        Assert.True(Run("OpenFile"))
        ' Clearing the list first means the checks below see only this run's reports.
        reports.Clear()
        Assert.True(Run("CalcChecksum32"))
        Assert.Contains(reports, Function(r) r.Contains("File Checksum: " & Sum(Bytes(&H1000, 2))))
        Assert.True(Run("CalcFileMd5"))
        Assert.Contains(reports, Function(r) r.Contains("File MD5: " & Md5(Bytes(&H1000, 2))))
    End Sub

    <Fact>
    Public Sub CheckDiskFreeSpaceAndAnUnknownOperation()
        Give(0, "in.bin", Bytes(16))
        Assert.True(Run("CheckDiskFreeSpace"))
        Assert.False(Run("NoSuchOper"))
    End Sub

    <Fact>
    Public Sub CancelFromTheReportHandlerStopsTheOperation()
        Give(0, "in.bin", Bytes(&H1000))
        Assert.True(Run("OpenFile"))
        ' This second handler runs after the recording one and sets Cancel on the first report, so
        ' CalcChecksum must stop early and report "User Cancelled."
        AddHandler app.ReportApp, Sub(rep) app.Cancel = True
        Assert.False(Run("CalcChecksum"))
        Assert.Contains(reports, Function(r) r.Contains("User Cancelled."))
    End Sub

    <Fact>
    Public Sub AboutComesInTheLanguageOfTheOptionsHandedIn()
        opt.Language = "Chinese"
        app.Opt = opt
        Dim about() As String = app.GetAppAbout()
        Assert.Equal(gcAppName & " (V3.5.07.30.a)" & vbCrLf & "算法版本更新信息: " & vbCrLf, about(0))
        Assert.Contains("软件版权和责任声明", about(2))
        opt.Language = "English"
        app.Opt = opt
        about = app.GetAppAbout()
        Assert.Equal(gcAppName & " (V3.5.07.30.a)" & vbCrLf & "Revision History: " & vbCrLf, about(0))
        Assert.Equal("", about(1))
        Assert.Contains("Software copyright and liability statement", about(2))
        opt.Language = "Russian"
        app.Opt = opt
        ' An unknown language such as Russian falls back to the English text.
        Assert.Equal(about(0), app.GetAppAbout()(0))
        Directory.CreateDirectory(Path.Combine(dir, "App"))
        ' about(1) takes the lines from the sixth on, after [AppInfo] and four lines, each ended
        ' with CRLF.
        File.WriteAllText(Path.Combine(dir, "App", gcAppName & ".rev.eng"), "[AppInfo]" & vbLf & "1" & vbLf & "2" & vbLf & "3" & vbLf & "4" & vbLf & "V1 first" & vbLf & "V2 second")
        Assert.Equal("V1 first" & vbCrLf & "V2 second" & vbCrLf, app.GetAppAbout()(1))
    End Sub

    <Fact>
    Public Sub TheGateRefusesAnUnlicensedAppAndAnUnsupportedDevice()
        Dim note As String = ""
        app.Opt = opt
        Assert.Equal(0, app.CheckApp(dev, opt, note))
        ' gcAppName is a shared global, so the Finally block restores it for the tests that
        ' follow.
        Dim own As String = gcAppName
        Try
            gcAppName = "NAND_CE4X1_L4B4KP128"
            opt.AppName = gcAppName
            Assert.Equal(2, app.CheckApp(dev, opt, note))
            ' The refused App must not run, and no buffer0.buf may be created.
            Assert.False(Run("CreateBuffer"))
            Assert.False(File.Exists(Path.Combine(dir, "Buf", "buffer0.buf")))
            gcAppName = "NAND_Skip_MstMx30"
            opt.AppName = gcAppName
            Assert.Equal(2, app.CheckApp(dev, opt, note))
            Assert.Contains("only supports specified devices", note)
            dev.Device = "MX30LF4G18AC"
            ' With the device name this App supports, the gate gives 0 again.
            Assert.Equal(0, app.CheckApp(dev, opt, note))
        Finally
            gcAppName = own
        End Try
    End Sub
End Class

''' <summary>
''' Closes every open form shortly after, so a modal message box does not block the test.
''' </summary>
Friend Class DialogCloser
    Implements IDisposable
    ''' <summary>
    ''' A Windows Forms timer ticks through this thread's message loop. A modal dialog keeps such a
    ''' loop running, so the tick can close the dialog while Run is blocked.
    ''' </summary>
    Private ReadOnly timer As New Windows.Forms.Timer With {.Interval = 300}

    Public Sub New()
        AddHandler timer.Tick, Sub()
                                   ' ToArray copies the list first, because closing a form removes
                                   ' it from OpenForms during the loop.
                                   For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray()
                                       f.Close()
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing stops the timer, so it cannot close forms that later tests open.
        timer.Dispose()
    End Sub
End Class
