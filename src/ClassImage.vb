''' <summary>
''' Reads an image header: a row of RecordSize-byte records from ImgAddress. Record 0 holds the
''' version (bytes 0-1, big-endian) and the part-image project (bytes 24-25, little-endian). Each
''' later record n starts 02 and n (big-endian) and holds ASCII text ended by 00 or the record end.
''' </summary>
Namespace Global.UP2013Module
    ''' <summary>
    ''' Set ImgFs, ImgAddress and, if records are not 512 bytes, RecordSize first, then call
    ''' GetImageInfo, then read the properties. The class neither opens nor closes the stream; the
    ''' caller owns it.
    ''' </summary>
    Public Class ClassImage
        Private mDev As ModuleDLL.gDeviceStructure
        Private mOpt As ModuleDLL.gOptionStructure
        Private mImgFs As IO.FileStream
        Private mImgAddress As Long
        ''' <summary>
        ''' This is the record length used to find every record, including record 0.
        ''' </summary>
        Private mRecordSize As Integer = 512
        Private mVer As Integer
        Private mPartImageProject As Integer
        Private mTypes As String = ""
        Private mManu As String = ""
        Private mDevice As String = ""
        Private mNote As String = ""
        Private mSizeAll As Long
        Private mBlockSize As Integer

        Public WriteOnly Property Dev() As ModuleDLL.gDeviceStructure
            Set(ByVal value As ModuleDLL.gDeviceStructure)
                mDev = value
            End Set
        End Property
        Public WriteOnly Property Opt() As ModuleDLL.gOptionStructure
            Set(ByVal value As ModuleDLL.gOptionStructure)
                mOpt = value
            End Set
        End Property
        Public WriteOnly Property ImgFs() As IO.FileStream
            Set(ByVal value As IO.FileStream)
                mImgFs = value
            End Set
        End Property
        Public WriteOnly Property ImgAddress() As Long
            Set(ByVal value As Long)
                mImgAddress = value
            End Set
        End Property
        Public WriteOnly Property RecordSize() As Integer
            Set(ByVal value As Integer)
                mRecordSize = value
            End Set
        End Property
        Public ReadOnly Property Ver() As Integer
            Get
                Return mVer
            End Get
        End Property
        Public ReadOnly Property PartImageProject() As Integer
            Get
                Return mPartImageProject
            End Get
        End Property
        Public ReadOnly Property Types() As String
            Get
                Return mTypes
            End Get
        End Property
        Public ReadOnly Property Manu() As String
            Get
                Return mManu
            End Get
        End Property
        Public ReadOnly Property Device() As String
            Get
                Return mDevice
            End Get
        End Property
        Public ReadOnly Property Note() As String
            Get
                Return mNote
            End Get
        End Property
        Public ReadOnly Property SizeAll() As Long
            Get
                Return mSizeAll
            End Get
        End Property
        Public ReadOnly Property BlockSize() As Integer
            Get
                Return mBlockSize
            End Get
        End Property

        ''' <summary>
        ''' Every record read passes through this check, so a missing or unreadable stream makes
        ''' each decode return False rather than throw.
        ''' </summary>
        Public Function DecodePartInit() As Boolean
            Return mImgFs IsNot Nothing AndAlso mImgFs.CanRead
        End Function

        '读取第 n 条记录，返回读到的字节数
        Private Function ReadRecord(ByVal n As Integer, ByRef rec() As Byte) As Integer
            ' CLng makes the multiply Long, so large record numbers do not overflow Integer. For
            ' example, ImgAddress &H200, n 3 and 512-byte records give &H200 + &H600 = &H800.
            Dim addr As Long = mImgAddress + CLng(n) * mRecordSize
            ' This returns 0 when there is no stream or the record would start at or past the end
            ' of the file. Callers treat a short count as failure.
            If Not DecodePartInit() OrElse addr >= mImgFs.Length Then Return 0
            ReDim rec(mRecordSize - 1)
            mImgFs.Seek(addr, IO.SeekOrigin.Begin)
            ' Near the end of the file Read can return fewer than RecordSize bytes. rec keeps its
            ' full size, and the unread tail stays 0, but len tells callers how much is real.
            Return mImgFs.Read(rec, 0, mRecordSize)
        End Function

        Public Function DecodePartString(ByVal n As Integer, ByRef reads As String) As Boolean
            Dim rec() As Byte = Nothing
            Dim len As Integer = ReadRecord(n, rec)
            ' A record needs three header bytes: 02, then n as two big-endian bytes. For example,
            ' record 33 starts 02 00 21. On failure reads is left as it was.
            If len < 3 OrElse rec(0) <> 2 OrElse rec(1) * 256 + rec(2) <> n Then Return False
            Dim i As Integer = 3
            ' Text runs from byte 3 to the first 00. If there is no 00, it runs to the last byte
            ' read.
            While i < len AndAlso rec(i) <> 0
                i += 1
            End While
            reads = Text.Encoding.ASCII.GetString(rec, 3, i - 3)
            Return True
        End Function

        Public Function DecodePartVer(ByRef ver As Integer, ByRef pij As Integer, ByRef info As String) As Boolean
            Dim rec() As Byte = Nothing
            ' Offsets 24 and 25 must be present, so anything shorter than 26 bytes is refused.
            If ReadRecord(0, rec) < 26 Then Return False
            ' In the test image, bytes 00 01 give ver 1, and 03 00 at offsets 24-25 give pij 3.
            ver = rec(0) * 256 + rec(1)
            pij = rec(24) + rec(25) * 256
            Return DecodePartString(1, info)
        End Function

        Public Function GetImageInfo() As Boolean
            ' s(n) holds the text of record n, so s(0) is never filled.
            Dim s(7) As String
            If Not DecodePartVer(mVer, mPartImageProject, s(1)) Then Return False
            ' Records 2 to 6 are required. Because the fields are only assigned after all reads
            ' succeed, a failure leaves every property at its earlier value.
            For n As Integer = 2 To 6
                If Not DecodePartString(n, s(n)) Then Return False
            Next
            ' Record 7, the note, is optional: missing or bad, it becomes "".
            If Not DecodePartString(7, s(7)) Then s(7) = ""
            mTypes = s(2)
            mManu = s(3)
            mDevice = s(4)
            ' The size is stored as hex text, so "800000" becomes &H800000 (8388608). Text that is
            ' not hex makes CLng throw InvalidCastException rather than return False.
            mSizeAll = CLng("&h" & s(5))
            ' The block size is hex text too: "10000" gives &H10000.
            mBlockSize = CInt("&h" & s(6))
            mNote = s(7)
            Return True
        End Function
    End Class
End Namespace
