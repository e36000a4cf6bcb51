''' <summary>
''' A plain stand-in for the device-programmer host program: it takes one command line, builds a
''' device and options as the host would, and calls the App's ClassApp. It does the host's part and
''' no more.
''' Host.exe OPER [FILE[,FILE...]] [/type:Bin|Hex|S19|Mcs] [/size:HEX[,HEX...]] [/md5] [/sum32]
'''   [/crc32] [/erase:HEX] [/note:TEXT] [/algo:Checksum32|Checksum64] [/lang:English|Chinese]
'''   [/manu:NAME] [/device:NAME] [/noneBuffer]
''' OPER is a RunOper name, or GetImageInfo FILE, or About.
''' </summary>
Module Host
    '@ gDataFileType values of the App for /type
    ReadOnly FileTypes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"Bin", 0}, {"Hex", 6}, {"Mcs", 7}, {"S19", 8}}
    WithEvents App As New UP2013FILE.ClassApp

    Function Main(ByVal args() As String) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Host.exe OPER [FILE[,FILE...]] [/type:Bin|Hex|S19|Mcs] [/size:HEX[,HEX...]] [/md5] [/sum32] [/crc32] [/erase:HEX] [/note:TEXT] [/algo:Checksum32|Checksum64] [/lang:English|Chinese] [/manu:NAME] [/device:NAME] [/noneBuffer]")
            Return 2
        End If
        Dim oper As String = args(0)
        Dim files() As String = {}
        Dim sw As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each a As String In args.Skip(1)
            If a.StartsWith("/") Then
                Dim kv() As String = a.Substring(1).Split({":"c}, 2)
                sw(kv(0)) = If(kv.Length = 2, kv(1), "")
            Else
                files = a.Split(","c).Select(Function(f) If(f = "", "", Path.GetFullPath(f))).ToArray()
            End If
        Next

        '--- 器件
        Dim dev As New gDeviceStructure
        dev.Manu = If(sw.ContainsKey("manu"), sw("manu"), "GENERIC")
        dev.Device = If(sw.ContainsKey("device"), sw("device"), "NOR 1M")
        dev.SizeNor = If(sw.ContainsKey("size"), sw("size").Split(","c).Select(Function(h) CLng("&H" & h)).ToArray(), {&H100000L})
        '--- 操作参数，五个区域 USER..PART
        Dim op As New gOptionStructure
        op.AppName = GetType(UP2013FILE.ClassApp).Assembly.GetName().Name
        op.Language = If(sw.ContainsKey("lang"), sw("lang"), "English")
        op.BufferPath = gcBasePath & "\Buf"
        Directory.CreateDirectory(op.BufferPath)
        op.ChecksumAlgo = If(sw.ContainsKey("algo"), sw("algo"), "Checksum32")
        ReDim op.FileName(4), op.SelectArea(4), op.SelectAreaSize(4), op.ChecksumValue(4)
        For i As Integer = 0 To 4
            op.FileName(i) = If(i < files.Length, files(i), "")
            op.SelectArea(i) = op.FileName(i) <> ""
        Next
        op.NoneBuffer = sw.ContainsKey("noneBuffer")
        App.Opt = op

        Select Case oper
            Case "About"
                For Each s As String In App.GetAppAbout()
                    Console.WriteLine(s)
                Next
                Return 0
            Case "GetImageInfo"
                Dim ver, pij, blockSize As Integer, types = "", manu = "", device = "", note = ""
                Dim sizeAll As Long, sizeArea() As Long = Nothing, area() As Boolean = Nothing
                Dim ok As Boolean = App.GetImageInfo(files(0), ver, pij, types, manu, device, sizeAll, blockSize, sizeArea, area, note)
                Console.WriteLine("Result: " & ok.ToString)
                If Not ok Then Return 1
                Console.WriteLine("Ver: " & ver & vbLf & "PartImageProject: " & pij & vbLf & "Types: " & types & vbLf & "Manu: " & manu & vbLf &
                                  "Device: " & device & vbLf & "SizeAll: " & Hex(sizeAll) & vbLf & "BlockSize: " & Hex(blockSize) & vbLf & "Note: " & note)
                For i As Integer = 0 To sizeArea.Length - 1
                    Console.WriteLine("Area " & i & ": " & Hex(sizeArea(i)))
                Next
                Return 0
        End Select

        Dim checkNote As String = ""
        If App.CheckApp(dev, op, checkNote) <> 0 Then
            Console.WriteLine("The App refuses this device: " & checkNote)
            Return 1
        End If
        App.OpenFileType = If(sw.ContainsKey("type"), FileTypes(sw("type")), 0)
        App.IsCalcFileMd5 = sw.ContainsKey("md5")
        App.IsCalcFileSum32 = sw.ContainsKey("sum32")
        App.IsCalcFileCrc32 = sw.ContainsKey("crc32")
        If sw.ContainsKey("erase") Then App.BufferEraseValue = CByte("&H" & sw("erase"))
        If sw.ContainsKey("note") Then App.DataNote = sw("note")

        Dim result As Boolean = App.RunOper(oper, dev, op)
        Console.WriteLine("Result: " & result.ToString)
        For Each v As String In If(op.ChecksumValue, {})
            If v <> "" Then Console.WriteLine("Checksum " & v)
        Next
        Return If(result, 0, 1)
    End Function

    '--- 每个报告的 Info 字段
    Sub App_ReportApp(ByVal rep As String) Handles App.ReportApp
        Dim f() As String = Split(rep, "//")
        If f.Length > 4 AndAlso f(4).Trim() <> "" Then Console.WriteLine(f(4))
    End Sub
End Module
