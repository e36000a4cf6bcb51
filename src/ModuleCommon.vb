''' <summary>
''' Collects stateless helpers used across the program: INI reads and writes and a disk-space query
''' that forward to SafeNativeMethods, key-character filters that turn rejected characters into
''' Chr(0), a test of the install directory and a fixed file, and many conversions among byte
''' arrays, bit arrays (one 0 or 1 per Byte element), hex text, decimal text and Long values. The
''' converters differ in byte order and in bit order within a byte, so data must go back through the
''' matching partner, for example BytesToBits with little2big False and BitsToBytes. The parsers
''' built on Mid read fixed two-character pairs and drop a trailing odd character. No module-level
''' state is shared, so the functions can be called in any order.
''' </summary>
Module ModuleCommon

    ''' <summary>
    ''' Forwards to WritePrivateProfileStringA, where Section names the INI section, AppName the key
    ''' and lpDefault the value that is written. The Win32 result comes back widened to Long, and
    ''' nonzero means success.
    ''' </summary>
    Friend Function WriteINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As Long
        Return SafeNativeMethods.WritePrivateProfileString(Section, AppName, lpDefault, FileName)
    End Function

    Friend Function GetINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As String
        Dim sSection As String = ""
        ' LSet pads the empty string with spaces to 2048 characters. A Declare passes a ByVal
        ' String as a writable buffer, so the API fills this text, and Len tells it how much room
        ' there is. Longer values are truncated.
        sSection = LSet(sSection, 2048)
        SafeNativeMethods.GetPrivateProfileString(Section, AppName, lpDefault, sSection, Len(sSection), FileName)
        ' The API ends the value with a null character, so only the text before the first null is
        ' returned. A stored value "COM3" comes back as "COM3", not as 2048 characters of padding.
        Return Left(sSection, InStr(sSection, vbNullChar) - 1)
    End Function

    ''' <summary>
    ''' Performs the same read as the four-argument overload but with an empty default, so a missing
    ''' key or section gives "".
    ''' </summary>
    Friend Function GetINI(ByVal Section As String, ByVal AppName As String, ByVal FileName As String) As String
        Dim sSection As String = ""
        Dim sDefault As String = ""
        sSection = LSet(sSection, 2048)
        SafeNativeMethods.GetPrivateProfileString(Section, AppName, sDefault, sSection, Len(sSection), FileName)
        Return Left(sSection, InStr(sSection, vbNullChar) - 1)
    End Function

    Friend Function GetDiskFreeSpace(ByVal RootPathName As String, ByRef BytesFreeToCalller As Long, ByRef TotalBytes As Long, ByRef TotalFreeBytes As Long) As Long
        ' GetDiskFreeSpaceExA fills the three ByRef Long values with 64-bit byte counts. The
        ' return value is nonzero on success.
        GetDiskFreeSpace = SafeNativeMethods.GetDiskFreeSpaceEx(RootPathName, BytesFreeToCalller, TotalBytes, TotalFreeBytes)
    End Function

    ''' <summary>
    ''' 根据安装目录判断是否是vb的SDK
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' 1.VB研发版本路径:目前自定义Directory为"E:\UP848PRO\VB\BIN",绝对唯一
    ''' 2.存在"E:\随机数据266M.BIN"文件，一确认为研发版或工厂修复，二确认是我电脑，三唯一
    ''' </remarks>
    Friend Function IsVbSdk() As Boolean
        '方式1：
        Dim sdkPath As String = "E:\UP848PRO\VB\BIN"
        ' The application directory is upper-cased before the search, so the match ignores case
        ' against the upper-case constant. InStr finds the constant anywhere in the path, so any
        ' folder below that directory also counts.
        If InStr(UCase(My.Application.Info.DirectoryPath), sdkPath) > 0 Then Return True
        '方式2：
        If System.IO.File.Exists("E:\随机数据266M.BIN") Then Return True
        ' Reached only when the directory test fails and the fixed file does not exist.
        Return False
    End Function

    Friend Function Hex00(ByVal d As Byte) As String
        Dim S As String
        S = Hex(d)
        ' Hex gives no leading zero, so values below 16 are padded: 5 becomes "05", while 171
        ' stays "AB".
        If Len(S) = 1 Then S = "0" & S
        Hex00 = S
    End Function

    ''' <summary>
    ''' 将指定byte数组转换为hex字符串，按16字节行间隔
    ''' </summary>
    ''' <param name="d">byte数组</param>
    ''' <param name="s">数组偏移</param>
    ''' <param name="l">数组长度</param>
    Friend Function HexALL16B(ByVal d() As Byte, ByVal s As Integer, ByVal l As Integer) As String
        ' l changes from a count into the last offset. A count of 0 makes it -1, so the loop does
        ' not run and "" is returned.
        l -= 1
        Dim a As Integer
        Dim h As String
        Dim Ss As String = ""
        Dim p16 As Integer
        p16 = 0
        For a = 0 To l
            h = Hex(d(s + a))
            If Len(h) = 1 Then h = "0" & h
            Ss = Ss & h
            p16 = p16 + 1
            ' A line break follows every 16th byte unless that byte is the last one. So 32 bytes
            ' give two lines of 32 hex digits each, with no trailing CrLf.
            If (p16 = 16) And (a < l) Then
                Ss = Ss & vbCrLf
                p16 = 0
            End If
        Next a
        HexALL16B = Ss
    End Function

    ''' <summary>
    ''' 将指定整数数组转换为hex字符串，可加分隔符
    ''' </summary>
    ''' <param name="d">整数数组</param>
    ''' <param name="s">数组偏移</param>
    ''' <param name="l">数组长度</param>
    ''' <param name="p">加分隔符</param>
    Friend Function HexAllInt(ByVal d() As UInteger, Optional p As String = "", Optional s As Integer = 0, Optional l As Integer = 0) As String
        ' A length of 0 means the whole array. Elements are not zero-padded, and p follows every
        ' element including the last: {&H1, &HAB} with "," gives "1,AB,".
        If l = 0 Then l = d.Length
        l -= 1
        Dim a As Integer
        Dim h As String
        Dim Ss As String = ""
        For a = 0 To l
            h = Hex(d(s + a)) & p
            Ss = Ss & h
        Next a
        HexAllInt = Ss
    End Function

    ''' <summary>
    ''' 将指定byte数组转换为hex连接字符串
    ''' </summary>
    ''' <param name="d">byte数组</param>
    ''' <param name="s">偏移量</param>
    ''' <param name="l">长度</param>
    ''' <param name="sp">添加分隔符</param>
    ''' <param name="HB">高位优先且附加分隔符</param>
    Friend Function HexALL(ByVal d() As Byte, Optional ByVal s As Integer = 0, Optional ByVal l As Integer = 0, Optional ByVal sp As String = "", Optional ByVal HB As Boolean = False) As String
        If l = 0 Then l = d.Length
        l -= 1
        Dim a As Integer
        Dim h As String
        Dim Ss As String = ""
        ' HB walks from the last byte down to the first. In both branches the separator goes only
        ' between bytes: for {&H01, &HA2} with sp " ", the normal order gives "01 A2" and HB gives
        ' "A2 01".
        If HB Then
            For a = l To 0 Step -1
                h = Hex(d(s + a))
                If Len(h) = 1 Then h = "0" & h
                If a > 0 Then
                    Ss = Ss & h & sp
                Else
                    Ss = Ss & h
                End If
            Next a
        Else
            For a = 0 To l
                h = Hex(d(s + a))
                If Len(h) = 1 Then h = "0" & h
                If a < l Then
                    Ss = Ss + h & sp
                Else
                    Ss = Ss + h
                End If
            Next a
        End If
        HexALL = Ss
    End Function

    ''' <summary>
    ''' 转换byte双数组转换为hex连接字符串,
    ''' </summary>
    Friend Function HexAllDb(ByVal d() As Byte, Optional ByVal s As Integer = 0, Optional ByVal l As Integer = 0) As String
        If l = 0 Then l = d.Length
        l -= 1
        Dim a As Integer
        Dim h As String
        Dim Ss As String = ""
        ' Step 2 takes only the bytes at even offsets from s, so {&H11, &H22, &H33, &H44} gives
        ' "1133".
        For a = 0 To l Step 2
            h = Hex(d(s + a))
            If Len(h) = 1 Then h = "0" & h
            Ss = Ss & h
        Next a
        HexAllDb = Ss
    End Function

    ''' <summary>
    ''' 将指定字符串转换为byte数组，无法处理空格字符串
    ''' </summary>
    ''' <param name="s">要转换的字符串</param>
    Friend Function StrToHex(ByVal s As String) As Byte()
        Dim mc As Text.RegularExpressions.MatchCollection
        Dim l As New List(Of Byte)()
        ' \w{2} takes non-overlapping pairs of word characters, and any non-word character splits
        ' them. So "0A 1B" gives {&H0A, &H1B}, and a lone character before a separator is dropped.
        ' A pair such as "G1" or "_1" fails Byte.Parse with a FormatException.
        mc = Text.RegularExpressions.Regex.Matches(s, "\w{2}")
        For Each m As Text.RegularExpressions.Match In mc
            l.Add(Byte.Parse(m.Value, System.Globalization.NumberStyles.HexNumber))
        Next m
        StrToHex = l.ToArray()
    End Function

    ''' <summary>
    ''' 按键判断是否是十六进制，返回大写英文字符
    ''' </summary>
    Friend Function GetKeyCharHex(ByVal keychar As Char) As Char
        ' Control codes 0 to 26, such as Backspace (8), pass through unchanged, while any other
        ' character that fails the pattern becomes Chr(0). A hex letter is returned upper-cased,
        ' so "a" gives "A".
        If Asc(keychar) > 26 Then
            Dim reg As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("^[A-Fa-f0-9]+$")
            If reg.IsMatch(keychar) = False Then
                keychar = Chr(0)
            Else
                keychar = UCase(keychar)
            End If
        End If
        GetKeyCharHex = keychar
    End Function

    ''' <summary>
    ''' Applies the same filter as GetKeyCharHex, but letters keep their case, so "a" stays "a".
    ''' </summary>
    Public Function GetKeyCharHex90AF(ByVal keychar As Char) As Char
        If Asc(keychar) > 26 Then
            Dim reg As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("^[A-Fa-f0-9]+$")
            If reg.IsMatch(keychar) = False Then
                keychar = Chr(0)
            End If
        End If
        GetKeyCharHex90AF = keychar
    End Function

    ''' <summary>
    ''' Only the digits 0 to 9 pass, along with control codes up to 26; everything else becomes
    ''' Chr(0). UCase has no effect on a digit.
    ''' </summary>
    Friend Function GetKeyCharNumeral(ByVal keychar As Char) As Char
        If Asc(keychar) > 26 Then
            Dim reg As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("^[0-9]+$")
            If reg.IsMatch(keychar) = False Then
                keychar = Chr(0)
            Else
                keychar = UCase(keychar)
            End If
        End If
        GetKeyCharNumeral = keychar
    End Function

    ''' <summary>
    ''' 按键判断是否是数字包含逗号','和括号'-'，返回大写
    ''' </summary>
    Friend Function GetKeyCharNumeralCommaDashes(ByVal keychar As Char) As Char
        ' Allows digits, comma and hyphen; control codes up to 26 are kept, and anything else
        ' becomes Chr(0).
        If Asc(keychar) > 26 Then
            Dim reg As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("^[0-9,-]+$")
            If reg.IsMatch(keychar) = False Then
                keychar = Chr(0)
            Else
                keychar = UCase(keychar)
            End If
        End If
        GetKeyCharNumeralCommaDashes = keychar
    End Function

    Friend Function GetKeyCharPassword(ByVal keychar As Char) As Char
        If Asc(keychar) > 26 Then
            ' \w accepts letters, digits and underscore, including non-ASCII letters. Accepted
            ' letters are upper-cased, so "b" gives "B".
            Dim reg As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("^\w+$")
            If reg.IsMatch(keychar) = False Then
                keychar = Chr(0)
            Else
                keychar = UCase(keychar)
            End If
        End If
        GetKeyCharPassword = keychar
    End Function

    ''' <summary>
    ''' 将整数组升序排序，返回序号，序号5就是5序号对应的值，值3的序号就是3
    ''' </summary>
    ''' <param name="moto">原数组，排序后原数组发生变化</param>
    Friend Function ArraySortL2U(ByVal moto() As Integer) As Integer()
        Dim I As Integer
        Dim J As Integer
        Dim X As Integer
        ' For an empty array N is -1, so P has no elements, both loops are skipped, and an empty
        ' array is returned.
        Dim N As Integer = moto.Length - 1
        ' P starts as the identity 0..N and is swapped together with moto. Afterwards P(k) is the
        ' original index of the k-th smallest value.
        Dim P(N) As Integer
        For X = 0 To N
            P(X) = X
        Next
        ' This is a bubble sort, and the strict > keeps equal values in their original order. moto
        ' is sorted in the caller's own array, because an array passed ByVal still shares its
        ' elements. Example: {30, 10, 20} becomes {10, 20, 30}, and P becomes {1, 2, 0}.
        For X = 0 To N - 1
            For Y = 0 To N - 1 - X
                If (moto(Y) > moto(Y + 1)) Then
                    I = moto(Y)
                    moto(Y) = moto(Y + 1)
                    moto(Y + 1) = I
                    I = P(Y)
                    P(Y) = P(Y + 1)
                    P(Y + 1) = I
                End If
            Next
        Next
        ArraySortL2U = P
    End Function

    ''' <summary>
    ''' 将字节数组转换为bit数组，不足8位按8倍数
    ''' </summary>
    ''' <param name="Bytes">包含1-2048字节的byte类型数组，BIGENDIAN，第一个字节为高位，二进制值作为结果最后一个bit</param>
    ''' <param name="start">转换数组的起始位置，从0开始</param>
    ''' <param name="len">要转换的长度</param>
    Friend Function BytesToBits128(ByVal Bytes() As Byte, ByVal start As Integer, ByVal len As Integer) As Byte()
        Dim B() As Byte
        Dim X As Integer
        Dim Y As Integer
        Dim L As Integer
        Dim V As Integer
        ' Each input byte yields 8 elements. The last input byte fills elements 0 to 7 and the
        ' first byte fills the highest group, with each group lowest bit first. For {&H01, &H80},
        ' only elements 7 and 8 are 1.
        ReDim B(len * 8 - 1)
        L = len - 1
        For X = 0 To L
            V = Bytes(start + X)
            For Y = 0 To 7
                If (V And 1) > 0 Then
                    B((L - X) * 8 + Y) = 1
                Else
                    B((L - X) * 8 + Y) = 0
                End If
                V = V \ 2
            Next Y
        Next X
        BytesToBits128 = B
    End Function

    ''' <summary>
    ''' 将字节转换为整数，高位字节优先，处理0为空的为整数
    ''' </summary>
    ''' <param name="val">要转换的byte字符串，顺序</param>
    ''' <param name="lsb">低位优先，第一个byte为整数最低位</param>
    Friend Function StringToLong(ByVal val As String, ByVal lsb As Boolean) As Long
        Dim V As Integer
        ' Each byte takes two hex digits. An odd final digit is ignored, a non-hex pair makes
        ' CByte throw, and "" gives 0.
        V = val.Length \ 2
        Dim B(V - 1) As Byte
        Dim D As Long = 0
        Dim I As Integer
        For I = 0 To V - 1
            B(I) = CByte("&H" & Mid(val, I * 2 + 1, 2))
        Next I
        ' With lsb set, the first pair is the lowest byte: "0102" gives 1 + 2*256 = 513. Otherwise
        ' the first pair is the highest byte, and "0102" gives 258.
        If lsb Then
            For I = 0 To V - 1
                D += CLng(B(I) * 256 ^ I)
            Next I
        Else
            For I = 0 To V - 1
                D += CLng(B(I) * 256 ^ (V - I - 1))
            Next I
        End If
        StringToLong = D
    End Function

    ''' <summary>
    ''' 将HEX连续字符串转换到byte数组，固定2个字节表示一个随数据，@需改进为所有情况，@不处理空格情况
    ''' </summary>
    ''' <param name="str"></param>
    Friend Function StringToBytes(ByVal str As String) As Byte()
        Dim L As Integer
        Dim I As Integer
        ' The array holds Length \ 2 bytes, so "0A1B" gives {&H0A, &H1B}. A trailing odd character
        ' is dropped, and "" gives an empty array.
        L = str.Length \ 2 - 1
        Dim S As String
        Dim B(L) As Byte
        For I = 0 To L
            S = Mid(str, I * 2 + 1, 2)
            B(I) = CByte("&H" & S)
        Next I
        StringToBytes = B
    End Function

    ''' <summary>
    ''' 指定的bit数组转换成byte数组，允许bit跨度按8的倍数
    ''' </summary>
    ''' <param name="Bits">包含1-2048字节的byte类型数组，BIGENDIAN</param>
    ''' <param name="start">转换数组的起始位置，从0开始</param>
    ''' <param name="last">要转换的截止位置，最后一位为第1字节</param>
    ''' <param name="BigEndian">一个字节内的整数最低位为最后位，false，可用于Easyflash等</param>
    Friend Function BitsToBytesByLast(ByVal Bits() As Byte, ByVal start As Integer, ByVal last As Integer, Optional ByVal BigEndian As Boolean = False) As Byte()
        Dim B() As Byte
        Dim X As Integer
        Dim Y As Integer
        Dim L As Integer
        Dim V As Integer
        Dim R As Byte
        ' L counts the bits from start to last inclusive, and V rounds L/8 up. Start 0 and last 9
        ' give 10 bits packed into 2 bytes.
        L = last - start + 1
        If L Mod 8 = 0 Then
            V = L \ 8
        Else
            V = L \ 8 + 1
        End If
        ReDim B(V - 1)
        V = 0
        For X = start To last Step 8
            For Y = 0 To 7
                ' The final group may be short, and its missing bits stay 0.
                If (X + Y) > last Then
                    Exit For
                End If
                R = Bits(X + Y)
                If R = 1 Then
                    ' BigEndian puts the group's first bit in bit 7; otherwise it goes in bit 0.
                    ' So bits 1,0,0,0,0,0,0,0 give &H80 or &H01.
                    If BigEndian Then
                        B(V) = B(V) Or CByte(2 ^ (7 - Y))
                    Else
                        B(V) = B(V) Or CByte(2 ^ Y)
                    End If

                End If
            Next Y
            V += 1
        Next X
        BitsToBytesByLast = B
    End Function

    ''' <summary>
    ''' 指定的bit数组转换成byte数组，按8的倍数为开始
    ''' </summary>
    ''' <param name="Bits">包含1-2048字节的byte类型数组，BIGENDIAN</param>
    ''' <param name="start">转换数组的起始位置，从0开始</param>
    ''' <param name="len">要转换的长度，不足8位按0计算，长度大于1个字节只取1个字节</param>
    Friend Function BitsToBytes(ByVal Bits() As Byte, ByVal start As Integer, ByVal len As Integer) As Byte()
        Dim B() As Byte
        Dim X, Y, L, V As Integer
        Dim R As Byte
        ' The output size is len/8 rounded up, and L is the index of the last bit read.
        If len Mod 8 = 0 Then
            V = len \ 8
        Else
            V = len \ 8 + 1
        End If
        ReDim B(V - 1)
        L = start + len - 1
        V = 0
        For X = start To L Step 8
            For Y = 0 To 7
                If (X + Y) > L Then
                    Exit For
                End If
                R = Bits(X + Y)
                If R = 1 Then
                    ' The group's first element becomes bit 0, so this undoes BytesToBits with
                    ' little2big False: bits 1,0,1,0,0,0,0,0 give &H05.
                    B(V) = B(V) Or CByte(2 ^ Y)
                End If
            Next Y
            V += 1
        Next X
        BitsToBytes = B
    End Function

    ''' <summary>
    ''' 将字节转换成bit数组
    ''' </summary>
    ''' <param name="Bytes">包含1-2048字节的byte类型数组</param>
    Friend Function ByteToBits(ByVal Bytes As Byte) As Byte()
        Dim B(7) As Byte
        Dim X As Integer
        Dim V As Integer
        ' The byte is split lowest bit first: &H05 gives {1, 0, 1, 0, 0, 0, 0, 0}.
        V = Bytes
        For X = 0 To 7
            If (V And 1) > 0 Then
                B(X) = 1
            Else
                B(X) = 0
            End If
            V = V \ 2
        Next X
        ByteToBits = B
    End Function

    ''' <summary>
    ''' 将字节转换为16进制字符串
    ''' </summary>
    ''' <param name="data">包含1-2048字节的byte类型数组</param>
    ''' <remarks>以逻辑顺序</remarks>
    Friend Function ByteToBits(ByVal data As Integer) As String
        Dim B(7) As Byte
        Dim X As Integer
        Dim V As Integer
        Dim R As String
        V = data
        R = ""
        ' Only the low 8 bits of data are used. Each step appends bit X as "0" or "1", so the
        ' string runs from the lowest bit to the highest: 5 gives "10100000".
        For X = 0 To 7
            If (V And 1) > 0 Then
                B(7 - X) = 1
            Else
                B(7 - X) = 0
            End If
            R = R & Hex(B(7 - X))
            V = V \ 2
        Next X
        ByteToBits = R
    End Function

    ''' <summary>
    ''' 将字节转换成bit数组和bit数组的16进制字符串
    ''' </summary>
    ''' <param name="data">字节</param>
    ''' <param name="reStr">bit位的逻辑顺序16进制字符串</param>
    ''' <remarks>bit数组转换顺序，整数的bits[0]与字符串最后一个bit对应，整数bits[7]与字符串第1个bit对应</remarks>
    Friend Function ByteToBits(ByVal data As Integer, ByRef reStr As String) As Byte()
        Dim B(7) As Byte
        Dim X As Integer
        Dim V As Integer
        V = data
        reStr = ""
        ' The array and reStr both run from the lowest bit: 5 gives {1,0,1,0,0,0,0,0} and
        ' "10100000", the same string as the String overload.
        For X = 0 To 7
            If (V And 1) > 0 Then
                B(X) = 1
            Else
                B(X) = 0
            End If
            reStr = reStr & Hex(B(X))
            V = V \ 2
        Next X
        ByteToBits = B
    End Function

    ''' <summary>
    ''' 按byte数组bit位偏移排列转换为Bit数组,BitsIn(0)为最后bti，byte数组的低字节在数组后面，低字节的LSB在最后
    ''' </summary>
    ''' <param name="Bytes">字节数组</param>
    ''' <param name="start">byte数组指定开始转换的偏移位置</param>
    ''' <param name="len">转换长度按字节计算，bit长度=字节长度*8</param>
    Friend Function BytesToBits(ByVal Bytes() As Byte, ByVal start As Integer, ByVal len As Integer) As Byte()
        Dim B() As Byte
        Dim X As Integer
        Dim Y As Integer
        Dim Ll As Integer
        Dim Vb As Integer
        ' Byte X lands in group Ll - X, so the last input byte comes first, and within each group
        ' bit 7 comes first. {&H01, &H80} sets only element 0 (bit 7 of &H80) and element 15 (bit
        ' 0 of &H01), which reads as &H8001 highest bit first.
        ReDim B(len * 8 - 1)
        Ll = len - 1
        For X = 0 To Ll
            Vb = Bytes(start + X)
            For Y = 0 To 7
                If (Vb And 1) > 0 Then
                    B((Ll - X) * 8 + (7 - Y)) = 1
                Else
                    B((Ll - X) * 8 + (7 - Y)) = 0
                End If
                Vb = Vb \ 2
            Next Y
        Next X
        BytesToBits = B
    End Function

    ''' <summary>
    ''' 按byte数组bit位偏移排列转换为Bit数组,支持大小端
    ''' </summary>
    ''' <param name="little2big">True Bits1第一是低字节的的LSB，否则在第一bit是高字节的MSB，默认为False Bits0在bit数组为第一个bit</param>
    ''' <remarks>BitsIn(0)保存Byte第一个字节的最低bit，整字节需要逆向连接2个函数再反转</remarks>
    Friend Function BytesToBits(ByVal Bytes() As Byte, ByVal start As Integer, ByVal len As Integer, ByVal little2big As Boolean) As Byte()
        Dim B(), A() As Byte
        Dim X, Y, Ll, Vb As Integer
        ReDim B(len * 8 - 1)
        Ll = len - 1
        For X = 0 To Ll
            Vb = Bytes(start + X)
            For Y = 0 To 7
                If (Vb And 1) > 0 Then
                    ' Byte X fills elements X*8 to X*8+7, lowest bit first, so {&H01} gives
                    ' {1,0,0,0,0,0,0,0}.
                    B(X * 8 + Y) = 1
                Else
                    B(X * 8 + Y) = 0
                End If
                Vb = Vb \ 2
            Next Y
        Next X
        '大小端反转
        If little2big Then
            ' little2big reverses the whole bit array, so {&H01} becomes {0,0,0,0,0,0,0,1}. The
            ' copy through A is needed because reversing B in place would overwrite bits not yet
            ' read.
            ReDim A(B.Length - 1)
            Ll = len * 8 - 1
            For X = 0 To Ll
                A(X) = B(Ll - X)
            Next X
            For X = 0 To Ll
                B(X) = A(X)
            Next X
        End If
        BytesToBits = B
    End Function

    ''' <summary>
    ''' 将str数据前加00转换为2位16进制
    ''' </summary>
    ''' <param name="str"></param>
    Friend Function AddPre00(ByVal str As String) As String
        Dim u As String
        u = "00"
        ' str may hold at most two characters: "A" gives "0A" and "" gives "00". A longer string
        ' gives Substring a negative length, and it throws.
        AddPre00 = u.Substring(0, 2 - str.Length) + str
    End Function

    ''' <summary>
    ''' 字符串前添加重复字符向后截取原字符串，而不是前面按字符串长度添加重复
    ''' </summary>
    ''' <param name="str">原字符串</param>
    ''' <param name="pre">前重复字符</param>
    ''' <param name="revlen">添加后的字符长度</param>
    Friend Function AddPreString(ByVal str As String, ByVal pre As String, ByVal revlen As Integer) As String
        Dim u As String = ""
        ' u holds revlen copies of pre, and only the first revlen - str.Length characters are
        ' kept. So ("7", "0", 4) gives "0007" and ("7", "ab", 4) gives "aba7". str must not be
        ' longer than revlen.
        For i As Integer = 0 To revlen - 1
            u = u & pre
        Next i
        AddPreString = u.Substring(0, revlen - str.Length) + str
    End Function
    ''' <summary>
    ''' 字符串后添加重复字符向前截取原字符串，而不是后面按字符串长度添加重复
    ''' </summary>
    ''' <param name="str">原字符串</param>
    ''' <param name="suf">后重复字符</param>
    ''' <param name="revlen">添加后的字符长度</param>
    Friend Function AddSufString(ByVal str As String, ByVal suf As String, ByVal revlen As Integer) As String
        Dim u As String = ""
        ' Mirrors AddPreString with the fill on the right: ("7", "0", 4) gives "7000".
        For i As Integer = 0 To revlen - 1
            u = u & suf
        Next i
        AddSufString = str + u.Substring(0, revlen - str.Length)
    End Function

    ''' <summary>
    ''' 生成固定长度的16进制表示的整数，前加0
    ''' </summary>
    ''' <param name="len">生成16进制长度，小于本身HEX长度返回本身HEX</param>
    ''' <param name="val">要处理的整数</param>
    Friend Function AddPre00Long(ByVal len As Integer, ByVal val As Long) As String
        Dim S As String
        Dim I As Integer
        S = Hex(val)
        ' Pads the Hex text with zeros up to len digits, and a longer value is left whole. So (4,
        ' 255) gives "00FF" and (1, 255) gives "FF". A negative Long gives 16 digits of two's
        ' complement.
        For I = 0 To len - S.Length - 1
            S = "0" & S
        Next I
        AddPre00Long = S
    End Function

    ''' <summary>
    ''' 按字节的长度转换为Long
    ''' </summary>
    ''' <param name="leValue">LITTLE-BIG或BIG-LITTLE短格式的数字的字符串，末尾0不处理</param>
    ''' <param name="littlePre"> 是否是小端字节在前面</param>
    Friend Function LBEndianStrToLng(ByVal leValue As String, ByVal littlePre As Boolean) As Long
        Dim L, I As Integer
        Dim D As Long
        ' Performs the same conversion as StringToLong: "0102" gives 513 with littlePre set and
        ' 258 without it.
        L = leValue.Length \ 2
        Dim B(L - 1) As Byte
        D = 0
        For I = 0 To L - 1
            B(I) = CByte("&H" & Mid(leValue, I * 2 + 1, 2))
        Next I
        If littlePre Then
            For I = 0 To L - 1
                D += CLng(B(I) * 256 ^ I)
            Next I
        Else
            For I = 0 To L - 1
                D += CLng(B(I) * 256 ^ (L - I - 1))
            Next I
        End If
        LBEndianStrToLng = D
    End Function

    ''' <summary>
    ''' 将整长整数按十六进制补0翻转为指定长度
    ''' </summary>
    ''' <param name="Len">生成数据的长度</param>
    ''' <param name="sum">计算的数值</param>
    Friend Function HexLongValue(ByVal Len As Integer, ByVal sum As Long) As String
        Dim S As String
        Dim I As Integer
        ' Produces the same result as AddPre00Long.
        S = Hex(sum)
        For I = 0 To Len - S.Length - 1
            S = "0" & S
        Next I
        HexLongValue = S
    End Function

    ''' <summary>
    ''' 将长整数按16进制补0翻转为长度，默认按大端BIG_ENDIAN,末2个高字节在前
    ''' </summary>
    ''' <param name="Len">生成数据的长度</param>
    ''' <param name="sum">计算的数值</param>
    ''' <param name="lbl">低字节在前，小端LITTLE_ENDIAN</param>
    Friend Function HexLongValue(ByVal Len As Integer, ByVal sum As Long, Optional ByVal lbl As Boolean = False) As String
        Dim S As String
        Dim I As Integer
        S = Hex(sum)
        For I = 0 To Len - S.Length - 1
            S = "0" & S
        Next I
        ' The padded text is cut into Len \ 2 two-digit pairs, and their order is reversed. So (8,
        ' &H1234, True) gives "00001234" and then "34120000".
        If lbl = True Then
            Dim L As Integer = Len \ 2 - 1
            Dim B(L) As String
            For i = 0 To L
                B(i) = Mid(S, i * 2 + 1, 2)
            Next
            S = ""
            For i = L To 0 Step -1
                S = S & B(i)
            Next
        End If
        HexLongValue = S
    End Function

    ''' <summary>
    '''  转换byte数组转数字字符串可加分隔符，0转为数字零
    ''' </summary>
    ''' <param name="dat">转换的数组</param>
    ''' <param name="delimiter">各数字之间的分隔符，默认为空</param>
    ''' <param name="addr">对指定位置开始转换</param>
    ''' <param name="length">转换长度，0默认为数组长度</param>
    ''' <param name="littleEndian">转换为小端的字符串，最高位在前，默认false，转换为逆序但正常顺序</param>
    Friend Function ArrByteToStrNum(ByVal dat() As Byte, Optional ByVal delimiter As String = "", Optional ByVal addr As Integer = 0, Optional ByVal length As Integer = 0, Optional ByVal littleEndian As Boolean = False) As String
        ' A length of 0 means the whole array. Each byte becomes its decimal text. littleEndian
        ' True keeps array order and False reverses it, so {1, 2, 3} with "," gives "1,2,3" or
        ' "3,2,1".
        If length = 0 Then length = dat.Length
        Dim d, i As Integer
        d = length - 1
        Dim s(d) As String
        If littleEndian = True Then
            For i = 0 To d
                s(i) = dat(addr + i)
            Next i
        Else
            For i = d To 0 Step -1
                s(d - i) = dat(addr + i)
            Next
        End If
        ArrByteToStrNum = Join(s, delimiter)
    End Function

    ''' <summary>
    '''  转换Int数组转数字字符串可加分隔符，0转为数字零
    ''' </summary>
    ''' <param name="dat">转换的数组</param>
    ''' <param name="delimiter">各数字之间的分隔符，默认为空</param>
    ''' <param name="addr">对指定位置开始转换</param>
    ''' <param name="length">转换长度，0默认为数组长度</param>
    ''' <param name="littleEndian">转换为小端的字符串，最高位在前，默认false，转换为逆序但正常顺序</param>
    Friend Function ArrIntToStrNum(ByVal dat() As Integer, Optional ByVal delimiter As String = "", Optional ByVal deletzero As Boolean = False, Optional ByVal addr As Integer = 0, Optional ByVal length As Integer = 0, Optional ByVal littleEndian As Boolean = False) As String
        If length = 0 Then length = dat.Length
        Dim d, i As Integer
        d = length - 1
        Dim s(d) As String
        If littleEndian = True Then
            For i = 0 To d
                ' With deletzero, a zero is skipped but its slot stays Nothing, which Join renders
                ' as empty, so the delimiters remain. {1, 0, 2} with "," in the default reversed
                ' order gives "2,,1".
                If deletzero And dat(addr + i) = 0 Then Continue For
                s(i) = dat(addr + i)
            Next i
        Else
            For i = d To 0 Step -1
                If deletzero And dat(addr + i) = 0 Then Continue For
                s(d - i) = dat(addr + i)
            Next
        End If
        ArrIntToStrNum = Join(s, delimiter)
    End Function

    ''' <summary>
    ''' 将byte数组根据参数转换为一个有效16进制字符串
    ''' </summary>
    ''' <param name="dat">转换的数组</param>
    ''' <param name="delimiter">各字节串之间的分隔符，默认为空</param>
    ''' <param name="addr">对指定位置开始转换</param>
    ''' <param name="length">转换长度，默认0为数组长度</param>
    ''' <param name="littleEndian">转换为小端的字符串，低字节在前，整字节翻转，bit位不变化，默认false，转换为逆序但正常顺序</param>
    ''' <param name="toLcase">转换为小写的字符，转换默认为大写</param>
    ''' <returns></returns>
    Friend Function ArrByteToStrHex(ByVal dat() As Byte, Optional ByVal delimiter As String = "", Optional ByVal addr As Integer = 0, Optional ByVal length As Integer = 0, Optional ByVal littleEndian As Boolean = False, Optional ByVal toLcase As Boolean = False) As String
        If length = 0 Then length = dat.Length
        Dim d, i As Integer
        d = length - 1
        Dim s(d) As String
        Dim r As String
        ' Follows the same ordering rule as ArrByteToStrNum, with two-digit hex: {&H0A, &HFF}
        ' gives "FF0A" by default and "0AFF" with littleEndian.
        If littleEndian = True Then
            For i = 0 To d
                s(i) = Hex(dat(addr + i))
                If Len(s(i)) = 1 Then s(i) = "0" & s(i)
            Next i
        Else
            For i = d To 0 Step -1
                s(d - i) = Hex(dat(addr + i))
                If Len(s(d - i)) = 1 Then s(d - i) = "0" & s(d - i)
            Next
        End If
        ' Hex already yields upper case. toLcase lowers the joined text, including the delimiter.
        r = UCase(Join(s, delimiter))
        If toLcase Then
            r = LCase(r)
        End If
        ArrByteToStrHex = r
    End Function

    ''' <summary>
    ''' 将byte数组字符串包括0x00
    ''' </summary>
    ''' <param name="dat">转换的数组</param>
    ''' <param name="delimiter">各数字之间的分隔符，默认为空，右对齐，底位在前</param>
    ''' <param name="addr">对指定位置开始转换</param>
    ''' <param name="length">转换长度，默认0为数组长度</param>
    ''' <param name="littleEndian">转换为小端的字符串，底位在前，默认false，转换为逆序但左对齐，底位在前</param>
    Friend Function ArrByteToStrChr(ByVal dat() As Byte, Optional ByVal delimiter As String = "", Optional ByVal addr As Integer = 0, Optional ByVal length As Integer = 0, Optional ByVal littleEndian As Boolean = False) As String
        If length = 0 Then length = dat.Length
        Dim d, i As Integer
        d = length - 1
        Dim s(d) As String
        If littleEndian = True Then
            For i = 0 To d
                ' Chr maps bytes 128 to 255 through the current ANSI code page, and byte 0 becomes
                ' a null character in the result. The order follows the same littleEndian rule as
                ' ArrByteToStrNum.
                s(i) = Chr(dat(addr + i))
            Next i
        Else
            For i = d To 0 Step -1
                s(d - i) = Chr(dat(addr + i))
            Next
        End If
        ArrByteToStrChr = Join(s, delimiter)
    End Function

    ''' <summary>
    ''' 将byte数组转换ascii字符串，到0停止
    ''' </summary>
    ''' <param name="dat">转换的数组</param>
    ''' <param name="delimiter">各字节串之间的分隔符，默认为空</param>
    ''' <param name="addr">对指定位置开始转换，默认为0</param>
    ''' <param name="length">转换长度，默认0为数组长度</param>
    Friend Function ArrByteToStrChrValid(ByVal dat() As Byte, Optional ByVal delimiter As String = "", Optional ByVal addr As Integer = 0, Optional ByVal length As Integer = 0) As String
        If length = 0 Then length = dat.Length
        Dim d, i As Integer
        d = length - 1
        Dim s(d) As String
        For i = 0 To d
            ' At the first zero byte, the array is cut to the characters before it and the loop
            ' ends: {&H41, &H42, 0, &H43} gives "AB". A leading zero leaves an empty array and "".
            ' With no zero, all length bytes are used, always in array order.
            If dat(addr + i) = 0 Then
                ReDim Preserve s(i - 1)
                Exit For
            End If
            s(i) = Chr(dat(addr + i))
        Next i
        ArrByteToStrChrValid = Join(s, delimiter)
    End Function

    ''' <summary>
    ''' 将hex字符串转为byte数组,ArrByteFromStrHex("4040",,1) ='&H40,&40
    ''' </summary>
    ''' <param name="str">一个有效指定的16进制字符串</param>
    ''' <param name="addr">对指定位置开始转换</param>
    ''' <param name="length">转换长度，默认0为数组长度</param>
    ''' <param name="littleEndian">转换为小端的字符串，低字节在前，整字节翻转，bit位不变化，默认false，转换为逆序但正常顺序</param>
    Friend Function ArrByteFromStrHex(ByVal str As String, Optional ByVal delimiter As String = "", Optional ByVal addr As Integer = 0, Optional ByVal length As Integer = 0, Optional ByVal littleEndian As Boolean = False) As Byte()
        Dim L, I As Integer
        Dim S As String
        ' Parses consecutive two-digit pairs the same way as StringToBytes, so "4040" gives {&H40,
        ' &H40}.
        L = str.Length \ 2 - 1
        Dim B(L) As Byte
        For I = 0 To L
            S = Mid(str, I * 2 + 1, 2)
            B(I) = CByte("&H" & S)
        Next I
        ArrByteFromStrHex = B
    End Function

    ''' <summary>
    ''' 生成指定长度填充字符的数组
    ''' </summary>
    ''' <param name="buf">生成的数组，从新生成原数组所有内容丢失</param>
    ''' <param name="size">指定生成数组的长度</param>
    ''' <param name="dat">指定填充的字符，默认0xFF</param>
    Friend Function RepeatArrByte(ByRef buf() As Byte, Optional size As Integer = 0, Optional dat As Byte = &HFF) As Boolean
        ' A size of 0 reuses the current length of buf. The ReDim result is replaced by a fresh
        ' array from Repeat, and because buf is ByRef the caller's variable receives it. The
        ' function always returns True.
        If size = 0 Then size = buf.Length
        ReDim buf(size - 1)
        buf = Linq.Enumerable.ToArray(Linq.Enumerable.Repeat(dat, size))
        Return True
    End Function

    ''' <summary>
    ''' 将byte数组每个值异或0xff
    ''' </summary>
    ''' <param name="ArrByte"></param>
    Friend Function ArrByteToXor(ByVal ArrByte As Byte()) As Byte()
        Dim bw As Byte = &HFF
        Dim arrBh(ArrByte.Length - 1) As Byte
        For i = 0 To ArrByte.Length - 1
            ' Xor with &HFF inverts every bit into a new array, leaving the input untouched: &H0F
            ' gives &HF0.
            arrBh(i) = ArrByte(i) Xor bw
        Next
        Return arrBh
    End Function

    ''' <summary>
    ''' 将byte数组全部赋值为一个指定的值
    ''' </summary>
    ''' <param name="arrByte">要赋值的数组，重新生成包括数组内容都丢失</param>
    ''' <param name="sizeBuf">生成赋值后的数组大小</param>
    ''' <param name="valInit">赋值的初始化值</param>
    Friend Function ArrByteToInit(ByVal arrByte As Byte(), ByVal sizeBuf As Integer, ByVal valInit As Byte) As Byte()
        ' arrByte is ByVal, so the caller's variable still refers to its old array. Only the
        ' returned array, with sizeBuf elements all set to valInit, carries the result.
        ReDim arrByte(sizeBuf - 1)
        arrByte = Linq.Enumerable.ToArray(Linq.Enumerable.Repeat(valInit, sizeBuf))
        ArrByteToInit = arrByte
    End Function

End Module
