' Shared helpers for a device-programming application: UI text by language, disk free-space
' checks, file checksums (byte sum, MD5, SHA-256, CRC-32), text and key=value parsing, combo box
' filling, master-folder discovery, NAND spare-byte defaults, operation-flow text, gating of
' custom apps per user, and log writing. Most routines stand alone but read global state:
' gLanguage steers every Lang and LangM call, and gcBasePath and gcAppName locate data files and
' pick app-specific branches. CalcCrc32 rebuilds its table through InitCrc32 on each call.
' CheckAppRmi relies on the marker-file tests in IsOemUserName. GetAppAboutSub reads revision text
' through GetAppInfoByRevFile.
Imports System.IO
Imports System.Security.Cryptography
Imports UP2013Module
Imports System.Runtime.InteropServices

''' <summary>
''' Friend members are visible across the assembly. Fields such as gLanguage and gcUser hold
''' process-wide state that the functions below read.
''' </summary>
Module ModuleOption

#Region "共用函数"
    ''' <summary>
    ''' Returns chi only when gLanguage is exactly "Chinese". Every other setting, including
    ''' "ChineseBig5" and "Russian", gets eng.
    ''' </summary>
    Friend Function Lang(ByVal chi As String, ByVal eng As String) As String
        If gLanguage = "Chinese" Then Return chi Else Return eng
    End Function
    ''' <summary>
    ''' val holds an entry at the language's index: English 1, ChineseBig5 2, Russian 3. Where val
    ''' has no entry for ChineseBig5 or Russian, English is used, as Lang does. Any other language
    ''' uses index 0.
    ''' </summary>
    Friend Function LangM(ByVal val() As String, Optional ByVal language As String = "Chinese") As String
        ' Callers in this module pass two-element arrays. For {".rev", ".rev.eng"}, English,
        ' ChineseBig5 and Russian all get ".rev.eng" and Chinese gets ".rev". Any non-default
        ' language needs at least two entries, or val(1) throws.
        Select Case language
            Case "English"
                Return val(1)
            Case "ChineseBig5"
                If UBound(val) >= 2 Then Return val(2) Else Return val(1)
            Case "Russian"
                If UBound(val) >= 3 Then Return val(3) Else Return val(1)
            Case Else
                Return val(0)
        End Select
    End Function
    ''' <summary>
    ''' Fills buf with lenght pseudo-random bytes from the VB Rnd generator after reseeding it from
    ''' the system timer. A lenght of 0 gives an empty array. Returns True in every case.
    ''' </summary>
    Friend Function GetRandomData(ByRef buf() As Byte, ByVal lenght As Integer) As Boolean

        ' ReDim takes an upper bound, not a count, so lenght is reduced by one first: a request
        ' for 16 gives indices 0 to 15.
        lenght -= 1
        ReDim buf(lenght)

        Randomize()

        For i As Integer = 0 To lenght
            ' Rnd lies in [0,1), so the product is below 255, and the conversion to Byte rounds it
            ' into 0..255.
            buf(i) = Rnd() * 255
        Next i

        Return True
    End Function
    ''' <summary>
    ''' Returns False when the drive holding dirPath has less free space than needSize plus a 32 MiB
    ''' margin, or when any exception is raised. Returns True when there is enough space or when the
    ''' path root matches no listed drive.
    ''' </summary>
    Friend Function CheckDiskFreeSpace(ByVal dirPath As String, ByVal needSize As Long) As Boolean
        '检查需要保存数据的目录所在磁盘的剩余空间是否足够
        'dirPath 表示想要保存数据的目录
        'needSize 表示实际需要的保存空间大小，不包括安全空间，安全空间默认为32MB
        Try
            Dim drvList As System.IO.DriveInfo() = System.IO.DriveInfo.GetDrives
            Dim iPath As String
            Dim i As Integer

            ' GetPathRoot gives e.g. "d:\" for "d:\img\a.bin". Upper-casing both sides lets it
            ' match DriveInfo.Name "D:\" whatever case the caller used.
            iPath = UCase(System.IO.Path.GetPathRoot(dirPath))
            For i = 0 To drvList.Length - 1
                If iPath = UCase(drvList(i).Name) Then
                    '已经找到对应的磁盘分区
                    If drvList(i).TotalFreeSpace < needSize + 32 * 1024 * 1024 Then
                        ' Example: needSize of 100 MiB with 120 MiB free needs 132 MiB in total,
                        ' so the check fails.
                        Return False
                    Else
                        Return True
                    End If
                End If
            Next

            ' Reached when no drive root equals the path root, for instance a path without a drive
            ' letter. The space check is then skipped and the save is allowed.
            Return True 'Since using the Cable is detect computer not any disk.

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same check with a 128 MiB margin. It also reports the free bytes of the matched drive
    ''' through savePathDriveSize, which stays unchanged when no drive matches or an error occurs.
    ''' </summary>
    Friend Function CheckDiskFreeSpace(ByVal saveSize As Long, ByVal savePath As String, ByRef savePathDriveSize As Long) As Boolean
        'saveSize 表示实际需要的保存空间大小，不包括安全空间，安全空间默认为128MB
        Try
            Dim drvList As System.IO.DriveInfo() = System.IO.DriveInfo.GetDrives
            Dim iPath As String
            Dim i As Integer
            Dim neededSize As Long '考虑了安全空间的所需空间大小，安全空间为128MB

            iPath = UCase(System.IO.Path.GetPathRoot(savePath))
            neededSize = saveSize
            For i = 0 To drvList.Length - 1
                If iPath = UCase(drvList(i).Name) Then
                    '已经找到对应的磁盘分区
                    savePathDriveSize = drvList(i).TotalFreeSpace
                    ' Example: a saveSize of 1 GiB needs 1.125 GiB free, so a drive with 1.1 GiB
                    ' free fails.
                    If savePathDriveSize < neededSize + 128 * 1024 * 1024 Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            Next

            Return True 'Since using the Cable is detect computer not any disk.

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Takes the required size from the length of fileName, then applies the 128 MiB margin.
    ''' fileSize and savePathDriveSize are written only when a drive matches. A missing fileName
    ''' makes the Length read throw, which returns False.
    ''' </summary>
    Friend Function CheckDiskFreeSpace(ByVal fileName As String, ByRef fileSize As Long, ByVal savePath As String, ByRef savePathDriveSize As Long) As Boolean
        '检查需要保存数据的目录所在磁盘的剩余空间是否足够
        'filename 表示想要保存的文件的名字
        'savePath 表示想要保存数据的目录
        '如果返回True，fileSize表示需要保存的数据的大小，savePathDriveSize表示保存目录那个磁盘的剩余空间大小
        Try
            Dim drvList As System.IO.DriveInfo() = System.IO.DriveInfo.GetDrives
            Dim iPath As String
            Dim i As Integer
            Dim tFileSize As Long
            Dim neededSize As Long

            iPath = UCase(System.IO.Path.GetPathRoot(savePath))
            tFileSize = My.Computer.FileSystem.GetFileInfo(fileName).Length
            neededSize = tFileSize '不计安全空间
            For i = 0 To drvList.Length - 1
                If iPath = UCase(drvList(i).Name) Then
                    '已经找到对应的磁盘分区
                    savePathDriveSize = drvList(i).TotalFreeSpace
                    fileSize = tFileSize
                    If savePathDriveSize < neededSize + 128 * 1024 * 1024 Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            Next

            Return True 'Since using the Cable is detect computer not any disk.

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the plain sum of the bytes from addrStart up to, but not including, offset length,
    ''' or up to the end of the file when length is 0. The sum is a Long so large images do not
    ''' overflow. Example: addrStart &amp;H100 and length 0 on a &amp;H400-byte file sums the
    ''' &amp;H300 bytes from &amp;H100.
    ''' </summary>
    Friend Function CalcFileChecksum(ByVal fn As String, Optional ByVal addrStart As Integer = 0, Optional ByVal length As Integer = 0) As Long
        Dim MaxSize As Integer = 8 * 1024 * 1024
        Dim sum As Long
        Dim bufSize As Integer
        Dim buf() As Byte
        Dim fStream As FileStream
        Dim i, fileSize As Integer
        Dim isMissOp, is00, isFF As Boolean

        sum = 0
        bufSize = 0 'Byte buff use for File.Read function.
        ReDim buf(0)
        fStream = New FileStream(fn, FileMode.Open, FileAccess.Read, FileShare.Read)
        If length = 0 Then length = fStream.Length
        ' length acts as an end offset, not a count. bufSize is the span between addrStart and
        ' that offset, and the whole span is read into one buffer.
        bufSize = length - addrStart
        If bufSize < MaxSize Then MaxSize = bufSize
        ReDim buf(bufSize - 1)

        fStream.Seek(addrStart, SeekOrigin.Begin)
        fStream.Read(buf, 0, bufSize)
        fStream.Close()
        '检查每个字节的校验码是否丢失操作，仅检出00、如果缺个这个字节为丢失，
        For i = 0 To bufSize - 1
            If buf(i) = &H0 Then
                is00 = True
                If isFF Then isMissOp = True
            ElseIf buf(i) = &HFF Then
                isFF = True
                If is00 Then isMissOp = True
            Else
                isMissOp = True
            End If
            If isMissOp Then
                '当不丢失校验时，该校验将无效
                is00 = False : isFF = False
                Exit For
            End If
        Next i
        '仅无丢失时有效。
        If isMissOp Then
            '不丢失校验时，遍历所有字节
            For fileSize = 0 To bufSize - 1
                sum += buf(fileSize)
            Next fileSize
        Else
            '当丢失校验时，如果映像为00，校验和为0，00和FF都存在映像为FF时，每个字节校验和的值均为0xFF。
            If is00 Then
                sum = 0
            Else
                sum = bufSize * &HFFL
            End If
        End If
        '返回上层函数赋值
        Return sum
    End Function
    ''' <summary>
    ''' Reads the whole file and splits it on LF. With SaveBlankLine True, every raw piece is
    ''' returned, still carrying any CR from CRLF endings. Otherwise lines are trimmed and blanks
    ''' dropped; when SpaceString is not empty, only lines containing it are kept, and the array is
    ''' shrunk to the kept count. Returns False when nothing is kept, leaving txtLine at its first
    ''' size with unset entries.
    ''' </summary>
    Friend Function ReadAllTextLine(ByVal fileName As String, ByRef txtLine() As String, Optional ByVal SaveBlankLine As Boolean = False, Optional ByVal SpaceString As String = "") As Boolean

        Dim txtAll As String = My.Computer.FileSystem.ReadAllText(fileName)
        Dim txtLine1() As String
        Dim i, iMax As Integer

        txtLine1 = Split(txtAll, vbLf)
        iMax = txtLine1.Length - 1
        ReDim txtLine(iMax)

        If SaveBlankLine = False Then
            Dim lineVar As Integer = 0
            For i = 0 To iMax
                ' Trim also removes the CR left by CRLF endings, so later comparisons see the bare
                ' line text.
                txtLine1(i) = txtLine1(i).Trim
                If txtLine1(i) = "" Then Continue For
                If SpaceString <> "" Then
                    If InStr(txtLine1(i), SpaceString) > 0 Then
                        '该行包含特定的字符串
                        txtLine(lineVar) = txtLine1(i)
                        lineVar += 1
                    Else
                        '该行不包含特定的字符串,丢弃
                    End If
                Else
                    txtLine(lineVar) = txtLine1(i)
                    lineVar += 1
                End If
            Next i
            If lineVar = 0 Then Return False
            ReDim Preserve txtLine(lineVar - 1)
        Else
            txtLine = txtLine1
        End If
        '返回读写数据
        Return True
    End Function
    ''' <summary>
    ''' Hashes the file with MD5 and writes the digest to s as 32 uppercase hex digits. The return
    ''' value is the elapsed milliseconds from My.Computer.Clock.TickCount, raised to at least 1 so
    ''' that 0 can mean failure. On failure s holds the error text instead of a digest.
    ''' </summary>
    Friend Function CalcFileMd5(ByVal fn As String, ByRef s As String) As Integer
        '计算MD5校验值，s为返回的md5校验值，放回值为执行时间。
        Dim bytMd5 As Byte()
        Dim md5Hasher As MD5CryptoServiceProvider
        Dim fStream As FileStream
        Dim strTemp As String
        Dim time1 As Integer

        time1 = My.Computer.Clock.TickCount

        s = ""
        Try
            fStream = New FileStream(fn, FileMode.Open, FileAccess.Read)
            md5Hasher = New MD5CryptoServiceProvider
            bytMd5 = md5Hasher.ComputeHash(fStream)
            fStream.Close()
            fStream = Nothing

            For i As Integer = 0 To bytMd5.Length - 1
                ' ToString("X") drops a leading zero, so single-digit bytes are padded: 10 becomes
                ' "0A" rather than "A". This keeps every byte two characters wide.
                strTemp = bytMd5(i).ToString("X")
                If strTemp.Length = 1 Then
                    strTemp = "0" & strTemp
                End If
                s += strTemp
            Next i

            time1 = My.Computer.Clock.TickCount - time1
            If time1 = 0 Then time1 = 1

            Return time1
        Catch ex As Exception
            s = "Operation Failed(EOM5000). System Error message:" & vbCrLf & ex.ToString
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Formats a checksum as fixed-width hex. By default it is left-padded to 8 digits and only the
    ''' rightmost 8 are kept, so &amp;H3FC gives "000003FC" and a value wider than 32 bits shows its
    ''' low 32 bits. With sum64 it is padded to 16 digits and split into two groups of 8:
    ''' &amp;H100000001 gives "00000001 00000001".
    ''' </summary>
    Friend Function HexCheckSum32(ByVal sumVal As Long, Optional ByVal sum64 As Boolean = False) As String
        '格式化类型为 X08 X08校验码显示
        Dim s As String = Hex(sumVal)
        If sum64 = False Then
            ' The loop runs 8 - s.Length times, once per missing digit, and does not run when s
            ' already has 8 or more digits.
            For i As Integer = 0 To 7 - s.Length
                s = "0" & s
            Next
            s = Right(s, 8)
        Else
            For i As Integer = 0 To 15 - s.Length
                s = "0" & s
            Next
            s = Mid(s, 1, 8) & " " & Mid(s, 9, 8)
        End If
        Return s
    End Function
    ''' <summary>
    ''' Same digit formatting as HexCheckSum32, prefixed with the gAreaName entry at index area. The
    ''' name is right-padded with spaces to 8 characters so columns line up: a 4-character name
    ''' gives "NAME    : 000003FC". Longer names are kept whole.
    ''' </summary>
    Friend Function HexCheckSum(ByVal area As Integer, ByVal sumVal As Long, Optional ByVal sum64 As Boolean = False) As String
        '校验码显示格式化，统一字符长度
        Dim s As String = gAreaName(area)
        For i As Integer = 0 To 7 - s.Length
            s += " "
        Next
        Dim s2 As String = Hex(sumVal)
        If sum64 = False Then
            For i As Integer = 0 To 7 - s2.Length
                s2 = "0" & s2
            Next
            s2 = Right(s2, 8)
        Else
            For i As Integer = 0 To 15 - s2.Length
                s2 = "0" & s2
            Next
            s2 = Mid(s2, 1, 8) & " " & Mid(s2, 9, 8)
        End If
        Return s & ": " & s2
    End Function
    ''' <summary>
    ''' Looks up key in lines of the form key=value and returns the text after the "=" of the first
    ''' exact, case-sensitive match. Lines with no "=" or with more than one are ignored, and "0" is
    ''' returned when no line matches. Example: {"a=1", "b=x=y", "b=2"} with key "b" gives "2". Keys
    ''' are not trimmed, so "b =2" does not match "b".
    ''' </summary>
    Friend Function GetS(ByVal key As String, ByVal s() As String) As String
        '按照关键字：值的字符串列解析获取val()值。
        Dim max As Integer
        Dim a() As String
        Dim i As Integer

        max = s.Length - 1
        For i = 0 To max
            a = Split(s(i), "=")
            If a.Length = 2 Then
                If key = a(0) Then
                    Return a(1)
                Else
                    '不是想要的关键字
                End If
            ElseIf a.Length > 2 Then
                '存在多个=号，直接丢弃
            End If
        Next i
        Return "0"
    End Function
    ''' <summary>
    ''' Fills combo with fixItems, followed by newItems and newItems2 when they are not already
    ''' among fixItems. Each extra is compared against fixItems only. newItems2 is skipped when
    ''' empty, but newItems is appended even when empty. The list is then bound through
    ''' Combox_NewDataSource.
    ''' </summary>
    Friend Sub SetComboBoxItems(ByVal combo As System.Windows.Forms.ComboBox, ByVal fixItems() As String, ByVal newItems As String, Optional ByVal newItems2 As String = "")
        Dim i, j As Integer
        Dim bo As Boolean

        bo = False
        '将两个数组链接起来，并判断newItems是否在fixItems里面
        Dim arl As New ArrayList
        arl.AddRange(fixItems)
        For Each val As String In fixItems
            If newItems = val Then
                bo = True
                Exit For
            End If
        Next
        If bo = False Then arl.Add(newItems)

        If newItems2 = "" Then
        Else
            bo = False
            For Each val As String In fixItems
                If newItems2 = val Then
                    bo = True
                    Exit For
                End If
            Next
            If bo = False Then arl.Add(newItems2)
        End If

        ' A bound ComboBox rejects changes to Items, so the binding is removed before clearing.
        If combo.Items.Count > 0 Then
            combo.DataSource = Nothing
            combo.Items.Clear()
        End If

        ' ArrayList.CopyTo needs a target at least as long as the list, hence the upper bound of
        ' arl.Count - 1.
        Dim newArr(arl.Count - 1) As String
        arl.CopyTo(newArr)

        Combox_NewDataSource(combo, newArr)
    End Sub
    ''' <summary>
    ''' Replaces the combo contents by binding a fresh ArrayList copied from dList. An empty dList
    ''' leaves the combo cleared and unbound.
    ''' </summary>
    Friend Sub Combox_NewDataSource(ByVal cb As System.Windows.Forms.ComboBox, ByVal dList As String())
        If cb.Items.Count > 0 Then
            ' DataSource must be set to Nothing first, because Items.Clear raises an exception
            ' while a data source is attached.
            cb.DataSource = Nothing
            cb.Items.Clear()
        End If
        If dList.Length > 0 Then
            Dim newList As New ArrayList
            For Each val As String In dList
                newList.Add(val)
            Next
            ' Binding a new list rather than dList itself keeps the combo independent of the
            ' caller's array.
            cb.DataSource = newList
        End If
    End Sub
    ''' <summary>
    ''' Copies each file in the top level of masterPath into bufferPath, overwriting same-named
    ''' files; subfolders are not copied. Returns False only when masterPath does not exist. Copy
    ''' errors, such as a missing bufferPath, propagate to the caller.
    ''' </summary>
    Friend Function OpenMasterPar(ByVal bufferPath As String, ByVal masterPath As String) As Boolean
        If Not Directory.Exists(masterPath) Then Return False

        For Each pathFileName As String In My.Computer.FileSystem.GetFiles(masterPath, FileIO.SearchOption.SearchTopLevelOnly)
            File.Copy(pathFileName, bufferPath & "\" & Path.GetFileName(pathFileName), True)
        Next
        Return True
    End Function
    ''' <summary>
    ''' Searches p and all its subfolders for files named BUFFER0.PAR in any case, and lists the
    ''' folders that hold a qualifying one. A file qualifies when its first line has exactly five
    ''' comma-separated fields and the third is "ScanMaster". When cid is not empty, the fourth
    ''' field must also equal cid. Returns False when p is missing or nothing qualifies.
    ''' </summary>
    Friend Function ScanMasterPar(ByVal p As String, ByRef masterName() As String, ByVal cid As String) As Boolean
        If Not Directory.Exists(p) Then Return False

        Dim subSize As Integer
        Dim spath() As String

        ' masterName starts with one empty slot, so it is a valid array even when no match is
        ' found.
        ReDim masterName(0)
        subSize = 0
        For Each pathFileName As String In My.Computer.FileSystem.GetFiles(p, FileIO.SearchOption.SearchAllSubDirectories)
            spath = pathFileName.Split("\"c, "/"c)
            If UCase(Path.GetFileName(pathFileName)) = "BUFFER0.PAR" Then
                Dim txt As String() = File.ReadAllLines(pathFileName)
                Dim s() As String
                s = Split(txt(0), ",")
                If s.Length <> 5 Then Continue For
                If s(2) <> "ScanMaster" Then Continue For
                If cid <> "" Then If s(3) <> cid Then Continue For
                ReDim Preserve masterName(subSize)
                ' The second-to-last path segment is the parent folder: "C:\M\ProjA\BUFFER0.PAR"
                ' records "ProjA".
                masterName(subSize) = spath(spath.Length - 2)
                subSize += 1
            End If
        Next
        If subSize = 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Chooses the spare bit, spare byte and maximum bad-block values for a NAND part. A
    ''' blockFormat other than "X", in the form "bits/bytes[+bad]", is parsed directly: "4/512+40"
    ''' gives swBit 4, swByte 512 and badBlcokMax 40. Otherwise, or when the text has no "/", the
    ''' values are derived from the sizes. Conversion errors show a message box and return False.
    ''' </summary>
    Friend Function GetInitSwbit(ByVal sizeNand As Long, ByVal sizePage As Long, ByVal blockSum As Long,
                                 ByVal blockFormat As String, ByRef swBit As Integer, ByRef swByte As Integer, ByRef badBlcokMax As Integer) As Boolean
        Try
            Dim val As Boolean = False
            Dim s As String()
            Dim s2 As String()
            ' The default bad-block limit is 2% of the blocks. Integer assignment rounds the
            ' quotient, so 1024 blocks give 20.48, stored as 20.
            badBlcokMax = blockSum / 50
            If blockFormat <> "X" Then
                s = Split(blockFormat, "/")
                If s.Length >= 2 Then
                    swBit = s(0)
                    s2 = Split(s(1), "+")
                    swByte = s2(0)
                    ' Without a "+" part, the 2% default above is kept.
                    If s2.Length >= 2 Then badBlcokMax = s2(1)
                    val = True
                End If
            End If
            '自动计算 sw bit and bad block
            If Not val Then
                ' Parts below 264 MiB (256 MiB plus 8 MiB) get 1 bit; larger ones get 4.
                If sizeNand < 256 * 1024 * 1024 + 8 * 1024 * 1024 Then
                    swBit = 1
                Else
                    swBit = 4
                End If
                swByte = &H210 '528
                '自动计算每个Page的SW Byte数，并限定为用户设置的保留位置为1
                If sizePage Mod swByte > 0 Then
                    If sizePage > 8192 Then
                        swByte = sizePage / 16
                        If sizePage Mod swByte > 0 Then swByte = sizePage / 8
                        If sizePage Mod swByte > 0 Then swByte = sizePage / 4
                        If sizePage Mod swByte > 0 Then swByte = sizePage / 2
                    ElseIf sizePage > 4096 Then
                        swByte = sizePage / 8
                        If sizePage Mod swByte > 0 Then swByte = sizePage / 4
                        If sizePage Mod swByte > 0 Then swByte = sizePage / 2
                    Else
                        ' &H870 (2160) pages take 540 directly, which equals 2160 / 4.
                        If sizePage = &H870 Then
                            swByte = 540
                        Else
                            swByte = sizePage / 4
                            If sizePage Mod swByte > 0 Then swByte = sizePage / 2
                        End If
                    End If
                End If
                val = True
            End If

            Return val
        Catch ex As Exception
            MsgBox("System Error(ESE009): " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the SHA-256 of buf as 64 uppercase hex digits and passes the 32 raw digest bytes
    ''' back through sumbytes. Any exception, such as a Nothing buffer, returns an empty string and
    ''' may leave sumbytes as the one-element array set at the start.
    ''' </summary>
    Friend Function CalcSHA256(ByVal buf() As Byte, ByRef sumbytes() As Byte) As String
        Dim sha As SHA256CryptoServiceProvider
        Dim strTemp As String
        Dim s As String = ""
        ReDim sumbytes(0)
        Try
            sha = New SHA256CryptoServiceProvider
            sumbytes = sha.ComputeHash(buf)

            For i As Integer = 0 To sumbytes.Length - 1
                strTemp = sumbytes(i).ToString("X")
                If strTemp.Length = 1 Then strTemp = "0" & strTemp
                s += strTemp
            Next i
            Return s
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Computes the standard reflected CRC-32 of buf with a table. For each byte, the low 8 bits of
    ''' the register XOR the byte pick a table entry, which is XORed with the register shifted right
    ''' by 8. The register starts at all ones and is inverted at the end, and the table is rebuilt
    ''' on every call. Example: the ASCII bytes "123456789" give &amp;HCBF43926.
    ''' </summary>
    Friend Function CalcCrc32(ByVal buf() As Byte) As Long
        '0xEDB88320 的码表。首先初始化 CRC值为0xFFFFFFFF把码表中的前 8 位同上一步求得的 CRC 的低 8 位异或，得的结果作为码表的索引，  用这个数在码表中索引得到一个值，  把 CRC 值向右移动 8 位（高位用 0 填充），  再同上一步求出的值进行异或操作，  把得到的结果存入 CRC 。如此循环直到本步骤中所取得的 8位（一字节）编号是最后一个字节。求反处理

        Dim l As Integer
        Dim shortBuf, tmpBuf As Byte
        'Uint32 = 4 bytes
        Dim longRegister As Long
        Dim longHigh24Bit As Long

        ' &HFFFFFFFF without a suffix is the Integer -1, so the Long register has all 64 bits set.
        ' The masks below keep only the bits that matter.
        longRegister = &HFFFFFFFF
        Dim crcTable(255) As Long
        InitCrc32(crcTable, &HEDB88320, &HFFFFFFFF)
        For l = 0 To UBound(buf)
            tmpBuf = buf(l)
            shortBuf = CByte(longRegister And &HFF) Xor tmpBuf
            ' Dividing the cleared value by &H100 is exact, so it acts as a right shift by 8. The
            ' And &HFFFFFF drops any sign-extended upper bits.
            longHigh24Bit = (longRegister And &HFFFFFF00) / &H100S And &HFFFFFFL
            longRegister = longHigh24Bit Xor crcTable(shortBuf)
        Next
        ' The final And with the Long literal &HFFFFFFFFL returns the CRC as an unsigned 32-bit
        ' value, between 0 and 4294967295.
        CalcCrc32 = (longRegister Xor &HFFFFFFFF) And &HFFFFFFFFL
    End Function

    ''' <summary>
    ''' Fills crc32Table with the 256 entries for the reflected polynomial Seed. Each index is
    ''' shifted right 8 times, XORing Seed in whenever the bit shifted out is 1. Returns
    ''' Precondition unchanged. The table must already have 256 slots.
    ''' </summary>
    Friend Function InitCrc32(ByRef crc32Table() As Long, Optional ByVal Seed As Long = &HEDB88320, Optional ByVal Precondition As Long = &HFFFFFFFF) As Long
        Dim lBit As Integer
        Dim lCount As Integer
        Dim ShiftChar As Long
        For lCount = 0 To 255
            ShiftChar = lCount
            For lBit = 0 To 7
                Dim lSavChar As Long
                ' Masking with &H7FFFFFFF after halving makes this a logical shift by one and
                ' clears any upper bits brought in by the sign-extended Seed.
                lSavChar = (ShiftChar And &HFFFFFFFE) / &H2S And &H7FFFFFFF
                If (ShiftChar And &H1S) > 0 Then
                    ShiftChar = lSavChar Xor Seed
                Else
                    ShiftChar = lSavChar
                End If
            Next lBit
            crc32Table(lCount) = ShiftChar
        Next lCount
        Return Precondition
    End Function

#End Region

#Region "其他设置"
    ''' <summary>
    ''' Lists the enabled steps of appIni in a fixed order, joined with "+" and in the UI language.
    ''' The order is check device, bad-block check, blank-check, erase, program, verify, erase last.
    ''' Example with check device, erase, program and verify set, in English: "Check
    ''' Device+Erase+Program+Verify". Returns "" when no step is set.
    ''' </summary>
    Friend Function GetAppFlow(ByVal appIni As ModuleFile.AppIniStructure) As String
        '按照算法设置生成操作流程字符串
        Dim flow(63) As String
        Dim n As Integer = 0
        If appIni.CheckId Then
            flow(n) = Lang("检查器件", "Check Device")
            n += 1
        End If
        ' The bad-block step applies only when the app name contains "nand" in any case. Likewise,
        ' erase-last needs "eraselast" in the name.
        If InStr(LCase(gcAppName), "nand") > 0 Then
            If appIni.CheckBadBlock Then
                flow(n) = Lang("检测坏块", "Check Bad Block")
                n += 1
            End If
        End If
        If appIni.Blank Then
            flow(n) = Lang("查空", "Blank-check")
            n += 1
        End If
        If appIni.EraseAll Then
            flow(n) = Lang("擦除", "Erase")
            n += 1
        End If
        If appIni.Program Then
            flow(n) = Lang("编程", "Program")
            n += 1
        End If
        If appIni.Verify Then
            flow(n) = Lang("校验", "Verify")
            n += 1
        End If
        If InStr(LCase(gcAppName), "eraselast") > 0 Then
            If appIni.EraseLast Then
                flow(n) = Lang("最后擦除", "Erase Last")
                n += 1
            End If
        End If
        If n = 0 Then Return ""
        ' flow has 64 slots but at most seven are filled, so it is trimmed to n entries before
        ' joining.
        ReDim Preserve flow(n - 1)
        Return Join(flow, "+")
    End Function
#End Region

    Friend Enum gDataFormat
        Hex = 0
        Dec = 1
        Bin = 2
    End Enum

    ''' <summary>
    ''' Each value is the index of its label in gDataFileTypeName, which has 12 entries for values 0
    ''' to 11.
    ''' </summary>
    Friend Enum gDataFileType
        BinNormal = 0
        Partition = 1
        SmtImage = 2
        QcomMbn = 3
        UpImage = 4
        CombinedFile = 5
        HexFormat = 6
        McsFormat = 7
        S19Format = 8
        PtCsvFormat = 9
        SvfFormat = 10
        AnandImage = 11
    End Enum

    ''' <summary>
    ''' Compared as exact strings: "Chinese" by Lang and LangM, and "English", "ChineseBig5" and
    ''' "Russian" by LangM.
    ''' </summary>
    Friend gLanguage As String = "Chinese" 'Language 语言选择，翻译语言包(目前已有简体中文、繁体中文以及英文语言包)
    Friend gDataFormatName() As String = {"Hex", "Dec"}
    Friend gDataFormatNameLong() As String = {"Hexadecimal", "Decimal"}
    Friend gDataFileTypeName() As String = {"BIN Format", "Parition",
                                            "SMT Image", "Q-COMM Image", "UP V2 Image",
                                            "Combined File", "HEX Format", "MCS Format", "S19 Format",
                                            "PtCsv Files", "SVF File", "A-NAND Image"}

    ''' <summary>
    ''' Each value is the index of its label in gBbmName.
    ''' </summary>
    Friend Enum gBadBlockMode
        Skip = 0
        Partition = 1
        Hardcopy = 2
        Replace = 3
        Bbt0 = 4
    End Enum

    Friend gBbmName() As String = {"Skip Bad Block (跳过坏块)",
                                    "Partition (分区内跳过坏块)",
                                    "Hard Copy (硬拷贝)",
                                    "Replace (替换)",
                                    "BBT0 Custom Bad Block Management"}

