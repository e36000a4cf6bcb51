''' <summary>
''' Builds a small image file in the temp folder and reads it back through ClassFile.GetImageInfo.
''' MakeImage lays out 36 records of 512 bytes in the layout ClassImage decodes, and Fields supplies
''' the text of each record. One test checks every decoded field and area size. The other checks
''' that losing a required record, first record 4 and then record 1 as well, makes the call fail.
''' </summary>
Public Class ImageTests
    Inherits TempDirTest

    ' Writes a 512-byte-record image: record 0 the version and project, then text records.
    Private Function MakeImage(ByVal texts As Dictionary(Of Integer, String)) As String
        Dim img(36 * 512 - 1) As Byte
        img(1) = 1
        img(24) = 3
        For Each kv In texts
            Dim a As Integer = kv.Key * 512
            ' Each text record starts 02 followed by its number as two big-endian bytes; record
            ' 32, for example, starts 02 00 20.
            img(a) = 2 : img(a + 1) = CByte(kv.Key \ 256) : img(a + 2) = CByte(kv.Key Mod 256)
            Text.Encoding.ASCII.GetBytes(kv.Value).CopyTo(img, a + 3)
        Next
        Dim fn As String = Path.Combine(dir, "a.img")
        File.WriteAllBytes(fn, img)
        Return fn
    End Function

    Private Shared Function Fields() As Dictionary(Of Integer, String)
        ' Records 32 to 35 carry the area sizes as hex text.
        Return New Dictionary(Of Integer, String) From {
            {1, "UP image"}, {2, "NOR"}, {3, "WINBOND"}, {4, "W25Q64"}, {5, "800000"}, {6, "10000"},
            {7, "made by test"}, {32, "400000"}, {33, "1000"}, {34, "0"}, {35, "200"}}
    End Function

    <Fact>
    Public Sub GetImageInfoReadsEveryFieldAndAreaSize()
        Dim ver, pij, blockSize As Integer, types = "", manu = "", device = "", note = ""
        Dim sizeAll As Long, sizeArea() As Long = Nothing, area() As Boolean = Nothing
        Dim ok As Boolean = New ClassFile().GetImageInfo(MakeImage(Fields()), ver, pij, types, manu, device, sizeAll, blockSize, sizeArea, area, note)
        Assert.True(ok)
        Assert.Equal({1, 3}, {ver, pij})
        Assert.Equal({"NOR", "WINBOND", "W25Q64", "made by test"}, {types, manu, device, note})
        Assert.Equal(&H800000L, sizeAll)
        Assert.Equal(&H10000, blockSize)
        ' Records 32 to 35 give four sizes, and a fifth entry of 0 has its area marked False.
        ' Record 34 holds "0" yet still gives True, so area marks that a record is present, not
        ' that its size is non-zero.
        Assert.Equal({&H400000L, &H1000L, 0L, &H200L, 0L}, sizeArea)
        Assert.Equal({True, True, True, True, False}, area)
    End Sub

    <Fact>
    Public Sub GetImageInfoFailsWithoutHeaderOrWithARecordMissing()
        Dim ver, pij, blockSize As Integer, types = "", manu = "", device = "", note = ""
        Dim sizeAll As Long, sizeArea() As Long = Nothing, area() As Boolean = Nothing
        Dim f As Dictionary(Of Integer, String) = Fields()
        f.Remove(4)
        Assert.False(New ClassFile().GetImageInfo(MakeImage(f), ver, pij, types, manu, device, sizeAll, blockSize, sizeArea, area, note))
        f.Remove(1)
        Assert.False(New ClassFile().GetImageInfo(MakeImage(f), ver, pij, types, manu, device, sizeAll, blockSize, sizeArea, area, note))
    End Sub
End Class