#Region "NAND Header数据结构及其值"
    <Serializable()>
    Friend Structure hdrNandInfo_s
        Dim pageSize As Integer
        Dim oobSize As Integer '不包含坏块标记
        Dim blockSize As Integer
        Dim reserved As Integer
    End Structure
    <Serializable()>
    Friend Structure hdrPartInfo_s
        Dim addr As Integer
        Dim partSize As Integer
        Dim imgSize As Integer
        Dim imgVersion As Integer
        Dim imgAddr As Integer
        Dim pageSize As Integer
        Dim error_bit As Integer
        Dim Good_blocks As Integer
        Dim tailPage As Integer
    End Structure
    <Serializable()>
    Friend Structure hdrNandHeader_s
        Dim nand As hdrNandInfo_s
        ''' <summary>
        ''' productVersion, reserve and Reserve_Area are unsized arrays. They are Nothing in a new
        ''' instance until a caller allocates them.
        ''' </summary>
        Dim productVersion() As Byte
        Dim reserve() As Byte
        Dim CGBP0 As Integer
        Dim Bad_block0 As Byte
        Dim Reserve_Area() As Byte
        Dim ondie_ecc As Byte
        Dim swap_flag As Byte
        Dim partQTY As Byte
        Dim partStartAddr As Integer
        Dim partOneSize As Integer
        Dim partAllSize As Integer
    End Structure
    ''' <summary>
    ''' Module-wide working instances of the header and partition structures, shared by all code
    ''' that reads them.
    ''' </summary>
    Friend hdrNandInfo_t As hdrNandInfo_s

    Friend hdrPartInfo_t As hdrPartInfo_s
    Friend hdrNandHeader_t As hdrNandHeader_s

#Region "NAND数据码结构及其值"
    <Serializable()>
    Friend Structure partitionTbl_s
        Dim startBlk As Integer
        Dim endBlk As Integer
        Dim processBlk As Integer
        Dim reserved As Integer
    End Structure

    Friend partitionTbl_t As partitionTbl_s
#End Region
#End Region

#Region "软件使用条件，限制。"
    ''' <summary>
    ''' Values are fixed identifiers and not in sequence (ProHaiwai is 22, UpQuararaXiAn is 51), so
    ''' they cannot serve as array indices.
    ''' </summary>
    Friend Enum gUserName
        UpUser = 0
        ProShenzhen = 1
        ProEvdatro = 2
        ProHaiwai = 22
        ProSuzhou = 3
        ProHuabei = 4
        ProAlneDor = 14
        UpQuarara = 5
        UpQuararaXiAn = 51
        UpQuararaWellano = 52
        GaldetraSuz = 6
        GaldetraLanralin = 8
        GaldetraSch = 16
        GaldetraBrisalio = 18
        GaldetraQuadario = 19
        YpCalrolix = 20
        ProTeltaFen = 7
        ProCaldato = 9
        ProDravelix = 10
        ProBranetro = 11
        ProCalteRo = 12
        ProGarrerel = 13
    End Enum

    ''' <summary>
    ''' Nothing for an enum is 0, so gcUser starts as UpUser.
    ''' </summary>
    Friend gcUser As gUserName = Nothing

    ''' <summary>
    ''' Returns True when, for any listed user, the matching marker file exists under
    ''' gcBasePath\DAT; checking stops at the first hit. ProSuzhou, UpUser and any user without a
    ''' case have no file and never match. An empty array returns False.
    ''' </summary>
    Friend Function IsOemUserName(ByVal userName() As gUserName) As Boolean
        Dim IsOem As Boolean = False
        Dim val As gUserName
        For i As Integer = 0 To UBound(userName)
            val = userName(i)
            Select Case val
                Case gUserName.ProBranetro
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_TWSZ.DAT") Then IsOem = True
                Case gUserName.ProCaldato
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_PL.DAT") Then IsOem = True
                Case gUserName.ProDravelix
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HM0.DAT") Then IsOem = True
                Case gUserName.ProHuabei
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HB.DAT") Then IsOem = True
                Case gUserName.ProAlneDor
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HQN.DAT") Then IsOem = True
                Case gUserName.ProEvdatro
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HX.DAT") Then IsOem = True
                Case gUserName.ProHaiwai
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_HXW.DAT") Then IsOem = True
                Case gUserName.ProTeltaFen
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_CW.DAT") Then IsOem = True
                Case gUserName.ProCalteRo
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_MGA.DAT") Then IsOem = True
                Case gUserName.ProGarrerel
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO_GARREREL.DAT") Then IsOem = True
                Case gUserName.ProShenzhen
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\P848PRO.DAT") Then IsOem = True

                Case gUserName.GaldetraLanralin
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO_LANRALIN.DAT") Then IsOem = True
                Case gUserName.GaldetraQuadario
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO_QUADARIO.DAT") Then IsOem = True
                Case gUserName.GaldetraBrisalio
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO_BRISALIO.DAT") Then IsOem = True
                Case gUserName.GaldetraSch
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO_SCH.DAT") Then IsOem = True
                Case gUserName.GaldetraSuz
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO.DAT") Then IsOem = True
                Case gUserName.YpCalrolix
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\Y848PRO_MiS.DAT") Then IsOem = True
                Case gUserName.UpQuarara
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\U848PRO_ZYM.DAT") Then IsOem = True
                Case gUserName.UpQuararaWellano
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\U848PRO_ZHD.DAT") Then IsOem = True
                Case gUserName.UpQuararaXiAn
                    If My.Computer.FileSystem.FileExists(gcBasePath & "\DAT\U848PRO_ZXA.DAT") Then IsOem = True
                Case gUserName.ProSuzhou

            End Select
            If IsOem Then Exit For
        Next
        '只要匹配则允许使用
        Return IsOem
    End Function
    ''' <summary>
    ''' Returns 0 when the current app may run with dev, otherwise a positive count. The count grows
    ''' by one for the app-name comparison and for each marker-file or device check reached in the
    ''' matched branch, so a caller can tell which check stopped the app. When opt.AppName differs
    ''' from gcAppName, or the name matches no branch, 0 is returned. Some branches also set note
    ''' for display.
    ''' </summary>
    Friend Function CheckAppRmi(ByVal dev As gDeviceStructure, ByVal opt As gOptionStructure, Optional ByRef note As String = "") As Integer
        Dim result As Integer = 0
        Dim bo As Boolean = True
        bo = UCase(opt.AppName) = UCase(gcAppName)
        result += 1
        If bo Then
            ' Branches are tried in order, and the first name match wins. Most compare the raw app
            ' name; the NAND_CE branches compare its upper-case form.
            If InStr(gcAppName, "BBT0_HM") > 0 Then
                bo = IsOemUserName({gUserName.ProDravelix})
                result += 1
                If bo Then
                    ' And binds tighter than Or. The parenthesised group requires 2048-byte pages,
                    ' while the part numbers with a size suffix that follow it are accepted on
                    ' their own.
                    bo = ((dev.SizeNandPage(0) = 2048) And (InStr(dev.Device, "F50D1G41LB") > 0 Or InStr(dev.Device, "W25N01GW") > 0 Or InStr(dev.Device, "W25N01GV") > 0 Or InStr(dev.Device, "DS35M1GA") > 0 Or InStr(dev.Device, "FM25LS01") > 0 Or InStr(dev.Device, "TC58CYG1S3HRAIJ") > 0 Or InStr(dev.Device, "F50D2G41XA") > 0 Or InStr(dev.Device, "DS35M2GA") > 0 Or InStr(dev.Device, "DS35Q2GA") > 0 Or InStr(dev.Device, "DS35M2GB") > 0 Or InStr(dev.Device, "DS35Q2GB") > 0)) Or InStr(dev.Device, "DS35M1GB(2048+0)") > 0 Or InStr(dev.Device, "DS35Q1GB(2048+0)") > 0 Or InStr(dev.Device, "F50D2G41XA(2048+0)") > 0 Or InStr(dev.Device, "F50D4G41XB(4096+0)") > 0
                    If IO.File.Exists("E:\" & "随机数据.BIN") Then bo = bo Or InStr(dev.Device, "GD5F1GQ") > 0
                    result += 1
                End If

            ElseIf InStr(gcAppName, "SPI_HdcpKey_X4") > 0 Then
                bo = IsOemUserName({gUserName.GaldetraLanralin})
                result += 1
                If bo Then
                    bo = (InStr(dev.Device, "MX25L6436F") > 0 OrElse InStr(dev.Device, "MX25L3206E") > 0 OrElse InStr(dev.Device, "MX25V1606F") > 0 OrElse InStr(dev.Device, "XT25F128F") > 0) OrElse InStr(dev.Device, "MX25L3236F") > 0
                    result += 1
                End If
            ElseIf InStr(UCase(gcAppName), "NAND_CE4X1_L4B4KP128") > 0 Then
                bo = IsOemUserName({gUserName.ProShenzhen})
                result += 1
            ElseIf InStr(UCase(gcAppName), "NAND_CE2X1_L2B8KP64") > 0 Then
                bo = IsOemUserName({gUserName.UpQuararaXiAn})
                result += 1
            ElseIf InStr(UCase(gcAppName), "NAND_CE2X1_L2B8KP128_ExtGap") > 0 Then
                bo = IsOemUserName({gUserName.UpQuararaXiAn})
                result += 1
            ElseIf InStr(UCase(gcAppName), "NAND_CE8X1_L8B4KP2K") > 0 Then
                bo = IsOemUserName({gUserName.UpQuararaXiAn})
                result += 1
            ElseIf InStr(gcAppName, "SpiNAND_UID_KEY_OTP_PRT_XTX") > 0 Then
                bo = IsOemUserName({gUserName.ProShenzhen})
                result += 1
                If bo Then
                    bo = (dev.SizeNandMain(0) = 2048) And (InStr(dev.Device, "XT26G01C") > 0 Or InStr(dev.Device, "W25N01G") > 0)
                    If Not bo Then note = Lang("该定制算法指定器件选型，请先选择有效的器件型号。", "The custom App only supports specified devices. Please select a valid device name first.")
                    result += 1
                End If
            ElseIf InStr(gcAppName, "NAND_UNLOCK1FA0") > 0 Then
                bo = IsOemUserName({gUserName.GaldetraSuz})
                result += 1
                If bo Then
                    bo = (InStr(dev.Device, "HYF1GQ4UTA") > 0 Or InStr(dev.Device, "HYF2GQ4UTA") > 0 Or InStr(dev.Device, "HYF4GQ4UTA") > 0 Or InStr(dev.Device, "W25N01") > 0 Or InStr(dev.Device, "W25N02") > 0 Or InStr(dev.Device, "W25N04") > 0)
                    result += 1
                    If Not bo Then note = Lang("该定制算法支持指定器件选型，请先选择有效的器件型号。", "This custom App supports specified Device, please select a valid Device first.")
                End If
            ElseIf InStr(gcAppName, "SpiNAND_BBT0_Apollo_HM") > 0 Then
                bo = IsOemUserName({gUserName.ProDravelix})
                result += 1
                If bo Then
                    ' All three conditions must hold: no spare area, a block count of 1024, 2048
                    ' or 4096, and a listed part number, compared in upper case.
                    bo = dev.SizeNandSpare(0) = 0 And (dev.SizeNandBlockSum(0) = 1024 Or dev.SizeNandBlockSum(0) = 2048 Or dev.SizeNandBlockSum(0) = 4096) And (InStr(UCase(dev.Device), "W25N04KW") > 0 Or InStr(UCase(dev.Device), "W25N01GW") > 0 Or InStr(UCase(dev.Device), "DS35M1GB") > 0 Or InStr(UCase(dev.Device), "F50D2G41XA") > 0 Or InStr(UCase(dev.Device), "TC58CYG1S3HRAIJ") > 0)
                    result += 1
                End If
            ElseIf InStr(gcAppName, "NAND_Partition_BBT_Aml_Hda") > 0 Then
                bo = IsOemUserName({gUserName.UpQuararaWellano})
                If bo Then
                    bo = InStr(dev.Device, "TC58NVG2S0H") > 0 Or InStr(dev.Device, "S34ML04G3") > 0 Or InStr(dev.Device, "FS33ND04GS") > 0 Or InStr(dev.Device, "MT29F4G08AB") > 0
                    result += 1
                    If Not bo Then note = Lang("该定制算法支持指定器件选型，请先选择有效的器件型号。", "This custom App supports specified Device, please select a valid Device first.")
                End If
            ElseIf InStr(gcAppName, "NAND_Partition_BBT_Aml_Hi") > 0 Then
                bo = IsOemUserName({gUserName.ProEvdatro})
                If bo Then
                    bo = InStr(dev.Device, "TC58NVG2S0H") > 0 Or InStr(dev.Device, "S34ML04G3") > 0
                    result += 1
                    If Not bo Then note = Lang("该定制算法支持指定器件选型，请先选择有效的器件型号。", "This custom App supports specified Device, please select a valid Device first.")
                End If
            ElseIf InStr(gcAppName, "RTL8735B_AP2") > 0 Then
                bo = IsOemUserName({gUserName.ProCalteRo})
                If bo Then
                    bo = dev.SizeNandPage(0) = 2112 And (InStr(dev.Device, "GD5F1GQ5") > 0 Or InStr(dev.Device, "GD5F2GQ5") > 0)
                    result += 1
                End If
            ElseIf InStr(gcAppName, "NAND_Skip_MstMx30") > 0 Then
                ' This branch has no marker-file check, so any user may run it with a listed
                ' device.
                bo = InStr(dev.Device, "MX30LF4G") > 0 Or InStr(dev.Device, "TC58NVG2S0H") > 0 Or InStr(dev.Device, "MT29F4G08") > 0 Or InStr(dev.Device, "TH58NVG3S") > 0 Or InStr(dev.Device, "MT29F4G08") > 0 Or InStr(dev.Device, "TH58NVG3S") > 0
                result += 1
                If Not bo Then note = Lang("该定制算法指定器件选型，请先选择有效的器件型号。", "The custom App only supports specified devices. Please select a valid device name first.")
            End If
            ' Only reached inside the name-match block, so a failed check returns the count rather
            ' than 0.
            If Not bo Then Return result
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns True when device contains any listed part-number prefix as a substring. When manu is
    ''' given, mode is set to 1 for either of the two manufacturer names tested and to 0 for any
    ''' other. With manu empty, mode keeps the caller's value.
    ''' </summary>
    Friend Function IsUidSuport(ByVal device As String, Optional ByVal manu As String = "", Optional ByRef mode As Integer = 0) As Boolean
        '查询是否支持指定设备，mode 返回匹配uid位数是否为16bytes
        'EN25F16也支持，但是前16bytes固定.即SPI可以从04号指令中读取.这里不识别SPI NOR FLASH.
        If manu <> "" Then
            If manu = "WINBOND" Or manu = "FORESEE" Then mode = 1 Else mode = 0
        End If

        Dim devList As String() = {
            "PS25D1GA", "PS25D2GA",
            "SM29F512G08SRM", "SM29F512G08SRM",
            "F50D1G", "F50D2G", "F50L1G", "F50L2G", 'ESMT 8 byte
            "TC58CYG1S3H",
            "W25N512", "W25N01G", "W25N02K", "W25N04K",
            "GD5F1GQ5", "GD5F2GQ5", "GD5F4GM5", "GD5F4GQ6",
            "HYF1GQ4UTA", "HYF2GQ4UTA", "HYF4GQ4UTA",
            "DS35M12", "DS35M1G", "DS35M2G", "DS35M4G",
            "DS35Q12", "DS35Q1G", "DS35Q2G", "DS35Q4G",
            "F35SQA001G", "F35SQA001G", "F35SQA001G",
            "S35ML01G3", "S35ML02G3", "S35ML02G3"
        }

        Dim s As String
        Dim iMax As Integer
        Dim i As Integer
        iMax = UBound(devList)

        For i = 0 To iMax
            s = devList(i)
            If InStr(device, s) > 0 Then Exit For
        Next i
        ' After a completed For loop, i is one past the last index, i.e. devList.Length. So i
        ' below Length means Exit For ran on a match.
        If i < devList.Length Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds three texts for the about display: a heading with the app name, version and
    ''' revision-history caption; the lines of the app's revision file; and the numbered liability
    ''' statement. Each text is localised through Lang or LangM.
    ''' </summary>
    Friend Function GetAppAboutSub() As String()
        Dim s(2) As String
        Dim s2 As String = gcAppName & " (V3.5.07.30.a)" & vbCrLf
        s2 += LangM({"算法版本更新信息: ", "Revision History: "}, gLanguage) & vbCrLf
        s(0) = s2

        s2 = ""
        'Application History Information
        Dim temp() As String = {""}
        Dim Revision As String = ""
        Dim Rremark As String = ""
        ' The file suffix follows LangM: Chinese reads ".rev", while English, ChineseBig5 and
        ' Russian read ".rev.eng".
        Dim fn As String = gcBasePath & "\App\" & gcAppName & LangM({".rev", ".rev.eng"}, gLanguage)
        Dim iCount As Integer = 0

        If GetAppInfoByRevFile(fn, temp, Revision, Rremark, iCount) Then
            Dim j, k As Integer
            ' A file that starts with "[AppInfo]" and has more than five lines has its first five
            ' lines skipped. Otherwise every line is shown, since k starts at 0.
            If temp(0) = "[AppInfo]" And temp.Length > 5 Then k = 5
            For j = k To temp.Length - 1
                s2 += temp(j) & vbCrLf
            Next
        End If
        s(1) = s2

        s2 = ""
        'Copy right and liabality statement
        s2 += "  " & vbCrLf
        s2 += Lang("软件版权和责任声明(重要须知): ", "Software copyright and liability statement (important note).") & vbCrLf
        s2 += Lang("  1）本算法为免费算法, 用户须在使用合法资料前提下烧录器件。", "(1) This App is free of charge, the user must use legal information under the premise of programming devices") & vbCrLf
        s2 += Lang("  2）本算法为定制算法, 根据硬件状态与软件设置支持同步烧录最多8颗器件。", "(2) This App is a custom App, supporting simultaneous programming of up to 8 devices according to hardware status and software settings") & vbCrLf
        s2 += Lang("  3）本算法支持打开二进制格式文件与本软件保存的镜像文件，烧录前须导入有效数据到缓冲区。", "(3) The App supports opening binary format files with the image file saved by the software, and must import valid data into BUFFER before programming") & vbCrLf
        s2 += Lang("  4）无论什么方式打开待烧录文件, 用户务必检查文件名、核对校验码等方式确认导入数据是有效正确的, 用户务必核对算法设置项值正确无误后再烧录操作。", "(4) No matter what way to open the file to be burned, the user must check the file name, check the check code and other ways to confirm that the imported data is valid and correct, the user must check the correct value of the App settings before programming operations") & vbCrLf
        s2 += Lang("  5）本算法首次发布或版本更新, 用户务必进行算法测试与样片烧录, 如有问题请即反馈, 根据反馈与需求再行优化与升级算法。", "(5) the first release or version update of the App, the user must test the App and sample programming, if there are problems, please feedback, according to feedback and demand for optimization and upgrade the App") & vbCrLf
        s2 += Lang("  6）每次批量生产烧录, 用户务必先行试产与上板验证(最少验证料件数目100PCS), 制定完善的编程器、自动化与生产环节的安全标准生产流程, 确保烧录成功。", "(6) each batch programming, the user must first trial production and board verification (minimum verification of the number of 100PCS), the development of a perfect programmer, automation and production process of safety standards to ensure the success of programming") & vbCrLf
        s2 += Lang("  7）软件厂商对没有经过试产就进行批量生产烧录所产生的损失与风险不承担任何责任。", "(7) The software vendor is not responsible for losses and risks arising from mass production programming without trial production") & vbCrLf
        s2 += Lang("  8）本算法及其拷贝均为本公司的产品, 其知识产权归本公司所有。", "(8) The App and its copies are the products of our company, and their intellectual property rights belong to our company.") & vbCrLf
        s2 += Lang("  9）您明确了解并且同意：您因为使用本算法所造成之任何损失和风险将由您独自承担, 在相关法律所允许最大范围内, 生产厂商及其供应商不承担任何瑕疵担保责任, 不论其为明示或默示者, 其中包括但不限于适合某特定用途以及不侵害他人权益之默示担保责任。", "(9) You expressly understand and agree that any losses and risks arising from your use of the App will be borne solely by you and that the manufacturer and its distributors shall not be liable for any defects, whether express or implied, including, but not limited to, implied warranties of fitness for a particular purpose and non-infringement, to the fullest extent permitted by applicable law") & vbCrLf
        s2 += Lang("  10）生产厂商不能保证本算法的功能完全符合您的需要, 亦不能保证其没有错误或缺陷, 或者这种错误和缺陷能被及时纠正；生产厂商不保证本算法在任何情况下在任何计算机上均有效。", "(10) The manufacturer does't warrant that the App will function exactly as you need it to, that it will be error-free or free of defects, or that such errors and defects will be corrected in a timely manner; the manufacturer does't warrant that the App will work on any computer under any circumstances") & vbCrLf
        s2 += Lang("  11）本算法的软件升级是义务而非责任, 因软件升级或者延迟升级所造成的直接或间接损失, 生产厂商不承担任何责任。", "(11) The software upgrade of the App is an obligation rather than a responsibility, the manufacturer will not be held responsible for direct or indirect losses caused by the software upgrade or delayed upgrade") & vbCrLf
        s2 += Lang("  12）在相关法律所允许之最大范围内, 生产厂商或其供应商对于您因使用或不能使用本算法而遭受之特别、衍生性、直接或间接损害（包括但不限于营业利益之损失、营业中断、业务信息、文档、数据丢失或其他有限或无形损失）不负责任何损害赔偿责任。此项规定不因您事先告知生产厂商或其供应商该损害发生之可能性而有所不同。", "(12) To the maximum extent permitted by applicable law, neither the manufacturer nor its distributors shall be liable for any special, consequential, direct or indirect damages (including, but not limited to, loss of business profits, business interruption, loss of business information, files, data or other limited or intangible losses) arising out of your use or inability to use the App. this provision does't vary depending on whether you have previously advised the manufacturer or its distributor of the possibility of such damages") & vbCrLf
        s2 += Lang("  13）更多信息请参看《THE END USER'S PERMISSION AGREEMENT》。", "13) For more information, please refer to <<THE END USER'S PERMISSION AGREEMENT>>")
        s(2) = s2

        Return s
    End Function
    ''' <summary>
    ''' Reads all lines of fn into appInfo. A missing file or a read error leaves appInfo as one
    ''' empty string and returns False.
    ''' </summary>
    Friend Function GetAppInfoByRevFile(ByVal fn As String, ByRef appInfo() As String, Optional ByRef Revision As String = "", Optional ByRef Remark As String = "", Optional ByRef HistoryCount As Integer = 0) As Boolean
        ReDim appInfo(0) : appInfo(0) = ""
        If Not File.Exists(fn) Then Return False
        Try
            appInfo = File.ReadAllLines(fn)
        Catch ex As Exception
            ReDim appInfo(0) : appInfo(0) = ""
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Appends one line, "time, text", to a daily log file for site no, numbered from 1 in the file
    ''' name, so no 0 writes to a "Site1" file. The date parts are not zero-padded, and logPath is
    ''' created if missing.
    ''' </summary>
    Friend Sub SaveLogSite(ByVal no As Integer, ByVal logText As String, ByVal logPath As String)
        Dim ds As String = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString
        Dim p As String = logPath
        If Right(p, 1) <> "\" Then p += "\"
        If Not Directory.Exists(p) Then Directory.CreateDirectory(p)
        Dim fileName As String = p & "Up848ProLog Site" & (no + 1).ToString & " " & ds & ".log"
        My.Computer.FileSystem.WriteAllText(fileName, Now.ToString & ", " & logText & vbCrLf, True)
    End Sub
    ''' <summary>
    ''' Same as SaveLogSite, but all of a day's entries go to a single "Normal" file.
    ''' </summary>
    Friend Sub SaveLogNormal(ByVal logText As String, ByVal logPath As String)
        Dim ds As String = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString
        Dim p As String = logPath
        If Right(p, 1) <> "\" Then p += "\"
        If Not Directory.Exists(p) Then Directory.CreateDirectory(p)
        Dim fileName As String = p & "Up848ProLog Normal " & ds & ".log"
        My.Computer.FileSystem.WriteAllText(fileName, Now.ToString & ", " & logText & vbCrLf, True)
    End Sub
    ''' <summary>
    ''' Loads parallel lists of manufacturer IDs and names from gcBasePath\DAT\EM.DAT. The first
    ''' line is a header. It is rejected only when it has two fields, the first is not "MID" and the
    ''' second lacks "Manufacturer". Each later "id,name" line is trimmed into idm and manu at the
    ''' same index; lines without exactly two fields leave Nothing in both. A header-only file gives
    ''' empty arrays and True.
    ''' </summary>
    Friend Function GetEmmcMidList(ByRef idm() As String, ByRef manu() As String) As Boolean
        Dim fn As String = gcBasePath & "\DAT\EM.DAT"
        If Not File.Exists(fn) Then Return False

        Dim en() As String = File.ReadAllLines(fn)
        Dim s() As String = Split(en(0), ",")
        If s.Length = 2 Then If UCase(s(0)) <> "MID" And InStr(s(1), "Manufacturer") = 0 Then Return False
        Dim i As Integer
        Dim iMax As Integer = en.Length - 1
        ' Both arrays get one slot per data line, i.e. the line count minus the header.
        ReDim idm(iMax - 1), manu(iMax - 1)
        For i = 0 To iMax - 1
            s = Split(en(i + 1), ",")
            If s.Length = 2 Then
                idm(i) = s(0).Trim
                manu(i) = s(1).Trim
            End If
        Next
        Return True
    End Function
#End Region
End Module
