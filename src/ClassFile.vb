' Maintains one buffer file per device area (buffer<N>.buf under mOpt.BufferPath), each with a
' .par block list. It creates and clears these files, loads them from binary, Intel HEX or S19
' input, copies them out to data files, and computes byte sums, MD5 and CRC values. Long
' operations clear mCancel, poll it between blocks, and report through mRep, which Report turns
' into one delimited string for the ReportFile event. Dev and Opt must be set first: they supply
' sizes, paths and selections, and setting Opt allocates the report arrays. OpenFile chains an FFh
' clear, a format import and an optional MES checksum comparison.
Imports System.IO
Imports System.Security.Cryptography
Imports UP2013Module

''' <summary>
''' Progress state (mRep) and the cancel flag belong to each instance, so setting Cancel on one
''' instance does not stop work running on another instance. The area names in gAreaName and the
''' language setting come from imported modules and are shared.
''' </summary>
Friend Class ClassFile
    Private mPartType As Integer = &HC0 '操作对象编码()
    ''' <summary>
    ''' 16,777,216 bytes (16 MiB). CheckDiskFreeSpace demands this much free space beyond the file
    ''' size. OpenFile_BinToBin uses it as the source stream's buffer size. SaveFileNormal uses it
    ''' as the block size when copying a whole buffer.
    ''' </summary>
    Private mMaxBlockSize As Integer = 16777216 '数据读取缓冲()
    '-----文件属性---------------------------------------
    Private mOpenFileType As ModuleOption.gDataFileType '录入文件类型
    ''' <summary>
    ''' OpenFile picks the import routine from this value. HexFormat and S19Format have their own
    ''' converters, McsFormat is refused, and every other value is read as raw binary.
    ''' </summary>
    Friend WriteOnly Property OpenFileType() As ModuleOption.gDataFileType
        Set(ByVal configValue As ModuleOption.gDataFileType)
            mOpenFileType = configValue
        End Set
    End Property
    Private mIsCalcFileMd5 As Boolean = False  '计算文件MD5
    ''' <summary>
    ''' When set, SaveFile hashes each data file it writes, and the open routines hash the source
    ''' file. When clear, SaveFile writes 'None-Calc' into the note text in place of a digest.
    ''' </summary>
    Friend WriteOnly Property IsCalcFileMd5() As Boolean
        Set(ByVal configValue As Boolean)
            mIsCalcFileMd5 = configValue
        End Set
    End Property
    Private mIsCalcFileSum32 As Boolean = False  '计算文件Checksum32
    ''' <summary>
    ''' When set, the open routines report the 32-bit byte sum of the source file, computed by
    ''' CalcFileChecksum and formatted as eight hex digits.
    ''' </summary>
    Friend WriteOnly Property IsCalcFileSum32() As Boolean
        Set(ByVal configValue As Boolean)
            mIsCalcFileSum32 = configValue
        End Set
    End Property
    Private mIsCalcFileCrc32 As Boolean = False  '计算文件Crc32
    ''' <summary>
    ''' When set, the open routines read the whole source file into memory and report CalcCrc32 of
    ''' it as eight hex digits.
    ''' </summary>
    Friend WriteOnly Property IsCalcFileCrc32() As Boolean
        Set(ByVal configValue As Boolean)
            mIsCalcFileCrc32 = configValue
        End Set
    End Property
    '-----IMAGE--
    Private clsImg As New UP2013Module.ClassImage '构建IMAGE类
    '---报告数据------------------------
    Public Event ReportFile(ByVal rep As String) '报告文件报告
    '---------------------------------
    Private mDev As ModuleDLL.gDeviceStructure
    ''' <summary>
    ''' The device is also pushed into clsImg, so image decoding uses the same data. mDev.SizeNor
    ''' holds one byte length per area, and every buffer routine here takes its area count and
    ''' buffer sizes from it.
    ''' </summary>
    Friend Property Dev() As ModuleDLL.gDeviceStructure
        Get
            Return mDev
        End Get
        Set(ByVal configValue As ModuleDLL.gDeviceStructure)
            clsImg.Dev = configValue
            mDev = configValue
            mPartType = &HC0 '新建文件判断是否是FiX
        End Set
    End Property
    '-----操作参数------------------------
    Private mOpt As ModuleDLL.gOptionStructure
    ''' <summary>
    ''' InitReport gives mRep.Res and mRep.Tip 16 slots each, and Report indexes slots 0 to 7 of
    ''' both. Opt must therefore be assigned before any reporting method runs.
    ''' </summary>
    Friend Property Opt() As ModuleDLL.gOptionStructure
        Get
            Return mOpt
        End Get
        Set(ByVal configValue As ModuleDLL.gOptionStructure)
            clsImg.Opt = configValue
            mOpt = configValue
            ' The language is copied into a module-wide setting, so the change reaches every other
            ' user of ModuleOption, not only this instance.
            ModuleOption.gLanguage = mOpt.Language
            InitReport()
        End Set
    End Property

    '-----取消操作
    Private mCancel As Boolean
    ''' <summary>
    ''' Long loops poll mCancel between blocks. Most operations clear it when they start, so only a
    ''' Cancel set while such an operation runs stops it.
    ''' </summary>
    Friend WriteOnly Property Cancel() As Boolean
        Set(ByVal configValue As Boolean)
            mCancel = configValue
        End Set
    End Property
    '------缓冲区空白填充值-------------
    Private mBufferEraseValue As Byte = &HFF
    ''' <summary>
    ''' This byte fills buffer space beyond the loaded data in OpenFile_BinToBin and OpenFileNormal,
    ''' and it is the fill ClearBuffer writes. ClearBuffer skips its fill pass entirely when the
    ''' value is 0.
    ''' </summary>
    Friend WriteOnly Property BufferEraseValue() As Byte
        Set(ByVal configValue As Byte)
            mBufferEraseValue = configValue
        End Set
    End Property
    '------数据文件注释-------------
    Private mDataNote As String
    ''' <summary>
    ''' SaveFile puts this note at the top of its .txt file; an empty note is replaced by the saving
    ''' message.
    ''' </summary>
    Friend WriteOnly Property DataNote() As String
        Set(ByVal configValue As String)
            mDataNote = configValue
        End Set
    End Property
    '----------------------------------------
    Private mRep As ModuleDLL.gReportStructure '报告结构
    '-----PART-----------------------------------------
    Private mPart() As Integer
    Private mPartLen As Integer = 6
    Private mPartCount As Integer = 1
    '-----REPORT-----------------------------------------------------------------
    Private Sub Report()
        ' Report serialises mRep into one string: AppId, Oper, the eight Res values plus ResAll,
        ' the eight Tip values, Info, Log, Color as an integer, Prog, ProgText, Times with two
        ' decimals, and Ts. Fields are separated by '//'. ReportFile is raised with that string,
        ' and the transient fields are then reset.
        Dim resstr As String = ""
        Dim tipstr As String = ""
        Dim s As String
        ' Entries 0 to 6 get a trailing '++' and entry 7 is appended separately, so each list has
        ' no trailing separator. The Res list is then followed by '++' and ResAll, and the Tip
        ' list by '//'.
        For i As Integer = 0 To 6
            resstr = resstr & mRep.Res(i).ToString & "++"
            tipstr = tipstr & mRep.Tip(i) & "++"
        Next
        resstr = resstr & mRep.Res(7).ToString
        tipstr = tipstr & mRep.Tip(7)
        '---防止质量软件加壳时出现漏洞
        If mRep.Prog > 100 Then mRep.Prog = 100
        ' Prog is clamped to 0..100 before sending, so callers may store raw percentages computed
        ' with CInt without range checks.
        If mRep.Prog < 0 Then mRep.Prog = 0
        '----------------------------
        s = mRep.AppId & "//" & mRep.Oper & "//" & resstr & "++" &
            mRep.ResAll.ToString & "//" & tipstr & "//" & mRep.Info & "//" & mRep.Log & "//" &
            CInt(mRep.Color) & "//" & mRep.Prog & "//" & mRep.ProgText & "//" &
            Format(mRep.Times, "#0.00") & "//" & mRep.Ts
        RaiseEvent ReportFile(s)
        '--REP默认值------------------
        mRep.Oper = "Nornal"
        mRep.Color = ModuleDLL.gColor.Green
        mRep.Info = ""
        mRep.Log = ""
        mRep.TipAll = ""
        mRep.ProgText = ""
        For i As Integer = 0 To 7
            mRep.Res(i) = ModuleDLL.gRes.None
            mRep.Tip(i) = ""
        Next
    End Sub
    ''' <summary>
    ''' Allocates 16 Res and Tip slots (Report uses the first 8) and zeroes every report field,
    ''' including Prog, Times and Ts, which Report itself never resets.
    ''' </summary>
    Friend Sub InitReport()
        mRep.Oper = "Nornal"
        ReDim mRep.Res(15)
        ReDim mRep.Tip(15)
        For i As Integer = 0 To 15
            mRep.Res(i) = ModuleDLL.gRes.None
            mRep.Tip(i) = ""
        Next
        mRep.ResAll = ModuleDLL.gRes.None
        mRep.TipAll = ""
        mRep.Info = ""
        mRep.Log = ""
        mRep.Prog = 0
        mRep.ProgText = ""
        mRep.Times = 0
        mRep.Ts = ""
    End Sub
    '---------------------------------
    Private Sub ReportCancel()
        ' Marks the run cancelled and, if no progress was recorded yet, puts the bar at 50. The
        ' cancel text goes into both ProgText and Info, and a single Report sends them.
        mRep.ResAll = ModuleDLL.gRes.Cnl
        If mRep.Prog = 0 Then mRep.Prog = 50
        mRep.ProgText = "    " & Lang("用户取消", "Cancelled")
        mRep.Info = "    " & Lang("用户取消", "User Cancelled.")
        Report()
    End Sub
    ''' <summary>
    ''' Sends two reports. The first resets progress to 0, sets status Wait and green colour; the
    ''' second carries the info line stamped with the current time. The 10 ms sleeps space the
    ''' events out. With an empty info, only the first report is sent.
    ''' </summary>
    Private Sub ReportStart(ByVal progText As String, ByVal info As String)
        mRep.Oper = "Nornal"
        mRep.ResAll = ModuleDLL.gRes.Wait
        mRep.Prog = 0
        mRep.ProgText = progText
        mRep.Color = ModuleDLL.gColor.Green
        mRep.TipAll = ""
        mRep.Log = ""
        Report()
        System.Threading.Thread.Sleep(10)
        If info <> "" Then
            mRep.Info = info & "   (" & Now.ToString & ")"
            Report()
            System.Threading.Thread.Sleep(10)
        End If
    End Sub
    ''' <summary>
    ''' Opens a sub-step. With both texts it reports a green, time-stamped line; with only info, a
    ''' line on a red background; with neither, an empty info line. ResAll and Res(0) become
    ''' ResUnit, and Report clears Res(0) again after sending.
    ''' </summary>
    Private Sub ReportOnceStart(Optional ByVal progText As String = "", Optional ByVal info As String = "")
        mRep.Oper = "Nornal"
        mRep.ResAll = ModuleDLL.gRes.ResUnit
        mRep.Res(0) = ModuleDLL.gRes.ResUnit
        mRep.Prog = 0
        If progText <> "" And info <> "" Then
            mRep.ProgText = progText
            mRep.Info = info & "   (" & Now.ToString & ")"
            mRep.Color = ModuleDLL.gColor.Green
        ElseIf info <> "" Then
            mRep.Info = "    " & info
            mRep.Color = ModuleDLL.gColor.RedBg
        Else
            mRep.Info = ""
        End If
        Report()
    End Sub
    ''' <summary>
    ''' Closes a sub-step at 100 percent with status Wait. A non-empty info is shown on a red
    ''' background; otherwise only the state change is sent.
    ''' </summary>
    Private Sub ReportOnceEnd(Optional ByVal info As String = "")
        mRep.ResAll = ModuleDLL.gRes.Wait
        mRep.Prog = 100
        If info <> "" Then
            mRep.Info = "    " & info
            mRep.Color = ModuleDLL.gColor.RedBg
        End If
        Report()
    End Sub
    ''' <summary>
    ''' Sends a report only when the percentage changes, so calling this once per block costs one
    ''' event per distinct percent rather than one per block.
    ''' </summary>
    Friend Sub ReportProg(ByVal prog As Integer)
        If prog <> mRep.Prog Then
            mRep.Prog = prog
            Report()
        End If
    End Sub
    '---------------------------------
    Private Sub ReportAlarm(ByVal info As String, Optional ByVal colr As ModuleDLL.gColor = ModuleDLL.gColor.RedBg)
        ' Info lines are indented by four spaces. The default colour is the red background, and a
        ' 10 ms sleep follows each alarm.
        mRep.Info = "    " & info
        mRep.Color = colr
        Report()
        System.Threading.Thread.Sleep(10)
    End Sub
    ''' <summary>
    ''' Emits only when the upper-cased application directory contains one fixed folder path;
    ''' anywhere else the call is silent.
    ''' </summary>
    Friend Sub ReportAlarmSdk(ByVal info As String)
        If InStr(UCase(My.Application.Info.DirectoryPath), "E:\UP848PRO\VB\BIN") > 0 Then
            ReportAlarm("SDK: " & info & "  (" & Now.ToString & ")")
        End If
    End Sub
    '---------------------------------
    Private Sub ReportCaution(ByVal info As String)
        ' Same as ReportAlarm, but uses the caution colour and has no sleep.
        mRep.Info = "    " & info
        mRep.Color = ModuleDLL.gColor.CaurionD
        Report()
    End Sub
    '---------------------------------
    Private Sub ReportSuccess(ByVal progtext As String, ByVal info As String)
        ' Appends the elapsed time from mRep.Times, so callers set Times before calling. Example:
        ' Times 3.456 produces ', Elapsed Time 3.46s.'. Status becomes Wait at 100 percent, and
        ' the blue colour marks success.
        mRep.ResAll = ModuleDLL.gRes.Wait
        mRep.Prog = 100
        mRep.ProgText = progtext
        mRep.Info = "    " & info & Lang(", 耗时 ", ", Elapsed Time ") & Format(mRep.Times, "#0.00") & "s."
        mRep.Color = ModuleDLL.gColor.BlueD
        mRep.TipAll = ""
        mRep.Log = ""
        Report()
    End Sub
    '------------------------------------------------------------------
    Private Sub ReportError(ByVal progtext As String, ByVal info As String)
        ' Sends the error twice: first with ResAll Undo and the message copied into Log, then with
        ' ResAll Cnl. Report clears Info, Log and colour after the first send, so only the first
        ' report carries the text. If progress was 0, the bar shows 75.
        mRep.ResAll = ModuleDLL.gRes.Undo
        If mRep.Prog = 0 Then mRep.Prog = 75
        mRep.ProgText = progtext
        mRep.Info = "    " & info & "   (" & Now.ToString & ")"
        mRep.Color = ModuleDLL.gColor.CaurionD
        mRep.TipAll = ""
        mRep.Log = mRep.Info
        Report()
        mRep.ResAll = ModuleDLL.gRes.Cnl
        Report()
    End Sub
    ''' <summary>
    ''' 判断待写文件可用磁盘空间
    ''' </summary>
    ''' <param name="openFile">待写文件</param>
    ''' <param name="openFileSize">待写文件大小</param>
    ''' <param name="savePath">保存目录/PC端存放文件的目录</param>
    ''' <param name="savePathDriveSize">目录驱动器可用空间大小</param>
    ''' <returns>是否可用</returns>
    Friend Function CheckDiskFreeSpace(ByVal openFile As String, ByRef openFileSize As Long, ByVal savePath As String, ByRef savePathDriveSize As Long) As Boolean
        ' The drive is found by comparing the upper-cased root of savePath with each drive name.
        ' When no drive matches, the function returns True and leaves both ByRef values unchanged.
        ' The file size is read before the loop, so a missing openFile lands in the exception
        ' path.
        Try
            Dim chkdrives() As DriveInfo = DriveInfo.GetDrives()

            Dim drvname As String = UCase(System.IO.Path.GetPathRoot(savePath))
            Dim filesize As Long = My.Computer.FileSystem.GetFileInfo(openFile).Length

            For i As Integer = 0 To chkdrives.Length - 1
                If drvname = UCase(chkdrives(i).Name) Then
                    savePathDriveSize = chkdrives(i).TotalFreeSpace
                    openFileSize = filesize
                    ' Requires room for the file plus mMaxBlockSize. For a 100 MiB file the drive
                    ' needs 116 MiB free, so 110 MiB free returns False with both ByRef values
                    ' already filled in.
                    If savePathDriveSize < filesize + mMaxBlockSize Then Return False
                    Return True
                End If
            Next
            Return True
        Catch ex As Exception
            ReportAlarm("System Error: " & ex.ToString)
            ' Any exception is reported and then treated as enough space.
            Return True
        End Try
    End Function

    '==============================================================================<><>
    '                 FILE->BUFFER  FILE->BUFFER  FILE->BUFFER  FILE->BUFFER
    '==============================================================================<><>
    '--- 新建当前缓冲区 -------------------------------------------
    '--- fillArea 填充缓冲区 --------------------------------------
    Private Function FillArea(ByVal fw As FileStream, ByVal blockSize As Integer, ByVal bufferSize As Long,
             ByVal startAddr As Long, ByVal endAddr As Long, ByVal fillByte As Integer, ByRef checkSum As Long) As Boolean
        ' Writes fillByte over startAddr..endAddr in blockSize steps from one pre-filled array,
        ' shrinking only the final write. It returns False as soon as mCancel is seen, leaving the
        ' rest of the range unwritten.
        Dim bufArr(blockSize - 1) As Byte
        ' progOld starts at 0 (Nothing for Integer), so a first block at 0 percent sends no
        ' report.
        Dim prog As Integer, progOld As Integer = Nothing
        For i As Integer = 0 To bufArr.Length - 1
            bufArr(i) = CByte(fillByte)
        Next
        ' checkSum is computed arithmetically, not from the written data. Example: 10,000,000
        ' bytes of FFh give 2,550,000,000.
        checkSum = (endAddr - startAddr + 1) * fillByte
        For addrWrite As Long = startAddr To endAddr Step blockSize
            If mCancel = True Then Return False
            ' Example: with endAddr 9,999,999 and 8,388,608-byte blocks, the loop writes 8,388,608
            ' bytes at 0, then 1,611,392 bytes at 8,388,608.
            If addrWrite + blockSize > endAddr Then
                blockSize = endAddr - addrWrite + 1
            End If
            fw.Seek(addrWrite, 0)
            fw.Write(bufArr, 0, blockSize)
            '--- 计算进度条(暂时)
            prog = CInt(addrWrite * 100 / bufferSize)
            ' Progress is the block start relative to bufferSize: 8,388,608 out of 10,000,000
            ' reports 84. The last block's start is below bufferSize, so the bar does not reach
            ' 100 here.
            If prog <> progOld Then
                progOld = prog
                mRep.Prog = prog
                Report()
            End If
        Next
        Return True
    End Function

    '------------------------
    '--- 新建当前镜像大小缓冲
    '------------------------
    Friend Function CreateBuffer() As Boolean
        ' For each area in mDev.SizeNor, truncates buffer<i>.buf and sets it to the area's size,
        ' discarding earlier data; .par files are not touched. A SetLength failure is reported as
        ' a disk-space error, shown in a message box, and the remaining areas are skipped.
        Try
            '-----kaishichaoshi
            ReportOnceStart(Lang("创建缓冲区", "Creat buffer"), Lang("创建缓冲区……", "Creating buffer.") & "   (" & Now.ToString & ")")
            mCancel = False
            Dim startTime As Single = My.Computer.Clock.TickCount
            Dim fwbuffer As System.IO.FileStream
            Dim fbn As String = ""
            Dim alarm As String = ""
            '-----------
            Dim bufferSize(UBound(mDev.SizeNor)) As Long
            For i As Integer = 0 To UBound(mDev.SizeNor)
                ' When gAreaName lists more areas than SizeNor has entries, the last area is sized
                ' like area 0 instead of from its own entry. ClearBuffer applies the same rule.
                If gAreaName.Length > mDev.SizeNor.Length And i = UBound(mDev.SizeNor) Then
                    bufferSize(i) = mDev.SizeNor(0)
                Else
                    bufferSize(i) = mDev.SizeNor(i)
                End If
                fbn = mOpt.BufferPath & "\" & "buffer" & i.ToString & ".buf"
                fwbuffer = New FileStream(fbn, FileMode.OpenOrCreate, FileAccess.Write)
                Try
                    ' Truncating to 0 first drops all old contents, so no byte of a previous
                    ' buffer survives the resize to the new length.
                    fwbuffer.SetLength(0)
                    fwbuffer.SetLength(bufferSize(i))
                Catch ex As Exception
                    fwbuffer.Flush()
                    fwbuffer.Close()
                    alarm = Lang("创建错误在缓冲区 ", "Creatr error in BUFFER") & gAreaName(i) & ". [EF102] " & vbCrLf &
                            Lang("检测到当前磁盘空间不足！ " & vbCrLf & "请先确认磁盘空间大于 ", "There is insufficient space on the disk." & vbCrLf &
                            "Please confirm the disk space is greater than ") & bufferSize(i) & " Bytes.  "
                    ReportError(Lang("创建错误", "Creat Error"), alarm)
                    MsgBox(alarm, MsgBoxStyle.Exclamation, "Exclamation: [EF101]")
                    Return False
                End Try

                fwbuffer.Flush()
                fwbuffer.Close()
                ' Cancel is checked only between areas, after the current area has been fully
                ' sized.
                If mCancel Then
                    ReportCancel()
                    Return False
                End If
            Next
            ' TickCount counts milliseconds, so dividing by 1000 gives the seconds that
            ' ReportSuccess prints.
            mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
            ReportSuccess(Lang("创建成功", "Creat success"), Lang("已创建缓冲区成功", "Creat buffer success"))
            Return True
        Catch ex As Exception
            ReportAlarm("System Error: " & ex.ToString)
            Return False
        End Try
    End Function

    '------------------------
    '--- 清空当前缓冲
    '------------------------
    Friend Function ClearBuffer() As Boolean
        ' Recreates each area's buffer file at its device size, writes the erase value through it,
        ' resets its .par to the header-only form and marks the area selected. Unlike
        ' CreateBuffer, it deletes the old file before creating the new one.
        Dim checkSum As Long
        ReportOnceStart(Lang("清空缓冲区", "Clearing"), Lang("清空缓冲区...", "Clear buffer for empty.") & "   (" & Now.ToString & ")")
        mCancel = False
        Dim startTime As Single = My.Computer.Clock.TickCount
        Dim fwbuf As System.IO.FileStream
        Dim alarm As String = ""
        Dim bufferSize(UBound(mDev.SizeNor)) As Long
        Dim fbn As String = mOpt.BufferPath & "\" & "buffer0.buf"
        For i As Integer = 0 To UBound(mDev.SizeNor)
            ' The .par reset comes before the data changes, so a failure or cancel part way
            ' through leaves header-only .par files. CalcPar rejects those, and SaveFileNormal
            ' then falls back to copying the whole buffer.
            Call CreateNewPar(i)
            fbn = mOpt.BufferPath & "\" & "buffer" & i.ToString & ".buf"
            If System.IO.File.Exists(fbn) Then System.IO.File.Delete(fbn)
            If gAreaName.Length > mDev.SizeNor.Length And i = UBound(mDev.SizeNor) Then
                bufferSize(i) = mDev.SizeNor(0)
            Else
                bufferSize(i) = mDev.SizeNor(i)
            End If
            fwbuf = New FileStream(fbn, FileMode.OpenOrCreate, FileAccess.Write)
            Try
                fwbuf.SetLength(0)
                fwbuf.SetLength(bufferSize(i))
            Catch ex As Exception
                fwbuf.Flush()
                fwbuf.Close()
                ReportAlarm("System Error: " & ex.ToString)
                alarm = Lang("清空错误在缓冲区 ", "Clear error in BUFFER") & gAreaName(i) & ". [EF102] " & vbCrLf &
                    Lang("检测到当前磁盘空间不足！ " & vbCrLf & "请先确认磁盘空间大于 ", "There is insufficient space on the disk." & vbCrLf &
                    "Please confirm the disk space is greater than ") & bufferSize(i) & " Bytes.  "
                ReportError(Lang("清空错误", "Clear Error"), alarm)
                Return False
            End Try
            ' With an erase value of 0 no fill pass runs, and the area keeps whatever SetLength
            ' left in the extended file.
            If mBufferEraseValue > 0 Then
                ' The FillArea result is not checked here. A cancel inside it is still caught by
                ' the mCancel test after the stream is closed.
                FillArea(fwbuf, 8388608, bufferSize(i), 0, bufferSize(i) - 1, mBufferEraseValue, checkSum)
            End If
            fwbuf.Flush()
            fwbuf.Close()
            ' Every cleared area is selected, so a following save or checksum covers all areas.
            mOpt.SelectArea(i) = True
            If mCancel Then
                ReportCancel()
                Return False
            End If
        Next
        mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
        ReportSuccess(Lang("清空完成", "Cleared"), Lang("已清空缓冲区[0:" & Hex(bufferSize(0)) & "] 为 " & Hex00(mBufferEraseValue) & "h", "Already cleared buffer to " & Hex00(mBufferEraseValue) & "h for all area."))
        Return True
    End Function

    '------------------------
    '--- save 保存到文件-------
    '------------------------
    Private Function CalcPar(ByVal area As Integer, ByRef parAddr() As Long, ByRef parSize() As Long, ByRef parChecksum() As Long, ByRef areaSize As Long) As Boolean
        Dim fn As String = mOpt.BufferPath & "\" & "buffer" & area.ToString & ".par"
        If Not File.Exists(fn) Then Return False
        Dim parArr() As String = System.IO.File.ReadAllLines(fn)
        If parArr.Length < 2 Then Return False
        ReDim parAddr(parArr.Length - 2)
        ReDim parSize(parArr.Length - 2)
        ReDim parChecksum(parArr.Length - 2)
        areaSize = 0
        Dim parItems() As String
        For i As Integer = 0 To parArr.Length - 2
            parItems = Split(parArr(i + 1), ",")
            ' Example: the line '20000,2,20000,10000,FF0000' yields address 131,072, length 65,536
            ' and sum 16,711,680, which is the sum of a 64 KiB block of FFh. A line with fewer
            ' than five fields raises, and the exception reaches the caller's handler.
            parAddr(i) = CLng("&h" & parItems(0))
            parSize(i) = CLng("&h" & parItems(3))
            areaSize += parSize(i)
            parChecksum(i) = CLng("&h" & parItems(4))
        Next
        Return True
    End Function
    ''' <summary>
    ''' For each selected area whose FileName is set, copies the buffer file to that data file byte
    ''' for byte and can hash the result. Next to the first such file it writes a .txt holding the
    ''' note, the directory, each file name and its MD5 or 'None-Calc'. A missing buffer file aborts
    ''' with a message box.
    ''' </summary>
    Friend Function SaveFile() As Boolean
        ReportStart(Lang("保存文件", "Saving"), Lang("正在保存缓冲区为数据文件……", "Saving BUFFER to data file..."))
        Dim info As String = mDataNote
        If info = "" Then info = Lang("正在保存缓冲区为数据文件……", "Saving BUFFER to data file...")
        info &= vbCrLf
        Dim fn As String = ""
        fn = mOpt.FileName(0)
        '-----
        mCancel = False
        Dim prog As Integer, progOld As Integer = Nothing
        Dim area As Integer
        Dim startTime As Single = My.Computer.Clock.TickCount
        mOpt.ProjectName = ""
        mOpt.ImageName = ""
        '-----开始对所有可用分区进行写入动作
        Dim fwSave As FileStream = Nothing
        Dim fsbuffer As FileStream = Nothing
        Try
            Dim lenToSave As Long
            Dim fbn As String
            Dim addrBuffer As Long
            Dim blockSize As Integer
            Dim bufferArr() As Byte
            ' area is still 0 at this point, so the reported directory is always that of
            ' FileName(0), even when area 0 is not selected.
            Dim f As String = My.Computer.FileSystem.GetFileInfo(mOpt.FileName(area)).DirectoryName
            If Right(f, 1) <> "\" Then f &= "\"
            ReportAlarm(Lang("导出目录: ", "Directory: ") & f)
            info &= Lang("文件目录: ", "Directory: ") & f & vbCrLf
            Dim txtfn As String = ""
            For area = 0 To UBound(mDev.SizeNor)
                If mOpt.SelectArea(area) = False Then Continue For
                If mOpt.FileName(area) = "" Then Continue For
                ' The note file's name comes from the first area that passes both checks, with the
                ' extension replaced by .txt.
                If txtfn = "" Then txtfn = System.IO.Path.GetDirectoryName(mOpt.FileName(area)) & "\" & System.IO.Path.GetFileNameWithoutExtension(mOpt.FileName(area)) & ".txt"
                '-----缓冲区
                fbn = mOpt.BufferPath & "\" & "buffer" & area.ToString & ".buf"
                If Not File.Exists(fbn) Then
                    f = Lang("缓冲区 " & gAreaName(area) & " 文件不存在！ 请重新操作...", "The " & gAreaName(area) & " buffer file not exists. Please re-save buffer.")
                    ReportError(Lang("操作错误", "Save Error"), f)
                    MsgBox(f, MsgBoxStyle.Exclamation, "Save Exclamation")
                    Return False
                End If
                lenToSave = My.Computer.FileSystem.GetFileInfo(fbn).Length
                ' Block size is a hundredth of the buffer, capped at 8 MiB. A 4 MiB buffer copies
                ' in 41,943-byte blocks; buffers from 838,860,800 bytes upward use 8,388,608. The
                ' size is recomputed for each area, so shrinking the last block does not carry
                ' over to the next.
                blockSize = CInt(lenToSave / 100)
                If blockSize > 8388608 Then blockSize = 8388608
                ReDim bufferArr(blockSize - 1)
                ReportAlarm(Lang("数据文件: " & System.IO.Path.GetFileName(mOpt.FileName(area)) & Lang(", 大小: ", ", Size: ") & lenToSave & " 字节",
                                 "Data file: " & System.IO.Path.GetFileName(mOpt.FileName(area)) & ", size: " & lenToSave & " bytes"))
                info &= gAreaName(area) & " File: " & System.IO.Path.GetFileName(mOpt.FileName(area)) & ", "
                ' The target is opened with a stream buffer equal to the block size, truncated,
                ' and presized to the buffer length before any data is copied.
                fwSave = New FileStream(mOpt.FileName(area), FileMode.OpenOrCreate, FileAccess.Write, FileShare.Write, blockSize)
                fwSave.SetLength(0)
                fwSave.SetLength(lenToSave)
                fwSave.Flush()
                fsbuffer = New FileStream(fbn, FileMode.Open, FileAccess.Read) 'FF
                Dim sumMd5 As String
                For addrBuffer = 0 To lenToSave - 1 Step blockSize
                    ' Only the final block shrinks, to lenToSave - addrBuffer, so the last write
                    ' ends exactly at the buffer length.
                    If (addrBuffer + blockSize) < lenToSave Then
                    Else
                        blockSize = lenToSave - addrBuffer
                    End If
                    fsbuffer.Seek(addrBuffer, 0)
                    fsbuffer.Read(bufferArr, 0, blockSize)
                    fwSave.Seek(addrBuffer, 0)
                    fwSave.Write(bufferArr, 0, blockSize)

                    ' On cancel both streams are closed, and the partly copied target stays at its
                    ' presized length.
                    If mCancel Then
                        fsbuffer.Close()
                        fwSave.Flush()
                        fwSave.Close()
                        ReportCancel()
                        Return False
                    End If

                    prog = CInt(addrBuffer * 100 / lenToSave)
                    If prog <> progOld Then
                        progOld = prog
                        mRep.Prog = prog
                        Report()
                    End If
                Next
                fsbuffer.Close()
                fwSave.Flush()
                fwSave.Close()
                '-----
                sumMd5 = ""
                ' Hashing runs on the finished target file after its stream is closed, so the
                ' digest covers what was actually written to disk.
                If mIsCalcFileMd5 Then
                    If ReportCalcFileMd5(mOpt.FileName(area), sumMd5) = False Then
                        ReportError(Lang("保存文件错误", "Save file error"), Lang("保存缓冲区数据到文件时操作失败！", "Save file error.") & "  " & area.ToString)
                        Return False
                    End If
                Else
                    sumMd5 = "None-Calc"
                End If
                info &= "MD5: " & sumMd5 & vbCrLf
            Next
            '-----
            If info <> "" Then
                My.Computer.FileSystem.WriteAllText(txtfn, info, False)
            Else
                If File.Exists(txtfn) Then File.Delete(txtfn)
            End If
            '------
            mRep.Prog = 100
            Report()
            If mIsCalcFileMd5 = False Then
                ReportAlarm(Lang("用户选择不计算文件 MD5", "User has not checked [Calc File MD5]."))
            End If
            '------
            mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
            ReportSuccess(Lang("保存文件成功", "Saved"), Lang("    保存缓冲区到文件成功", "Save BUFFER success"))
            Return True
        Catch ex As Exception
            If fsbuffer IsNot Nothing Then fsbuffer.Close()
            If fwSave IsNot Nothing Then fwSave.Close()
            ReportAlarm("System Error: " & ex.ToString)
            Return False
        End Try
    End Function

    '------------------------
    '--- SaveFileNormal保存到文件(先获取BUFFER中的PAR"最后一次","有效数据")
    '------------------------
    Friend Function SaveFileNormal(ByVal note As String) As Boolean
        ' Saves areas 0 to 3 from their buffer files. When the area's .par lists blocks, only
        ' those blocks are copied, each to the same offset in the target; otherwise the whole
        ' buffer is copied in 16 MiB blocks. Empty buffers are skipped and deselected, and the
        ' caller's note becomes a .txt beside the first selected file.
        Dim prog As Integer, progOld As Integer = Nothing
        Dim areaSize As Long
        Dim fwSave As FileStream = Nothing
        Dim fsbuffer As FileStream = Nothing
        Try
            '----------------------------
            ReportStart(Lang("保存文件", "Saving"), Lang("正在保存缓冲区为数据文件……", "Saving BUFFER to data file..."))
            '-----获取目录
            Dim f As String = ""
            ' The reported directory comes from the last selected area in 0..3.
            For area As Integer = 0 To 3
                If mOpt.SelectArea(area) Then f = mOpt.FileName(area)
            Next
            ReportAlarm(Lang("文件所在目录: ", "Saved to: ") & System.IO.Path.GetDirectoryName(f))
            '-----初始化
            mCancel = False
            Dim startTime As Single = My.Computer.Clock.TickCount
            Dim fbn As String = ""
            Dim blockSize As Integer = mMaxBlockSize
            Dim blockArr(blockSize - 1) As Byte
            Dim txtfn As String = ""
            '-----开始对所有可用分区进行写入动作
            Dim lenBuffer As Long
            Dim addrBuffer As Long

            For area As Integer = 0 To 3
                If mOpt.SelectArea(area) = False Then Continue For
                If mOpt.FileName(area) = "" Then Continue For
                If txtfn = "" Then txtfn = System.IO.Path.GetDirectoryName(mOpt.FileName(area)) & "\" & System.IO.Path.GetFileNameWithoutExtension(mOpt.FileName(area)) & ".txt"
                '-----缓冲区
                fbn = mOpt.BufferPath & "\" & "buffer" & area.ToString & ".buf"
                lenBuffer = My.Computer.FileSystem.GetFileInfo(fbn).Length
                If lenBuffer = 0 Then
                    ReportAlarm(Lang("缓冲区 " & gAreaName(area) & " 没有数据, 忽略保存", "BUFFER " & gAreaName(area) & " no data, ignore save"))
                    mOpt.SelectArea(area) = False
                    Continue For
                End If
                fsbuffer = New FileStream(fbn, FileMode.Open, FileAccess.Read)
                fwSave = New FileStream(mOpt.FileName(area), FileMode.OpenOrCreate, FileAccess.Write)
                ' The target is truncated but not presized. Writing a block at its own offset
                ' extends the file up to the end of that block.
                fwSave.SetLength(0)
                Dim parAddr(0) As Long
                Dim parSize(0) As Long, parChecksum(0) As Long
                ' The one-element arrays only satisfy the ByRef parameters; CalcPar replaces them
                ' with one entry per listed block.
                If CalcPar(area, parAddr, parSize, parChecksum, areaSize) Then
                    For j As Integer = 0 To parAddr.Length - 1
                        ' A cancel here truncates and deletes the partly written target, whereas
                        ' SaveFile leaves its target in place.
                        If mCancel = True Then
                            fsbuffer.Close()
                            fwSave.SetLength(0)
                            fwSave.Close()
                            System.IO.File.Delete(mOpt.FileName(area))
                            ReportCancel()
                            Return False
                        End If
                        fsbuffer.Seek(parAddr(j), 0)
                        ' Each block gets a fresh array of exactly its listed length, so blocks of
                        ' different sizes from different .par writers copy correctly.
                        ReDim blockArr(CInt(parSize(j)) - 1)
                        fsbuffer.Read(blockArr, 0, CInt(parSize(j)))
                        fwSave.Seek(parAddr(j), 0)
                        fwSave.Write(blockArr, 0, CInt(parSize(j)))
                        ' Progress is the block's start address over the summed block lengths.
                        ' When the blocks cover the buffer contiguously from 0, this is the
                        ' ordinary percentage.
                        prog = CInt(parAddr(j) * 100 / areaSize)
                        If prog <> progOld Then
                            progOld = prog
                            mRep.Prog = prog
                            Report()
                        End If
                        Report()
                    Next
                Else
                    ' Fallback copy in mMaxBlockSize blocks. Example: a 41,943,040-byte buffer
                    ' copies as 16,777,216, 16,777,216 and 8,388,608 bytes, and the array shrinks
                    ' for the last one.
                    For addrBuffer = 0 To lenBuffer - 1 Step blockSize
                        If (addrBuffer + blockSize) < lenBuffer Then
                        Else
                            blockSize = lenBuffer - addrBuffer
                            ReDim blockArr(blockSize - 1)
                        End If
                        If mCancel = True Then
                            fsbuffer.Close()
                            fwSave.SetLength(0)
                            fwSave.Close()
                            System.IO.File.Delete(mOpt.FileName(area))
                            ReportCancel()
                            Return False
                        End If
                        fsbuffer.Seek(addrBuffer, 0)
                        fsbuffer.Read(blockArr, 0, blockSize)
                        fwSave.Seek(addrBuffer, 0)
                        fwSave.Write(blockArr, 0, blockSize)
                        prog = CInt(addrBuffer * 100 / lenBuffer)
                        If prog <> progOld Then
                            progOld = prog
                            mRep.Prog = prog
                            Report()
                        End If
                    Next
                End If
                fsbuffer.Close()
                fwSave.Close()
            Next
            ' The caller's note replaces any earlier .txt content in full.
            My.Computer.FileSystem.WriteAllText(txtfn, note, False)
            mRep.Prog = 100
            Report()
            Dim s As String = ""
            ' The saved list names every area still selected in 0..3. Areas skipped for an empty
            ' buffer were deselected above and drop out. The final two characters, ', ', are
            ' trimmed.
            For area As Integer = 0 To 3
                If mOpt.SelectArea(area) Then s = s & gAreaName(area) & ", "
            Next
            ReportAlarm(Lang("    已保存缓冲区: ", "   Saved buffer: ") & Microsoft.VisualBasic.Left(s, s.Length - 2))
            mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
            ReportSuccess(Lang("保存文件成功", "Saved"), Lang("    保存缓冲区到文件成功", "Save BUFFER success"))
            Return True
        Catch ex As Exception
            If fsbuffer IsNot Nothing Then fsbuffer.Close()
            If fwSave IsNot Nothing Then fwSave.Close()
            ReportAlarm("System Error: " & ex.ToString)
            Return False
        End Try
    End Function


    '------------------------
    '--- GetImageInfo 获取文件信息
    '------------------------
    '----解编码PART的版本等关键信息
    Friend Function DecodePartVer(ByRef ver As Integer, ByRef pij As Integer, ByRef info As String) As Boolean
        ' Clears the outputs, then asks clsImg to decode with 512-byte records and, if that fails,
        ' retries with 32-byte records. Whichever record size was tried last stays set on clsImg
        ' for the decoding that follows.
        ver = 0
        pij = 0
        info = ""
        clsImg.RecordSize = 512
        If clsImg.DecodePartVer(ver, pij, info) Then Return True
        clsImg.RecordSize = 32
        Return clsImg.DecodePartVer(ver, pij, info)
    End Function
    ''' <summary>
    ''' Opens the image for shared reading and rejects it unless fixed byte values sit at offsets 0,
    ''' 1, 24, 25 and 512 to 514 of its first 1 KiB. The stream is then lent to clsImg for decoding
    ''' and closed before each return shown here.
    ''' </summary>
    Friend Function GetImageInfo(ByVal fn As String, ByRef ver As Integer, ByRef partimageproject As Integer, ByRef types As String,
            ByRef manu As String, ByRef device As String, ByRef sizeall As Long, ByRef blocksize As Integer, ByRef sizeArea() As Long, ByRef area() As Boolean, ByRef Note As String) As Boolean
        Dim br As New IO.FileStream(fn, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Dim preByte(1023) As Byte
        br.Seek(0, IO.SeekOrigin.Begin)
        br.Read(preByte, 0, preByte.Length)
        If preByte(0) = 0 And preByte(1) = 1 And preByte(24) = 3 And preByte(25) = 0 And
            preByte(512) = 2 And preByte(513) = 0 And preByte(514) = 1 Then
        Else
            br.Close()
            Return False
        End If
        clsImg.ImgFs = br
        Dim ok As Boolean = False
        ok = clsImg.DecodePartInit()
        Dim pij As Integer
        Dim infoVer As String = ""
        ' A version decode failure writes the decoded values into Note, so the caller can display
        ' them, and returns False.
        If Not DecodePartVer(ver, pij, infoVer) Then
            Note = Lang("格式错误(EDP01)! 请打开有效文件.", " format error. Please open a valid format file.") & vbCrLf &
                   "(" & ver.ToString & ", " & pij.ToString & ", " & infoVer & ")"
            br.Close()
            Return False
        End If
        clsImg.ImgAddress = 0
        If Not clsImg.GetImageInfo Then
            br.Close()
            Return False
        End If
        ver = clsImg.Ver
        partimageproject = clsImg.PartImageProject
        types = clsImg.Types
        manu = clsImg.Manu
        device = clsImg.Device
        sizeall = clsImg.SizeAll
        blocksize = clsImg.BlockSize
        Note = clsImg.Note
        '-----
        ReDim sizeArea(4)
        ' Both output arrays get five slots (0 to 4), but only 0 to 3 are filled. A sizeArea entry
        ' whose part string cannot be decoded stays 0.
        Dim reads As String = ""
        For i As Integer = 0 To 3 'area报备数量可能有问题
            clsImg.ImgAddress = 0
            ' Part strings 32 to 35 hold the four area sizes as hex text. ImgAddress is reset to 0
            ' before each lookup, so every lookup starts at the image start.
            If clsImg.DecodePartString(32 + i, reads) Then
                sizeArea(i) = CLng("&h" & reads)
            End If
        Next
        '-----
        ReDim area(4)
        For i As Integer = 0 To 3
            ' Areas 0 to 3 are always reported present, whatever their decoded sizes; slot 4 stays
            ' False.
            area(i) = True
        Next
        br.Close()
        Return True
    End Function

    '===========================================================
    '                    Calc Checksum
    '==========================-CalcCheckSum()==================================
    Private Function HexCheckSum(ByVal area As Integer, ByVal sum As Long) As String
        ' Formats a sum with the area name in front. For CHECKSUM32 the hex text is padded to 8
        ' digits or cut to its last 8; otherwise it is padded to 16 digits and split into two
        ' groups of 8. Example: 4,886,718,345 (123456789h) gives '23456789' or '00000001 23456789'
        ' after the name.
        Dim i As Integer
        Dim s As String = gAreaName(area)
        Dim h As String = Hex(sum)
        If UCase(mOpt.ChecksumAlgo) = "CHECKSUM32" Then
            If h.Length < 8 Then
                For i = 0 To (7 - h.Length)
                    h = "0" & h
                Next
            Else
                h = Right(h, 8)
            End If
        Else
            For i = 0 To (15 - h.Length)
                h = "0" & h
            Next
            h = Mid(h, 1, 8) & " " & Mid(h, 9, 8)
        End If
        Return s & ": " & h
    End Function
    ''' <summary>
    ''' Same formatting as the overload above, without the area name.
    ''' </summary>
    Private Function HexCheckSum(ByVal sum As Long) As String
        Dim s As String = Hex(sum)
        If UCase(mOpt.ChecksumAlgo) = "CHECKSUM32" Then
            If s.Length < 8 Then
                For i As Integer = 0 To (7 - s.Length)
                    s = "0" & s
                Next
            Else
                s = Right(s, 8)
            End If
        Else
            For i As Integer = 0 To (15 - s.Length)
                s = "0" & s
            Next
            s = Mid(s, 1, 8) & " " & Mid(s, 9, 8)
        End If
        Return s
    End Function

    ''' <summary>
    ''' Same as CalcCheckSum.
    ''' </summary>
    Friend Function CalcBufferCheckSum() As Boolean
        Return CalcCheckSum()
    End Function
    ''' <summary>
    ''' Gives ChecksumValue one empty entry per area, then runs the whole-buffer byte sum when the
    ''' algorithm is CHECKSUM32 or CHECKSUM64, in any case. Any other algorithm name returns False
    ''' right after the clear, with no report.
    ''' </summary>
    Friend Function CalcCheckSum() As Boolean
        Try
            ReDim mOpt.ChecksumValue(UBound(mDev.SizeNor))
            For area As Integer = 0 To UBound(mDev.SizeNor)
                mOpt.ChecksumValue(area) = ""
            Next
            Select Case UCase(mOpt.ChecksumAlgo)
                Case "CHECKSUM32", "CHECKSUM64"
                    Return CalcCheckSum3264()
            End Select
        Catch ex As Exception
            ReportAlarm("System Error: " & ex.ToString)
            Return False
        End Try
    End Function

    '--- 计算校验码（Checksum32/Checksum64
    Private Function CalcCheckSum3264() As Boolean
        ' For each selected area, sums every byte of its buffer file, stores the formatted sum in
        ' ChecksumValue, and rewrites its .par with a header holding the total plus one line per
        ' block. All .par files are reset first, so unselected areas end up with header-only
        ' files.
        Dim progOld As Integer = Nothing '进度 'Prog Value++++++
        Dim areaLen As Long
        Dim blockCount As Integer
        Try
            '-----
            ReportStart(Lang("计算校验码", "Calculating"), Lang("正在计算校验码 ", "Calc BUFFER checksum ") & "(" & mOpt.ChecksumAlgo & ")...")
            mCancel = False
            Dim startTime As Single = My.Computer.Clock.TickCount
            Dim buffer As FileStream
            Dim bufferLen As Long
            Dim fn As String, alarm As String
            Dim prog As Integer
            Dim addr As Long, sum64 As Long, fillSum64 As Long
            Dim j As Integer, area As Integer
            Dim parstr(0) As String
            '------
            For area = 0 To UBound(mDev.SizeNor)
                Call CreateNewPar(area)
            Next
            For area = 0 To UBound(mDev.SizeNor)
                mOpt.ChecksumValue(area) = ""
                If mOpt.SelectArea(area) = False Then Continue For
                fn = mOpt.BufferPath & "\" & "buffer" & area.ToString & ".buf"
                If Not System.IO.File.Exists(fn) Then
                    alarm = Lang("计算校验码错误在缓冲区 ", "Calc error in BUFFER") & gAreaName(area) & ". [EF103] " & vbCrLf & Lang("检测到该缓冲区文件不存在！ " & vbCrLf & "请重新正确操作... ", "Calculate checksum error in buffer " & gAreaName(area) & ". [EF103] " & vbCrLf & "Please operate correctly again... ")
                    ReportError(Lang("计算错误", "Calc Error"), alarm)
                    MsgBox(alarm, MsgBoxStyle.Exclamation, "Exclamation: [EF103]")
                    Return False
                End If
                buffer = New IO.FileStream(fn, FileMode.Open, FileAccess.Read)
                bufferLen = buffer.Length
                ' The block length is a hundredth of the file, capped at 4 MiB; at 50 bytes or
                ' fewer, CInt rounds it to 0 and the whole file becomes one block. Example:
                ' 1,048,576 bytes give 10,486-byte blocks, which means 99 full blocks and a last
                ' block of 10,462 bytes.
                Dim blockSize As Integer = CInt(bufferLen / 100)
                If blockSize > 4194304 Then blockSize = 4194304
                If blockSize <= 0 Then blockSize = bufferLen
                Dim blockArr(blockSize - 1) As Byte
                fillSum64 = 0
                sum64 = 0
                blockCount = 0
                ReDim parstr(0)
                For addr = 0 To bufferLen - 1 Step blockSize
                    buffer.Seek(addr, 0)
                    ' The last block is trimmed before the read, so both the sum and the .par line
                    ' cover only real bytes.
                    If addr + blockSize > bufferLen Then blockSize = bufferLen - addr '算最后一个块文件长度
                    buffer.Read(blockArr, 0, blockSize)
                    fillSum64 = 0
                    For j = 0 To blockSize - 1
                        fillSum64 += blockArr(j)
                    Next
                    sum64 += fillSum64
                    areaLen += blockSize
                    blockCount += 1
                    '-----------
                    ReDim Preserve parstr(blockCount)
                    ' Each .par line here holds the address three times, then the length and the
                    ' block sum, all in hex. CalcPar reads fields 0, 3 and 4.
                    parstr(blockCount) = Hex(addr) & "," & Hex(addr) & "," & Hex(addr) & "," & Hex(blockSize) & "," & Hex(fillSum64)
                    '-----------Prog Value++++++
                    prog = CInt(((addr) * 100 / (bufferLen)))
                    If prog <> progOld Then '进度 'Prog Value++++++
                        progOld = prog '进度 'Prog Value++++++
                        mRep.Prog = prog '进度 'Prog Value++++++
                        Report() '进度 'Prog Value++++++
                    End If
                    If mCancel Then
                        ReportCancel()
                        buffer.Close()
                        Return False
                    End If
                Next
                buffer.Close()
                ' ReportSuccess runs once per area, each time with the time elapsed since the
                ' whole operation began.
                mOpt.ChecksumValue(area) = HexCheckSum(area, sum64)
                parstr(0) = mDev.Manu & "," & mDev.Device & ",CalcChecksum,0," & Hex(sum64)
                System.IO.File.WriteAllLines(mOpt.BufferPath & "\" & "buffer" & area.ToString & ".par", parstr)
                mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
                ReportSuccess(Lang("计算成功", "Calc Success"), Lang("   计算校验码成功", "Calculate CheckSum success") & mOpt.ChecksumValue(area))
            Next
            Return True
        Catch ex As Exception
            ReportAlarm("System Error: " & ex.ToString)
            Return False
        End Try
    End Function

    '--- 计算校验码（Checksum32/Checksum64 按BLOCK
    Private Function CalcCheckSum3264Block() As Boolean
        ' Variant that checks each selected buffer's length against the expected size before
        ' summing, and uses fixed 65,536-byte blocks (512 in the other branch). Field 1 of each
        ' .par line is the block index. The .par reset, the timer restart and the ChecksumValue
        ' clear happen per area, not once up front.
        Dim progOld As Integer = Nothing '进度 'Prog Value++++++
        Try
            '-----
            ReportStart(Lang("计算校验码", "Calculating"), Lang("正在计算校验码 ", "Calc BUFFER checksum ") & "(" & mOpt.ChecksumAlgo & ")...")
            mCancel = False
            Dim startTime As Single = My.Computer.Clock.TickCount
            Dim buffer As FileStream
            Dim bufferLen As Long, areaLen As Long
            Dim fn As String, err As String
            Dim prog As Integer
            Dim addr As Long
            Dim lenBlock As Integer
            Dim sumEach As Long, sumArea As Long, lenEnabl As Long, lenFF As Long, lenDisbl As Long
            Dim blockArr() As Byte
            Dim j As Integer, blockIndex As Integer, area As Integer
            Dim parstr(0) As String
            For area = 0 To UBound(mDev.SizeNor)
                startTime = My.Computer.Clock.TickCount
                Call CreateNewPar(area)
                mOpt.ChecksumValue(area) = ""
                If mOpt.SelectArea(area) = False Then Continue For
                fn = mOpt.BufferPath & "\" & "buffer" & area.ToString & ".buf"
                If Not System.IO.File.Exists(fn) Then
                    err = Lang("计算校验码错误在缓冲区 ", "Calc error in BUFFER") & gAreaName(area) & ". [EF103] " & vbCrLf &
                         Lang("检测到该缓冲区文件不存在！ " & vbCrLf & "请重新正确操作... ", "Calculate checksum error in buffer " & gAreaName(area) & ". [EF103] " & vbCrLf & "Please operate correctly again... ")
                    ReportError(Lang("计算错误", "Calc Error"), err)
                    MsgBox(err, MsgBoxStyle.Exclamation, "Exclamation: [EF103]")
                    Return False
                End If
                buffer = New IO.FileStream(fn, FileMode.Open, FileAccess.Read)
                bufferLen = buffer.Length
                ' The 512-byte branch is taken only when gAreaName has more names than SizeNor has
                ' sizes and the area index equals SizeNor.Length.
                If gAreaName.Length > mDev.SizeNor.Length And area = mDev.SizeNor.Length Then
                    areaLen = 512
                    lenBlock = 512
                Else
                    areaLen = mDev.SizeNor(area)
                    lenBlock = 65536
                End If

                ReDim blockArr(lenBlock - 1)
                ' A length mismatch is reported with EF104 and a message box, and stops the whole
                ' run, leaving later areas unprocessed.
                If bufferLen <> areaLen Then
                    err = Lang("检测到缓冲区 " & gAreaName(area) & " 容量与器件容量不匹配. [EF104] " & vbCrLf &
                            "请重新正确操作... ",
                            "The buffer " & gAreaName(area) & " capacity none match the device size " & areaLen.ToString & " Bytes. " &
                            "[EF104] " & vbCrLf & "Please operate correctly again... ")
                    ReportError(Lang("计算错误", "Calc Error"), err)
                    MsgBox(err, MsgBoxStyle.Exclamation, "Exclamation: [EF104]")
                    buffer.Close()
                    Return False
                End If
                '-----Vaild check  Invaild blocks Blank blocks
                sumArea = 0 : lenEnabl = 0 : lenFF = 0 : lenDisbl = 0
                blockIndex = 0
                '-----------
                ReDim Preserve parstr(blockIndex)
                For addr = 0 To areaLen - 1 Step lenBlock
                    If (addr + lenBlock) > areaLen Then
                        lenBlock = areaLen - addr
                        ReDim blockArr(lenBlock - 1)
                    End If
                    buffer.Seek(addr, 0)
                    buffer.Read(blockArr, 0, lenBlock)
                    sumEach = 0
                    For j = 0 To lenBlock - 1
                        sumEach = sumEach + blockArr(j)
                    Next
                    sumArea += sumEach
                    ' Bytes are never negative, so a sum of lenBlock*255 means every byte is FFh
                    ' and a sum of 0 means every byte is 00h. Example: a full 65,536-byte block of
                    ' FFh sums to 16,711,680. Both branches write the same .par line; only the
                    ' length counters differ.
                    If sumEach = (lenBlock * 255) Then
                        lenFF += lenBlock
                        blockIndex += 1
                        '-----------
                        ReDim Preserve parstr(blockIndex)
                        ' Field 1 is the block index: with 65,536-byte blocks, address 30000h
                        ' gives 3.
                        parstr(blockIndex) = Hex(addr) & "," & Hex(addr \ lenBlock) & "," & Hex(addr) & "," & Hex(lenBlock) & "," & Hex(sumEach)
                    Else
                        If sumEach = 0 Then
                            lenDisbl += lenBlock
                        Else
                            lenEnabl += lenBlock
                        End If
                        blockIndex += 1
                        '-----------
                        ReDim Preserve parstr(blockIndex)
                        parstr(blockIndex) = Hex(addr) & "," & Hex(addr \ lenBlock) & "," & Hex(addr) & "," & Hex(lenBlock) & "," & Hex(sumEach)
                    End If
                    '-----------Prog Value++++++
                    prog = CInt(((addr) * 100 / (areaLen)))
                    If prog <> progOld Then '进度 'Prog Value++++++
                        progOld = prog '进度 'Prog Value++++++
                        mRep.Prog = prog '进度 'Prog Value++++++
                        Report() '进度 'Prog Value++++++
                    End If
                    If mCancel Then
                        ReportCancel()
                        buffer.Close()
                        Return False
                    End If
                Next
                buffer.Close()
                mOpt.ChecksumValue(area) = HexCheckSum(area, sumArea)
                parstr(0) = mDev.Manu & "," & mDev.Device & ",CalcChecksum,0," & Hex(sumArea)
                System.IO.File.WriteAllLines(mOpt.BufferPath & "\" & "buffer" & area.ToString & ".par", parstr)
                mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
                ReportSuccess(Lang("计算成功", "Calc Success"), Lang("计算校验码成功 ", "Calculate CheckSum success") & mOpt.ChecksumValue(area))
            Next
            Return True
        Catch ex As Exception
            ReportAlarm("System Error: " & ex.ToString)
            Return False
        End Try
    End Function

    '==============================================================================<><>
    '                 OPEN FILE  OPEN FILE  OPEN FILE  OPEN FILE  OPEN FILE
    '==============================================================================<><>
    '------------------------
    '--- 打开镜像文件
    '------------------------
    Friend Function OpenFile(Optional ByVal noneBuffer As Boolean = False) As Boolean
        ' Rebuilds every area's buffer file at its device size filled with FFh, then imports
        ' according to OpenFileType. When the import succeeds, the result is checked against the
        ' MES checksum.
        Dim result As Boolean
        Dim startTime As Single = My.Computer.Clock.TickCount
        ReportStart(Lang("清空缓冲区", "Clear buffer"), Lang("正在清空缓冲区为全FFh……", "Clear buffer.") & "   (V3.5.07.30.a)")
        mCancel = False
        '---------------
        Dim fwbuf As System.IO.FileStream
        Dim bufferfn As String
        ' Sizes come straight from SizeNor, without the last-area substitution that CreateBuffer
        ' and ClearBuffer apply.
        Dim buffersize(mDev.SizeNor.Length - 1) As Long
        Dim checkSum As Long
        For i As Integer = 0 To mDev.SizeNor.Length - 1
            buffersize(i) = mDev.SizeNor(i)
        Next
        For area As Integer = 0 To mDev.SizeNor.Length - 1
            '-----缓冲区
            bufferfn = mOpt.BufferPath & "\" & "buffer" & area.ToString & ".buf"
            fwbuf = New FileStream(bufferfn, FileMode.OpenOrCreate, FileAccess.Write)
            fwbuf.SetLength(0)
            ' This fill always writes FFh, not mBufferEraseValue, and reports progress through
            ' FillArea.
            If Not FillArea(fwbuf, 8388608, buffersize(area), 0, buffersize(area) - 1, 255, checkSum) Then
                fwbuf.Flush()
                fwbuf.Close()
                Return False
            End If
            fwbuf.Flush()
            fwbuf.Close()
        Next
        mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
        ReportSuccess(Lang("清空成功", "Clear success"), Lang("   清空缓冲区成功", "   Clear buffer success") & Lang(", 耗时 ", ", Elapsed Time ") & Format(mRep.Times, "#0.00") & "s.")
        '------
        Select Case mOpenFileType
            ' Only the HEX converter relies on the FFh fill. The binary import truncates and
            ' rewrites area 0, and the S19 import replaces the whole file.
            Case ModuleOption.gDataFileType.HexFormat
                result = OpenFile_HexToBin()
            Case ModuleOption.gDataFileType.McsFormat
                ReportAlarm(Lang("暂不支持导入MCS格式文件。请联系经销商...", "Not support load mcs format file, pls contact manu..."))
                result = False
            Case ModuleOption.gDataFileType.S19Format
                result = OpenFile_S19ToBin()
            Case Else
                result = OpenFile_BinToBin()
        End Select
        If result = True Then
            ' No precomputed value is passed, so when the MES check is active it always computes a
            ' buffer sum itself.
            result = VerifyMeschecksum32("", False)
        End If
        Return result
    End Function

    '-------------------------------------------------------
    '----常规文件处理(计算分段长度)
    '-------------------------------------------------------
    Private Function CalcBlockSizeNor(ByVal wr As Boolean, ByVal ce As Integer) As Integer
        ' Picks a block length from the area size. Areas up to 131,072 bytes use one block, areas
        ' up to 1 MiB use an eighth, and larger areas use the cap (32 KiB for writes, 1 MiB for
        ' reads); the result is then clamped to 512..cap. Read examples: 64 KiB gives 65,536, 1
        ' MiB gives 131,072, 8 MiB gives 1,048,576. For writing, a 1 MiB area is clamped to
        ' 32,768.
        Dim blockSize As Long, maxSize As Long
        If wr Then
            maxSize = 32768
        Else
            maxSize = 1048576
        End If
        If mDev.SizeNor(ce) <= 131072 Then
            blockSize = mDev.SizeNor(ce)
        ElseIf mDev.SizeNor(ce) <= 1048576 Then
            blockSize = mDev.SizeNor(ce) \ 8
        Else
            blockSize = maxSize
        End If
        If blockSize < 512 Then blockSize = 512
        If blockSize > maxSize Then blockSize = maxSize
        Return CInt(blockSize)
    End Function

    '------------------------------------------------------
    '------常规切割数据导入到缓冲
    '------------------------------------------------------
    Private Function OpenFile_BinToBin() As Boolean
        ' Loads FileName(0) into buffer0.buf. The buffer is truncated and presized to area 0's
        ' size, the file is copied block by block, and the rest is padded with mBufferEraseValue.
        ' The .par gets one line per written block plus a header holding the buffer sum.
        mCancel = False
        Dim ok As Boolean = True
        Dim startTime As Single = My.Computer.Clock.TickCount

        '----------开始打开文件
        ReportStart(Lang("打开文件", "Load file"), Lang("正在打开文件导入数据到缓冲区…", "Loading Data File to BUFFER."))
        ReportProg(0)
        Dim filter As String = ""
        Dim fpSave As String = ""
        fpSave = mOpt.FileName(0)
        ReportAlarm(Lang("从目录导入: ", "Load from: ") & System.IO.Path.GetDirectoryName(fpSave))

        Dim fbr As FileStream = Nothing                         'FILE READER
        Dim fbw As FileStream = Nothing                         'BUFFER WRITER
        Try
            Dim startTime2 As Single = My.Computer.Clock.TickCount
            '-----
            mOpt.ProjectName = ""
            mOpt.ImageName = ""
            ' ChecksumValue is resized to five empty slots without Preserve, which drops the
            ' values of every other area.
            ReDim mOpt.ChecksumValue(4)
            Dim readlen As Long                                 'READ LEN
            Dim sizeSave As Long
            Dim blockSize As Integer
            Dim blockRead As Integer
            Dim writed As Boolean                               '完成写入
            Dim readAddr As Long                                '待读取地址
            Dim addrFill As Long                                '已有效数据写入长度
            Dim sumBlock As Long                                '块校验和
            Dim sumBuffer As Long                               '缓冲区校验和
            Dim addrFile As Long                                '文件索引
            Dim lenWritten As Long                              '已写长度
            Dim readArr() As Byte
            Dim readEraseArr() As Byte                          '擦除数据
            Dim iii As Integer
            Dim area As Integer = 0
            '------------
            Call CreateNewPar(area)
            ' A sum of 0 is shown until the real buffer sum is known at the end.
            mOpt.ChecksumValue(area) = HexCheckSum(area, 0)
            Dim bufferPath As String = mOpt.BufferPath & "\" & "buffer" & area.ToString & ".buf"
            fbw = New FileStream(bufferPath, FileMode.OpenOrCreate, FileAccess.Write)
            fbw.SetLength(0)
            startTime = My.Computer.Clock.TickCount
            sizeSave = mDev.SizeNor(area)
            '----计算分段长度
            blockSize = CalcBlockSizeNor(False, area)
            ' An area smaller than the computed block size is handled as a single block.
            If sizeSave < blockSize Then blockSize = sizeSave
            ReDim readArr(blockSize - 1)
            ReDim readEraseArr(blockSize - 1)
            Dim parstr() As String
            Dim ii As Integer
            For iii = 0 To blockSize - 1
                readEraseArr(iii) = mBufferEraseValue
            Next
            ' blockRead equals blockSize for every full block; only the block that crosses the end
            ' of the file lowers it.
            blockRead = blockSize
            '-----
            fbr = New FileStream(mOpt.FileName(area), FileMode.Open, FileAccess.Read, FileShare.Read, mMaxBlockSize)
            ' The source is opened for shared reading with a 16 MiB stream buffer; only its first
            ' readlen bytes are used.
            readlen = fbr.Length
            ' Example: a 3 MiB file for a 2 MiB area loads only its first 2 MiB. readlen is cut to
            ' the area size, so the block that reaches the area end also ends the loop.
            If readlen > sizeSave Then '文件大于缓冲
                ReportAlarm(Lang("数据文件: " & mOpt.FileName(area) & Lang(", 大小: ", ", Size: ") & readlen & " 字节, 大于缓冲区！截取前面载入...",
                                 "Data file: " & mOpt.FileName(area) & ", size: " & readlen & " bytes, larger than BUFFER Size! Will load only the data that matches BUFFER size..."))
                readlen = sizeSave
            ElseIf readlen = sizeSave Then '
                ReportAlarm(Lang("数据文件: " & mOpt.FileName(area) & Lang(", 大小: ", ", Size: ") & readlen & Lang(" 字节, 等于缓冲区，载入所有数据...", " Bytes, Equal to BUFFER! Will load all data."),
                                 "Data file: " & mOpt.FileName(area) & ", size: " & readlen & " bytes, equivalent to BUFFER. Will loading all data...."))
            Else
                ReportAlarm(Lang("数据文件: " & mOpt.FileName(area) & Lang(", 大小: ", ", Size: ") & readlen & " 字节, 小于缓冲区！后面补齐0x" & Hex00(mBufferEraseValue) & "...",
                                 "Data file: " & mOpt.FileName(area) & ", size: " & readlen & " bytes, Less than BUFFER！The area behind of BUFFER will be filled with 0x" & Hex00(mBufferEraseValue) & "..."))
            End If

            '------
            fbw.SetLength(0)
            fbw.SetLength(sizeSave)
            lenWritten = 0 : sumBuffer = 0
            writed = False : addrFill = readlen
            ReDim parstr(0)
            ii = 0
            For readAddr = 0 To sizeSave - 1 Step blockSize
                ' Example: a 1 MiB area reads in 131,072-byte blocks. With a 200,000-byte file,
                ' block 0 is read whole. Block 1 reads 68,928 bytes, pads 62,144 erase bytes, sets
                ' addrFill to 262,144 and ends the loop.
                If (readAddr + blockSize) > readlen Then 'size>readlen 数据填充
                    blockRead = readlen - readAddr
                    ' addrFill marks where the padding loop starts: the end of the last file block,
                    ' not the file length.
                    addrFill = readAddr + blockSize
                    writed = True
                ElseIf (readAddr + blockSize) = readlen Then
                    ' A file that ends exactly on a block boundary needs no padding inside the
                    ' loop. addrFill then keeps the file length, and the padding loop after this
                    ' one fills from there.
                    writed = True
                End If
                fbr.Seek(readAddr, 0)
                fbr.Read(readArr, 0, blockRead)
                ' The array is already blockSize long, so the Preserve keeps it unchanged; only
                ' the tail beyond blockRead is overwritten with erase bytes.
                If blockRead < blockSize Then '最后一块 且长度小于写缓
                    ReDim Preserve readArr(blockSize - 1)
                    System.Array.Copy(readEraseArr, 0, readArr, blockRead, blockSize - blockRead)
                End If
                fbw.Seek(readAddr, 0)
                ' Whole blocks are always written, so no stale bytes from the previous block
                ' remain in the tail of the last one.
                fbw.Write(readArr, 0, blockSize)
                lenWritten = lenWritten + blockSize '已写入缓冲区数据长度
                '-----计算校验值
                sumBlock = 0
                For iii = 0 To blockSize - 1
                    sumBlock = sumBlock + readArr(iii)
                Next
                ' sumBuffer covers file bytes and padding, so the buffer checksum depends on
                ' mBufferEraseValue.
                sumBuffer = sumBuffer + sumBlock '计算缓冲区校验和
                addrFile = readAddr '记录状态计算
                ii += 1
                ReDim Preserve parstr(ii)
                ' Each .par line holds the address, the address again in field 1, the address, the
                ' length and the block sum, all in hex. The header line is filled in after the
                ' loops, once the total is known.
                parstr(ii) = Hex(readAddr) & "," & Hex(addrFile) & "," & Hex(readAddr) & "," & Hex(blockSize) & "," & Hex(sumBlock)
                '-----Prog Value++++++
                ReportProg(CInt(readAddr * 100 / sizeSave))
                If mCancel = True Then
                    fbr.Close()
                    fbw.Flush()
                    fbw.Close()
                    ReportCancel()
                    Return False
                End If
                If writed Then Exit For
            Next
            ' Continuing the example, 262,144 to 1,048,575 is filled in six erase blocks. With
            ' FFh, the padding adds 848,576 * 255 = 216,386,880 to sumBuffer.
            If addrFill < sizeSave Then
                ' Padding continues with the read loop's blockSize and trims the erase array for
                ' the final piece. The trimmed array is not reused afterwards.
                For readAddr = addrFill To sizeSave - 1 Step blockSize
                    If (readAddr + blockSize) > sizeSave Then
                        blockSize = sizeSave - readAddr
                        ReDim Preserve readEraseArr(blockSize - 1)
                    End If
                    fbw.Seek(readAddr, 0)
                    fbw.Write(readEraseArr, 0, blockSize)
                    '-----计算校验值
                    sumBlock = 0
                    For iii = 0 To blockSize - 1
                        sumBlock = sumBlock + readEraseArr(iii)
                    Next
                    sumBuffer = sumBuffer + sumBlock '计算缓冲区校验和
                    addrFile = readAddr '记录状态计算
                    ii += 1
                    ReDim Preserve parstr(ii)
                    parstr(ii) = Hex(readAddr) & "," & Hex(addrFile) & "," & Hex(readAddr) & "," & Hex(blockSize) & "," & Hex(sumBlock)
                    '-----Prog Value++++++
                    ReportProg(CInt(readAddr * 100 / sizeSave))
                    If mCancel = True Then
                        fbr.Close()
                        fbw.Flush()
                        fbw.Close()
                        ReportCancel()
                        Return False
                    End If
                Next
            End If
            fbr.Close()
            fbw.Flush()
            fbw.Close()
            '======   every area
            Dim blockLenCe As Integer = CInt(readlen)
            If blockLenCe > mDev.SizeNor(0) Then blockLenCe = CInt(mDev.SizeNor(0))
            Dim sv As Integer = 512
            ' SelectAreaSize(0) is the loaded length rounded up to a multiple of 512: 200,000
            ' bytes give 200,192, and 8,192 stays 8,192.
            If (blockLenCe Mod sv) > 0 Then
                mOpt.SelectAreaSize(0) = (blockLenCe \ sv) * sv + sv
            Else
                mOpt.SelectAreaSize(0) = blockLenCe
            End If
            mOpt.ChecksumValue(area) = HexCheckSum(area, sumBuffer)
            ' The header line holds manufacturer, device, the tag OpenFileNor, 0, and the buffer
            ' sum in hex, matching the layout CreateNewPar and the checksum routines use.
            parstr(0) = mDev.Manu & "," & mDev.Device & ",OpenFileNor,0," & Hex(sumBuffer)
            System.IO.File.WriteAllLines(mOpt.BufferPath & "\" & "buffer" & area.ToString & ".par", parstr)
            '=============
            Dim si As String
            Dim sumMd5 As String
            ' With more than one area defined, the source MD5 is computed here regardless of
            ' IsCalcFileMd5, and again further down when that flag is set.
            If UBound(mDev.SizeNor) > 0 Then
                si = ""
                mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
                ReportAlarm(Lang("已导入 " & gAreaName(area) & si & ", 校验码 " & mOpt.ChecksumValue(area), "Already imported " & gAreaName(area) & si & ", Checksum " & mOpt.ChecksumValue(area)))
                Dim fpSaveMd5 As String = mOpt.FileName(area)
                sumMd5 = ""
                If ReportCalcFileMd5(fpSaveMd5, sumMd5) = False Then
                    ReportError(Lang("打开错误", "Open Error"), Lang("打开文件导入数据到缓冲区操作失败！", "Load file error."))
                    Return False
                End If
            Else
                ReportAlarm(Lang("缓冲区校验码 ", "BUFFER Checksum ") & mOpt.ChecksumValue(area))
            End If
            '-----------
            fpSave = mOpt.FileName(0)
            readlen = My.Computer.FileSystem.GetFileInfo(fpSave).Length
            If mIsCalcFileMd5 Or mIsCalcFileSum32 Or mIsCalcFileCrc32 Then
                ReportAlarm(Lang("开始计算文件校验码...", "Calc File Checksum..."))
            Else
                ReportOnceEnd(Lang("计算文件校验码: ", "Calc File Checksum: ") & Lang("用户选择不计算", "User has not checked them."))
            End If
            If mIsCalcFileMd5 = True Then
                Dim fpSaveMd5 As String = fpSave
                sumMd5 = ""
                If ReportCalcFileMd5(fpSaveMd5, sumMd5) = False Then
                    ReportError(Lang("打开错误", "Open Error"), Lang("打开文件导入数据到缓冲区操作失败！", "Load file error."))
                    Return False
                End If
            Else
                ReportOnceEnd(Lang("文件 MD5: ", "File MD5: ") & Lang("用户选择不计算", "User has not checked [MD5]."))
            End If
            If mIsCalcFileSum32 = True Then
                Dim sumVal As String = ""
                If CalcFileChecksum(fpSave, sumVal, , , , False) Then
                    mRep.Info = Lang("文件 Checksum32: ", "File Checksum32: ") & sumVal
                    ReportAlarm(mRep.Info)
                End If
            Else
                ReportOnceEnd(Lang("文件 Checksum32: ", "File Checksum32: ") & Lang("用户选择不计算", "User has not checked [Checksum32]."))
            End If
            If mIsCalcFileCrc32 = True Then
                ReportOnceStart("", "")
                Dim crcVal As Long = 0
                Dim bFileContent(0) As Byte
                ' The CRC reads the whole source file into memory at once. The array is afterwards
                ' replaced by a one-byte array, so the large one is no longer referenced.
                bFileContent = My.Computer.FileSystem.ReadAllBytes(fpSave)
                crcVal = CalcCrc32(bFileContent)
                mRep.Info = Lang("文件 CRC-32: ", "File CRC-32: ") & HexLongValue(8, crcVal)
                ReportAlarm(mRep.Info)
                bFileContent = New Byte(0) {}
                ReportOnceEnd()
            Else
                ReportOnceEnd(Lang("文件 CRC-32: ", "File CRC-32: ") & Lang("用户选择不计算", "User has not checked [CRC-32]."))
            End If
            mOpt.NoneBuffer = False
            '-----
            mRep.Times = (My.Computer.Clock.TickCount - startTime2) / 1000
            mRep.Info = Lang("打开文件成功，文件数据已导入到缓冲区", "Opened file success, the file data has been imported into BUFFER.")
            mRep.Info &= "(0x0-0x" & Hex(blockLenCe - 1) & ")"
            ' The padded range runs from blockLenCe to the area end. Example: a 200,000-byte file
            ' in a 1 MiB area reports the padded range 0x30D40-0xFFFFF.
            If blockLenCe < sizeSave Then mRep.Info &= Lang(", 后面补齐0x", "Fill the rest of BUFFER with 0x") & "FF(0x" & Hex(blockLenCe) & "-0x" & Hex(sizeSave - 1) & ")"
            If (blockLenCe Mod 512) > 0 Then mRep.Info &= ", *0x" & Hex(mOpt.SelectAreaSize(0))
            ReportSuccess(Lang("打开成功", "Load Success"), mRep.Info)
            Return True

        Catch ex As Exception
            If fbr IsNot Nothing Then fbr.Close()
            If fbw IsNot Nothing Then fbw.Close()
            ReportCaution("System Error: " & ex.ToString)
            ReportError(Lang("打开错误", "Open Error"), Lang("打开文件到缓冲区时发生错误", "Open file to BUFFER error") & "[EPF405]!")
            Return False
        End Try
    End Function
    '------------------------------------------------------
    '------HEX文件转换写入到BIN文件
    '------------------------------------------------------
    Friend Function OpenFile_HexToBin() As Boolean
        mCancel = False
        Dim ok As Boolean                                       'OK
        Dim startTime As Single = My.Computer.Clock.TickCount

        '----------开始打开文件
        ReportStart(Lang("打开文件", "Load file"), Lang("正在打开HEX文件导入数据到缓冲区…", "Loading HEX File to BUFFER."))
        ReportProg(0)
        Dim filter As String = ""
        Dim fpSave As String = ""
        fpSave = mOpt.FileName(0)
        ReportAlarm(Lang("从目录导入: ", "Load from: ") & System.IO.Path.GetDirectoryName(fpSave))
        Try
            Dim startTime2 As Single = My.Computer.Clock.TickCount
            '-----
            mOpt.ProjectName = ""
            mOpt.ImageName = ""
            Dim area As Integer = 0
            Dim sizeSave As Long = 0
            Dim sizeBuffer As Integer = CInt(mDev.SizeNor(area))
            Dim bufferPath As String = mOpt.BufferPath & "\" & "buffer0.buf"
            ' Converts into buffer0.buf on top of the FFh fill that OpenFile wrote.
            ok = OpenHexToBin(mOpt.FileName(0), bufferPath, sizeSave)
            If Not ok Then
                ReportError(Lang("打开错误", "Open Error"), Lang("打开文件导入数据到缓冲区操作失败", "Load file error") & "(ESF011)!")
                Return False
            End If
            bufferPath = mOpt.BufferPath & "\" & "buffer1.buf"
            If System.IO.File.Exists(bufferPath) Then
                System.IO.File.Delete(bufferPath)
                System.Threading.Thread.Sleep(100)
            End If
            ' buffer1.buf receives a byte-for-byte copy of the source HEX file, not converted
            ' data. Its existence afterwards is the only success test.
            System.IO.File.Copy(mOpt.FileName(0), bufferPath, True)
            System.Threading.Thread.Sleep(100)
            If System.IO.File.Exists(bufferPath) = False Then
                ReportError(Lang("打开错误", "Open Error"), Lang("未能正确打开指定文件(EHB010)! 请重新打开有效文件...  ", "The specified file was not opened correctly(EHB010)! Please reopen a valid file."))
                Return False
            End If
            '-------
            Dim note_sizeSave As String = ""
            ' The converter's size can exceed the area, because a first linear address at or
            ' beyond the area size adds the area size to it. The size is capped here, and the
            ' Chinese message then gets a note about the HEX offset.
            If sizeSave > mDev.SizeNor(0) Then
                sizeSave = CInt(mDev.SizeNor(0))
                note_sizeSave = "*已按HEX指定偏移地址"
            End If
            Dim blockSize As Integer = 512
            ' Same 512-byte rounding as the binary import: 8,193 bytes give 8,704.
            If (sizeSave Mod blockSize) > 0 Then
                mOpt.SelectAreaSize(0) = (sizeSave \ blockSize) * blockSize + blockSize
            Else
                mOpt.SelectAreaSize(0) = sizeSave
            End If
            '-----
            fpSave = mOpt.FileName(0)
            Dim sizeSaveOrg As Long = My.Computer.FileSystem.GetFileInfo(fpSave).Length
            If mIsCalcFileMd5 Or mIsCalcFileSum32 Or mIsCalcFileCrc32 Then
                ReportAlarm(Lang("开始计算文件校验码...", "Calc File Checksum..."))
            Else
                ReportOnceEnd(Lang("计算文件校验码: ", "Calc File Checksum: ") & Lang("用户选择不计算", "User has not checked them."))
            End If
            If mIsCalcFileMd5 = True Then
                Dim fpSaveMd5 As String = fpSave
                Dim sumMd5 As String = ""
                If ReportCalcFileMd5(fpSaveMd5, sumMd5) = False Then
                    ReportError(Lang("打开错误", "Open Error"), Lang("打开文件导入数据到缓冲区操作失败！", "Load file error."))
                    Return False
                End If
            Else
                ReportOnceEnd(Lang("文件 MD5: ", "File MD5: ") & Lang("用户选择不计算", "User has not checked [MD5]."))
            End If
            If mIsCalcFileSum32 = True Then
                Dim sumVal As String = ""
                If CalcFileChecksum(fpSave, sumVal, , , , False) Then
                    mRep.Info = Lang("文件 Checksum32: ", "File Checksum32: ") & sumVal
                    ReportAlarm(mRep.Info)
                End If
            Else
                ReportOnceEnd(Lang("文件 Checksum32: ", "File Checksum32: ") & Lang("用户选择不计算", "User has not checked [Checksum32]."))
            End If
            If mIsCalcFileCrc32 = True Then
                ReportOnceStart("", "")
                Dim crcVal As Long = 0
                Dim bFileContent(0) As Byte
                bFileContent = My.Computer.FileSystem.ReadAllBytes(fpSave)
                crcVal = CalcCrc32(bFileContent)
                mRep.Info = Lang("文件 CRC-32: ", "File CRC-32: ") & HexLongValue(8, crcVal)
                ReportAlarm(mRep.Info)
                bFileContent = New Byte(0) {}
                ReportOnceEnd()
            Else
                ReportOnceEnd(Lang("文件 CRC-32: ", "File CRC-32: ") & Lang("用户选择不计算", "User has not checked [CRC-32]."))
            End If
            mOpt.NoneBuffer = False
            '-----
            mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
            mRep.Info = Lang("打开HEX文件成功，数据已转换为BIN格式导入到缓冲区", "Opened HEX file success, data has been converted to BIN format and imported to BUFFER")
            mRep.Info &= "(0x0-0x" & Hex(sizeSave - 1) & ")" & note_sizeSave
            If sizeSave < sizeBuffer Then mRep.Info &= Lang(", 后面补齐0x", "Fill the rest of BUFFER with 0x") & "FF(0x" & Hex(sizeSave) & "-0x" & Hex(sizeBuffer - 1) & ")"
            If (sizeSave Mod 512) > 0 Then mRep.Info &= ", *0x" & Hex(mOpt.SelectAreaSize(0))
            ReportSuccess(Lang("打开成功", "Load Success"), mRep.Info)
            ' ChecksumValue and the .par files are rebuilt from the buffer here, because
            ' OpenHexToBin writes neither.
            ok = CalcCheckSum()
            Return ok

        Catch ex As Exception
            ReportCaution("System Error: " & ex.ToString)
            ReportError(Lang("打开错误", "Open Error"), Lang("打开文件到缓冲区时发生错误", "Open file to BUFFER error") & "[EPF405]!")
            Return False
        End Try
    End Function
    '-------------------------------
    '---------------转换函数-------
    '-------------------------------
    Private Function OpenHexToBin(ByVal fp_hex As String, ByVal fp_bin As String, ByRef BinSize As Long) As Boolean
        '参数解释: 
        '输入:
        '     fp_hex : 待转换 HEX 格式带路径文件全名
        '     fp_bin : 目标 BIN 格式带路径文件全名
        '输出:   ByRef BinSize : 目标 BIN 数据长度
        '返回: Function 函数返回是否正确读取(打开)文件,读取成功返回 True，否则返回 False 
        Dim highAddr As Long                '长地址记录
        ' Parses the HEX lines in file order. Each line must start with ':', the end record stops
        ' the parse, and data records are written at BaseAddress plus their 16-bit offset. BinSize
        ' returns the end of the highest record, or the first linear base plus the area size when
        ' that base is at or beyond the area size.
        Dim fpLast As Long                  '数据修正索引 
        Dim fpLastLen As Long
        Dim DataLen As Integer = 0
        Dim HighOffsetAddress As Long = 0
        Dim DataType As Byte = 0
        Dim Index As Integer = 0
        '函数内部可变参数
        Dim LineNext As String       '下一行指针记录
        Dim DataArr() As Byte      '数据缓冲

        ' BinSize is cleared first, so every False return leaves it at 0.
        BinSize = 0

        '如果没有找到hex文件，就退出
        If System.IO.File.Exists(fp_hex) = False Then
            ' A missing file is reported by message box only, before any stream is opened.
            MsgBox(Lang("打开的文件不存在(EHB008)！请重新打开文件:", "The opened file does not exist(EHB008)! Please reopen the file:") & vbCrLf & fp_hex)
            Return False
        End If
        Dim curDirectory As String = ""
        curDirectory = IO.Path.GetDirectoryName(fp_hex)
        ReportAlarm(Lang("文件名称: ", "File name: ") & IO.Path.GetFileName(fp_hex) & "", ModuleDLL.gColor.RedBg)
        ' hexFile reads the HEX source and binw writes the binary buffer. The buffer is opened
        ' without truncation, so every byte not covered by a data record or by the padding below
        ' keeps its earlier content. OpenFile fills the buffer with FFh before this runs.
        Dim hexFile As System.IO.FileStream = New System.IO.FileStream(fp_hex, System.IO.FileMode.Open, System.IO.FileAccess.Read, FileShare.Read)
        Dim binw As System.IO.FileStream = New System.IO.FileStream(fp_bin, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)
        ' The Finally block closes both streams on every exit, including the EHB009 return and the
        ' cancel path.
        Try
            Dim BaseAddress As Long = 0
            LineNext = "1"                            '设置第一次循环自动下一条
            Dim hexr As System.IO.StreamReader = New System.IO.StreamReader(hexFile)
            '定位当前文件索引号,从头开始
            hexr.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
            Dim fpFirstDataIndex As Long = -1       '文件第一个数据点
            Dim curHexReadPositon As Long = 0        '当前读取文件指针
            Dim totalByteCount As Long = 0
            ' flagReadSize is area 0's size. It bounds the FFh padding and decides which formula
            ' gives BinSize.
            Dim flagReadSize As Long = mDev.SizeNor(0)
            Dim validReadSize As Long = 0
            Dim writeCount As Long = 0
            '----------------循环开始读文件
            While True
                ReportProg(CInt(curHexReadPositon * 100 / flagReadSize))
                If mCancel = True Then
                    hexr.Close()
                    hexr = Nothing
                    hexFile.Close()
                    hexFile = Nothing
                    ReportCancel()
                    Return False
                End If
                writeCount += 1
                ' At end of stream ReadLine returns Nothing, whose first character is not ':'. A
                ' file without the end record therefore fails with EHB009 instead of ending
                ' cleanly.
                LineNext = hexr.ReadLine '这个语句执行后，读取指针就移动到下一行了
                If Microsoft.VisualBasic.Left(LineNext, 1) <> ":" Then
                    ReportAlarm(Lang("打开的文件含有无效行数据(EHB009)!！请重新打开有效文件...  ", "Opened file contains invalid line data (EHB009)! Please reopen a valid file") & "sr=" & LineNext & "h,LineNum=" & writeCount.ToString &
                                ", addrBin=" & Hex(validReadSize) & ", offsetHex=" & Hex(HighOffsetAddress + BaseAddress), ModuleDLL.gColor.RedBg)
                    Return False
                ElseIf InStr(LineNext, ":00000001FF") = 1 Then
                    ' The end record is matched as exact text at the start of the line, so it must
                    ' be written in upper case as shown.
                    Exit While
                End If
                '----读取记录行参数
                DataType = CByte("&H" & Mid(LineNext, 8, 2)) '读取类型 记录值
                ' Fields by character position: count at 2-3, offset at 4-7, type at 8-9, data
                ' from 10. Example: ':0400100001020304E2' is a type 00 record holding 4 bytes at
                ' offset 0010h.
                DataLen = CByte("&H" & Mid(LineNext, 2, 2)) '读取写入长度 记录个数
                ' Despite its name, HighOffsetAddress holds the record's 16-bit offset field.
                HighOffsetAddress = CByte("&H" & Mid(LineNext, 4, 2)) * 256 + CByte("&H" & Mid(LineNext, 6, 2))
                '----根据类型记录读取mem值
                Select Case DataType
                    ' Type 05 is accepted and ignored; type 03 is only reported.
                    Case 5
                        '05 - Start linear address record,Specifies the start address of the program
                    Case 3
                        '03 - Start segment address record
                        ReportAlarm("03 - Start segment address record , addrWrite=" & Hex(HighOffsetAddress + BaseAddress), ModuleDLL.gColor.RedBg)
                    ' For type 02, the last two data bytes read big-endian, times 16, give the
                    ' base. Example: data 1200h gives base 12000h. A new highest base resets the
                    ' last-record tracking to 0.
                    Case 2
                        '02 - Extended segment address record
                        '                   This latest segment address will record  in BaseAddress
                        ReDim DataArr(DataLen - 1)
                        For Index = 0 To DataLen - 1
                            '计算长地址
                            DataArr(Index) = CByte("&H" & Mid(LineNext, 10 + 2 * Index, 2))
                        Next
                        BaseAddress = DataArr(DataLen - 1)

                        If DataLen >= 2 Then
                            BaseAddress = BaseAddress + DataArr(DataLen - 2) * 256
                        End If
                        BaseAddress = BaseAddress * 16
                        '记录最大长地址
                        If BaseAddress > highAddr Then highAddr = BaseAddress : fpLast = 0 : fpLastLen = 0
                    ' For type 04, the same value is multiplied by 65,536. Example:
                    ' ':020000040001F9' gives base 10000h. The first 04 record also fixes
                    ' fpFirstDataIndex; 02 records never set it.
                    Case 4
                        '04 - Extended linear address record
                        '                   This latest segment address will record  in BaseAddress
                        ReDim DataArr(DataLen - 1)
                        For Index = 0 To DataLen - 1
                            '计算长地址
                            DataArr(Index) = CByte("&H" & Mid(LineNext, 10 + 2 * Index, 2))
                        Next
                        BaseAddress = DataArr(DataLen - 1)

                        If DataLen >= 2 Then
                            BaseAddress = BaseAddress + DataArr(DataLen - 2) * 256
                        End If
                        BaseAddress = BaseAddress * 65536
                        '---记录第一个数据点
                        If fpFirstDataIndex < 0 Then
                            fpFirstDataIndex = BaseAddress
                        End If
                        '记录最大长地址
                        If BaseAddress > highAddr Then highAddr = BaseAddress : fpLast = 0 : fpLastLen = 0
                    Case Else
                        '          00 - data record, Data Record
                        ReDim DataArr(DataLen - 1)
                        For Index = 0 To DataLen - 1
                            DataArr(Index) = CByte("&H" & Mid(LineNext, 10 + 2 * Index, 2))
                            ' totalByteCount adds each data byte's value; together with the
                            ' padding added below, it forms the reported Data Checksum32.
                            totalByteCount += DataArr(Index)
                        Next
                        '-----------
                        validReadSize = HighOffsetAddress + BaseAddress
                        ' The buffer was not truncated, so the file keeps its length unless a
                        ' record lands past its end, which extends it.
                        binw.Seek(validReadSize, SeekOrigin.Begin)
                        binw.Write(DataArr, 0, DataLen)
                        ' fpLast and fpLastLen follow the data record that ends highest under the
                        ' highest base seen so far, in whatever order the records come. Records
                        ' under lower bases do not move them. With no 02 or 04 records, highAddr
                        ' stays 0 and every record is compared.
                        If highAddr = BaseAddress And HighOffsetAddress + DataLen > fpLast + fpLastLen Then
                            fpLast = HighOffsetAddress
                            fpLastLen = DataLen
                        End If
                End Select
            End While
            hexr.Close()
            hexr = Nothing
            hexFile.Close()
            hexFile = Nothing
            '-----
            highAddr = fpLast + highAddr
            ' Before this test highAddr became the start of the last record under the highest
            ' base. Example: a first linear base of 100000h with a 256 KiB area gives BinSize
            ' 140000h; otherwise BinSize is that record's end.
            If fpFirstDataIndex >= flagReadSize Then
                BinSize = fpFirstDataIndex + flagReadSize
            Else
                BinSize = highAddr + fpLastLen
            End If

            Dim bb() As Byte
            Dim b0 As Long
            Dim blockSize As Integer
            ' When the data ends below the area size, the rest of the area is rewritten with FFh
            ' in 512-byte writes, and each write adds its length times 255 to totalByteCount.
            ' Example: a 131,072-byte area whose highest record is 16 bytes at 1FF0h gives BinSize
            ' 8,192; 240 writes then fill 2000h-1FFFFh and add 31,334,400.
            If BinSize < flagReadSize Then
                highAddr = highAddr + fpLastLen
                blockSize = 512
                ReDim bb(blockSize - 1)
                For Index = 0 To blockSize - 1
                    bb(Index) = &HFF
                Next
                Dim b1, b2 As Long
                b1 = highAddr '定位到两个长地址中间没有填充值地方
                b2 = flagReadSize - 1
                For b0 = b1 To b2 Step 512
                    If b0 + blockSize > flagReadSize Then
                        blockSize = flagReadSize - b0
                    End If
                    totalByteCount += blockSize * 255
                    binw.Seek(b0, SeekOrigin.Begin)
                    binw.Write(bb, 0, blockSize)
                Next
            ElseIf BinSize > flagReadSize Then
                ' When BinSize exceeds the area size, the FFh fill runs from the end of the last
                ' record up to BinSize instead, which can grow the buffer file beyond the area
                ' size.
                highAddr = highAddr + fpLastLen
                blockSize = 512
                ReDim bb(blockSize - 1)
                ModuleCommon.RepeatArrByte(bb, blockSize, &HFF)
                Dim b1, b2 As Long
                b1 = highAddr '定位到两个长地址中间没有填充值地方
                b2 = BinSize - 1
                For b0 = b1 To b2 Step 512
                    If b0 + blockSize > BinSize Then
                        blockSize = BinSize - b0
                    End If
                    totalByteCount += blockSize * 255
                    binw.Seek(b0, SeekOrigin.Begin)
                    binw.Write(bb, 0, blockSize)
                Next
            End If
            binw.Close()
            binw = Nothing
            '------------------------------------------------------------
            Dim Sum32 As String = Hex(totalByteCount)
            ' Padding to 8 digits and keeping the last 8 makes the reported sum exactly 8 hex
            ' digits.
            For Index = 0 To (7 - Sum32.Length)
                Sum32 = "0" & Sum32
            Next
            Sum32 = Right(Sum32, 8)
            mRep.Info = Lang("Data Checksum32: ", "Data Checksum32: ") & Sum32
            ' The offset note appears only when the first linear base lies strictly beyond the
            ' area size.
            If fpFirstDataIndex > flagReadSize Then
                mRep.Info &= " *Offset: 0x" & Hex(fpFirstDataIndex)
            End If
            ReportAlarm(mRep.Info)
            Return True
        Catch ex As Exception
            ReportCaution("System Error: " & ex.ToString)
            ReportError(Lang("打开文件错误", "Open File Error"), Lang("打开文件到缓冲区时发生错误", "Open file to BUFFER error") & "[EHB0FF]!")
            Return False
        Finally
            If hexFile IsNot Nothing Then hexFile.Close()
            If binw IsNot Nothing Then binw.Close()
        End Try
    End Function

    '===-----------------------------------------
    '===-----old:::OpeenFile------1.0
    '===-----------------------------------------
    Friend Function OpenFileNormal(ByVal noneBuffer As Boolean) As Boolean
        ReportStart(Lang("打开文件", "Open File"), Lang("正在打开文件导入到缓冲区...", "Opening the data file and importing data into BUFFER..."))
        mCancel = False
        Dim prog As Integer, progOld As Integer = Nothing '进度 'Prog Value++++++
        Dim startTime2 As Single = My.Computer.Clock.TickCount
        Dim startTime As Single = startTime2
        Dim ok As Boolean = True
        Dim bReader As FileStream, bWriter As FileStream
        Dim bReadLen As Long, sizeFile As Long
        Dim done As Boolean
        Dim readed As Long, addrFill As Long
        Dim blockSize As Integer, lenFile As Integer
        Dim sumBlock As Long, sumBuffer As Long, lenValid As Long, lenFF As Long, lenDisbl As Long
        Dim blockFF As Integer, blockEmpt As Integer, blockDisable As Integer
        Dim i As Integer, blockIndex As Integer, area As Integer
        Dim bufferPath As String
        Dim parstr(0) As String
        mOpt.ChecksumTotal = ""
        For area = 0 To mDev.SizeNor.Length - 1
            CreateNewPar(area)
            mOpt.ChecksumValue(area) = ""
            bufferPath = mOpt.BufferPath & "\" & "buffer" & area.ToString & ".buf"
            bWriter = New FileStream(bufferPath, FileMode.OpenOrCreate, FileAccess.Write)
            bWriter.SetLength(0)
            ' OrElse keeps File.Exists from running for unselected areas.
            If mOpt.SelectArea(area) = False OrElse Not System.IO.File.Exists(mOpt.FileName(area)) Then
                bWriter.SetLength(512)
                bWriter.Flush()
                bWriter.Close()
                Continue For
            End If
            startTime2 = My.Computer.Clock.TickCount
            sizeFile = mDev.SizeNor(area)
            '----计算分段长度
            blockSize = CInt(mDev.SizeNor(area))
            ' blockSize equals the area size, so the read loop makes one pass and the padding loop
            ' below does not run. Example: a 307,200-byte file in a 1 MiB area is read once, the
            ' remaining 741,376 bytes are padded inside that block, and addrFill becomes
            ' 1,048,576.
            lenFile = blockSize
            Dim BufferArr(blockSize - 1) As Byte
            Dim BufferEraseArr(blockSize - 1) As Byte
            Dim lenloop As Integer
            Dim ss As String
            '-----
            For i = 0 To blockSize - 1
                BufferEraseArr(i) = mBufferEraseValue
            Next
            '-----
            bReader = New FileStream(mOpt.FileName(area), FileMode.Open, FileAccess.Read, FileShare.Read)
            bReadLen = bReader.Length
            If bReadLen Mod blockSize > 0 Then
                lenloop = CInt(bReadLen / blockSize) + 1
            Else
                lenloop = CInt(bReadLen / blockSize)
            End If
            bWriter.SetLength(0)
            bWriter.SetLength(sizeFile)
            bWriter.Flush()
            '-----
            done = False
            addrFill = bReadLen
            sumBuffer = 0
            lenValid = 0
            lenFF = 0
            lenDisbl = 0
            blockIndex = 0
            ReDim Preserve parstr(blockIndex)
            For readed = 0 To sizeFile - 1 Step blockSize '文件索引
                '--- 读取文件字符
                If readed + blockSize > bReadLen Then '最后一个Block不够一块时候
                    lenFile = bReadLen - readed
                    addrFill = readed + blockSize
                    done = True
                ElseIf readed + blockSize = bReadLen Then
                    done = True
                End If
                bReader.Seek(readed, 0)
                bReader.Read(BufferArr, 0, lenFile)
                If lenFile < blockSize Then '最后一个Block 小于 区块长度
                    ReDim Preserve BufferArr(blockSize - 1)
                    System.Array.Copy(BufferEraseArr, 0, BufferArr, lenFile, blockSize - lenFile)
                End If
                ' With noneBuffer set, file data is still read and summed but not written, so the
                ' buffer file keeps its presized length.
                If Not noneBuffer Then
                    bWriter.Seek(readed, 0)
                    bWriter.Write(BufferArr, 0, blockSize)
                End If
                lenValid = lenValid + blockSize '提取缓冲区有效数据长度 ..变量
                '-----计算校验值
                sumBlock = 0
                For i = 0 To blockSize - 1
                    sumBlock = sumBlock + BufferArr(i)
                Next
                sumBuffer = sumBuffer + sumBlock '计算缓冲区有效校验和 ..变量
                '-----提取出有效数据长度
                If sumBlock = (blockSize * 255) Then 'FF
                    ' The FFh / 00h / data classification uses the same sum tests as
                    ' CalcCheckSum3264Block; both branches write the same .par line.
                    lenFF = lenFF + blockSize
                    blockIndex = blockIndex + 1
                    ReDim Preserve parstr(blockIndex)
                    parstr(blockIndex) = Hex(readed) & "," & Hex(readed \ blockSize) & "," & Hex(readed) & "," & Hex(blockSize) & "," & Hex(sumBlock)
                Else
                    If sumBlock = 0 Then
                        lenDisbl = lenDisbl + blockSize
                    Else
                        lenValid = lenValid + blockSize
                    End If
                    blockIndex = blockIndex + 1
                    ReDim Preserve parstr(blockIndex)
                    parstr(blockIndex) = Hex(readed) & "," & Hex(readed \ blockSize) & "," & Hex(readed) & "," & Hex(blockSize) & "," & Hex(sumBlock)
                End If
                '-----Prog Value++++++
                prog = CInt(readed * 100 / sizeFile)
                If prog <> progOld Then '进度 'Prog Value++++++
                    progOld = prog '进度 'Prog Value++++++
                    mRep.Prog = prog '进度 'Prog Value++++++
                    Report() '进度 'Prog Value++++++
                End If
                If done Then Exit For
                If mCancel = True Then
                    ReportCancel()
                    bReader.Close()
                    bWriter.Flush()
                    bWriter.Close()
                    Return False
                End If
            Next

            If addrFill < sizeFile Then
                For readed = addrFill To sizeFile - 1 Step blockSize
                    If readed + blockSize > sizeFile Then
                        blockSize = sizeFile - readed
                        ReDim Preserve BufferEraseArr(blockSize - 1)
                    End If
                    bWriter.Seek(readed, 0)
                    bWriter.Write(BufferEraseArr, 0, blockSize)
                    '-----计算校验值
                    sumBlock = 0
                    For i = 0 To blockSize - 1
                        sumBlock = sumBlock + BufferEraseArr(i)
                    Next
                    sumBuffer = sumBuffer + sumBlock '计算缓冲区有效校验和 ..变量
                    '-----提取出有效数据长度
                    If sumBlock = (blockSize * 255) Then
                        lenFF = lenFF + blockSize
                        blockIndex = blockIndex + 1
                        ReDim Preserve parstr(blockIndex)
                        parstr(blockIndex) = Hex(readed) & "," & Hex(readed \ blockSize) & "," & Hex(readed) & "," & Hex(blockSize) & "," & Hex(sumBlock)
                    Else
                        If sumBlock = 0 Then
                            lenDisbl = lenDisbl + blockSize
                        Else
                            lenValid = lenValid + blockSize
                        End If
                        blockIndex = blockIndex + 1
                        ReDim Preserve parstr(blockIndex)
                        parstr(blockIndex) = Hex(readed) & "," & Hex(readed \ blockSize) & "," & Hex(readed) & "," & Hex(blockSize) & "," & Hex(sumBlock)
                    End If
                    '-----Prog Value++++++
                    prog = CInt(readed * 100 / sizeFile)
                    If prog <> progOld Then '进度 'Prog Value++++++
                        progOld = prog '进度 'Prog Value++++++
                        mRep.Prog = prog '进度 'Prog Value++++++
                        Report() '进度 'Prog Value++++++
                    End If
                    If mCancel = True Then
                        ReportCancel()
                        bReader.Close()
                        bWriter.Flush()
                        bWriter.Close()
                        Return False
                    End If
                Next
            End If
            '--- every area end
            bReader.Close()
            bWriter.Flush()
            bWriter.Close()
            '=========
            mOpt.SelectAreaSize(area) = bReadLen
            ' SelectAreaSize just received the raw file length, with no 512-byte rounding and no
            ' cap at the area size.
            mOpt.ChecksumValue(area) = HexCheckSum(area, sumBuffer)
            ss = ""
            parstr(0) = mDev.Manu & "," & mDev.Device & ",OpenFileNor,0," & Hex(sumBuffer)
            System.IO.File.WriteAllLines(mOpt.BufferPath & "\" & "buffer" & area.ToString & ".par", parstr)
            If blockFF > 0 Then ss &= Lang(", 有效数据共" & blockFF.ToString & "块(容量≈" & Format(lenValid \ 1048576, "0.00") & "MB)", ", Valid data total " & blockFF.ToString & " blocks(size≈" & Format(lenValid \ 1048576, "0.00") & "MB)")
            If blockEmpt > 0 Then ss &= Lang(", 无效数据共" & blockEmpt.ToString & "块(全00h表示坏块!)", ", Invalid data total " & blockEmpt.ToString & " blocks(0x00!)")
            If blockDisable > 0 Then ss &= Lang(", 空白数据共" & blockDisable.ToString & "块(全FFh)", ", Blank data total " & blockDisable.ToString & " blocks(0xFF)")
            mRep.Times = (My.Computer.Clock.TickCount - startTime2) / 1000
            ReportAlarm(Lang("已导入 " & gAreaName(area) & ss & ", 校验码 " & mOpt.ChecksumValue(area), "Already imported " & gAreaName(area) & ss & ", Checksum " & mOpt.ChecksumValue(area)))
            Dim fnMd5 As String = mOpt.FileName(area)
            Dim sumMd5 As String = ""
            ' The source MD5 runs for every imported area regardless of IsCalcFileMd5, and a
            ' failure stops the remaining areas.
            If ReportCalcFileMd5(fnMd5, sumMd5) = False Then
                ReportError(Lang("打开错误", "Open Error"), Lang("打开文件导入数据到缓冲区操作失败！", "Load file error."))
                Return False
            End If
        Next
        mOpt.ChecksumTotal = ""
        mOpt.NoneBuffer = noneBuffer
        mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
        ReportSuccess(Lang("打开成功", "Open Success"), Lang("打开文件成功，文件数据已导入到缓冲区 ", "Opened file success, the file data has been imported into BUFFER."))
        Return True
    End Function

    '--- 新建当前缓冲区 -------------------------------------------
    Private Sub CreateNewPar(ByVal area As Integer)
        ' Writes a header-only .par with the tag NewPar and sum 0, under the name its readers use.
        Dim fn As String = mOpt.BufferPath & "\" & "buffer" & area.ToString & ".par"
        If System.IO.File.Exists(fn) Then System.IO.File.Delete(fn)
        Dim parstr(0) As String
        ' The header field order matches the other .par writers: manufacturer, device, tag, 0,
        ' total.
        parstr(0) = mDev.Manu & "," & mDev.Device & ",NewPar,0,0"
        System.IO.File.WriteAllLines(fn, parstr)
    End Sub

    ''' <summary>
    ''' Wraps CalcFileMd5 in a sub-step report. A result of 0 counts as failure and is reported
    ''' together with the error text CalcFileMd5 left in its output. Otherwise the digest is shown
    ''' and returned upper-cased through revsum.
    ''' </summary>
    Friend Function ReportCalcFileMd5(ByVal fn As String, Optional ByRef revsum As String = "", Optional ByVal tipStart As Boolean = False) As Boolean
        '----计算
        If tipStart = True Then
            ReportOnceStart(Lang("正在计算", "Calculating"), Lang("正在计算文件 MD5，请稍候...", "Calculating file MD5..."))
        Else
            ReportOnceStart()
        End If
        Dim sumMd5 As String = ""
        Dim bb As Integer = CalcFileMd5(fn, sumMd5)

        If bb = 0 Then
            ReportError(Lang("操作失败", "Action Failed"), Lang("文件的MD5计算失败[EOM5001]！打开操作已被中断。", "The MD5 calculation of the file failed[EOM5001]! The open operation has been interrupted.") & sumMd5)
            Return False
        End If
        revsum = UCase(sumMd5)
        ReportOnceEnd(Lang("文件 MD5: ", "File MD5: ") & UCase(sumMd5))
        Return True
    End Function

    ''' <summary>
    ''' Hashes the file with MD5 in one pass and returns the elapsed milliseconds, raised to at
    ''' least 1, so that 0 means only failure or cancel. On an exception, s receives the error text
    ''' instead of a digest.
    ''' </summary>
    Friend Function CalcFileMd5(ByVal fn As String, ByRef s As String) As Integer
        Dim startTime As Integer
        Dim tc As String
        startTime = My.Computer.Clock.TickCount
        s = ""
        Try
            '开始计算 MD5
            Dim fp_read As System.IO.FileStream = New System.IO.FileStream(fn, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            '创建一个 MD5CryptoServiceProvider
            Dim providerMD5 As New MD5CryptoServiceProvider()
            Dim bytes As Byte() = providerMD5.ComputeHash(fp_read)
            fp_read.Close()
            fp_read = Nothing
            ' Cancel is looked at only after the whole file has been hashed.
            If mCancel = True Then
                ReportCancel()
                Return 0
            End If
            '输出结果
            For Looper As Integer = 0 To bytes.Length - 1
                tc = bytes(Looper).ToString("X")
                ' ToString("X") drops a leading zero, so byte 0Ah becomes 'A' and is padded to
                ' '0A'. Every byte gives two characters, making a 32-character digest.
                If tc.Length = 1 Then tc = "0" & tc
                s = s & tc
            Next
            startTime = My.Computer.Clock.TickCount - startTime
            If startTime = 0 Then
                startTime = 1
            End If
            Return startTime
        Catch ex As Exception
            s = "Operation Failed(EOM5000). System Error message:" & vbCrLf & ex.ToString
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Sums the bytes of fn from addrStart to addrEnd in 8 MiB blocks; 0 or a value past the end
    ''' means the last byte. The total is formatted like HexCheckSum. Blocks are classed as all 00h,
    ''' all FFh or mixed, but each branch adds that block's true byte sum (0, length*255, or the
    ''' counted sum), so the result equals the plain sum of the range.
    ''' </summary>
    Private Function CalcFileChecksum_OLD_20220714(ByVal fn As String, ByRef sumVal As String, Optional ByVal addrStart As Long = 0, Optional ByVal addrEnd As Long = 0, Optional ByVal reports As Boolean = False,
                           Optional ByVal sum64 As Boolean = False) As Boolean
        Dim progOld As Integer = Nothing
        '计算文件长度
        Try
            sumVal = ""
            mCancel = False
            Dim b0 As Byte
            Dim areaSize As Long, filelen As Long
            '--------打开文件
            Dim f As New System.IO.FileStream(fn, FileMode.Open, FileAccess.Read)
            filelen = f.Length
            If addrEnd = 0 Or addrEnd >= filelen Then addrEnd = filelen - 1
            areaSize = addrEnd - addrStart + 1
            If reports Then ReportAlarm("Calculating file checksum, " & IO.Path.GetFileName(fn) & ", 0x" & Hex(addrStart) & " - 0x" & Hex(addrEnd) & "...")
            Dim mm As Integer, nn As Integer
            Dim ii As Long
            Dim blockSize As Integer = 8388608
            Dim buffer(blockSize - 1) As Byte
            Dim fillSum64 As Long
            '--------计算文件校验和
            Dim checksum As Long = 0
            For ii = addrStart To addrEnd Step blockSize
                If ii + blockSize > addrEnd Then
                    blockSize = CInt(addrEnd - ii + 1)
                    ReDim buffer(blockSize - 1)
                End If
                f.Seek(ii, 0)
                f.Read(buffer, 0, blockSize)
                '-----判断无效数据
                b0 = 0
                ' b0 stays 0 while every byte seen is 00h and 255 while every byte is FFh, and
                ' becomes 1 once the block is mixed. A block mixing only 00h and FFh also ends as
                ' 1.
                For mm = 0 To blockSize - 1
                    If buffer(mm) = 0 Then
                        If mm = 0 Then b0 = 0 Else If b0 > 0 Then b0 = 1
                    ElseIf buffer(mm) = 255 Then
                        If mm = 0 Then b0 = 255 Else If b0 < 255 Then b0 = 1
                    Else
                        b0 = 1
                    End If
                    If b0 = 1 Then Exit For '只要有一个非0非255，则判定说数据块有效
                Next
                If b0 = 1 Then      '这个数据块有一个以上非0非255，说明有效，其他情况(全是0，全是255)都是无效
                    fillSum64 = 0
                    For mm = 0 To blockSize - 1
                        fillSum64 += buffer(mm)
                    Next
                ElseIf b0 = 0 Then '全是0，无效块
                    fillSum64 = 0
                Else                '全部FF
                    fillSum64 = blockSize * 255
                End If
                checksum += fillSum64
                nn = CInt((ii - addrStart) * 100 / areaSize)
                If nn <> progOld Then
                    progOld = nn
                    mRep.Prog = nn
                    Report()
                End If
                If mCancel Then
                    '--- 读取文件准备就绪
                    ReportCancel()
                    f.Close()
                    Return False
                End If
            Next
            f.Close()
            sumVal = Hex(checksum)
            If sum64 = False Then
                For mm = 0 To (7 - sumVal.Length)
                    sumVal = "0" & sumVal
                Next
                sumVal = Right(sumVal, 8)
            Else
                For mm = 0 To (15 - sumVal.Length)
                    sumVal = "0" & sumVal
                Next
                sumVal = Mid(sumVal, 1, 8) & " " & Mid(sumVal, 9, 8)
            End If
            If reports Then ReportAlarm("File Checksum: " & sumVal)
            Return True
        Catch ex As Exception
            ReportAlarm("System Error(ECF016): " & ex.ToString)
            Return False
        End Try
    End Function


    '==============================================================================<><>
    '                 OPEN FILE S19  OPEN FILE S19  OPEN FILE S19  OPEN FILE S19
    '==============================================================================<><>

    '------------------------
    '--- 打开镜像文件
    '------------------------
    Friend Function OpenFile_S19ToBin() As Boolean
        mCancel = False
        Dim ok As Boolean                                       'OK
        Dim startTime As Single = My.Computer.Clock.TickCount

        '----------开始打开文件
        ReportStart(Lang("打开文件", "Load file"), Lang("正在打开文件(" & gDataFileTypeName(mOpenFileType) & ")导入数据到缓冲区…", "Loading " & gDataFileTypeName(mOpenFileType) & " File to BUFFER."))
        Dim filter As String = ""
        Dim fpSave As String = ""
        fpSave = mOpt.FileName(0)
        ReportAlarm(Lang("从目录导入: ", "Load from: ") & System.IO.Path.GetDirectoryName(fpSave))
        Try
            Dim area As Integer = 0
            Dim sizeSave As Integer = 0
            Dim sizeBuffer As Integer = CInt(mDev.SizeNor(area))
            Dim bufferPath As String = mOpt.BufferPath & "\" & "buffer0.buf"
            ok = OpenS19ToBin(mOpt.FileName(0), bufferPath, sizeSave)
            If Not ok Then
                ReportError(Lang("打开错误", "Open Error"), Lang("打开文件导入数据到缓冲区操作失败", "Load file error") & "(ESF001)!")
                Return False
            End If
            bufferPath = mOpt.BufferPath & "\" & "buffer1.buf"
            If System.IO.File.Exists(bufferPath) Then
                System.IO.File.Delete(bufferPath)
                System.Threading.Thread.Sleep(100)
            End If
            ' buffer1.buf receives a byte-for-byte copy of the source S19 file, not converted
            ' data. Its existence afterwards is the only success test.
            System.IO.File.Copy(mOpt.FileName(0), bufferPath, True)
            System.Threading.Thread.Sleep(100)
            If System.IO.File.Exists(bufferPath) = False Then
                ReportError(Lang("打开错误", "Open Error"), Lang("未能正确打开指定文件(ESB010)! 请重新打开有效文件...  ", "The specified file was not opened correctly(EHB010)! Please reopen a valid file."))
                Return False
            End If
            '-------
            If sizeSave > mDev.SizeNor(0) Then sizeSave = CInt(mDev.SizeNor(0))
            ' The converter always reports 262,144 bytes, so sizeSave ends up as that figure, or
            ' as the area size when the area is smaller.
            Dim blockSize As Integer = 512
            If (sizeSave Mod blockSize) > 0 Then
                mOpt.SelectAreaSize(0) = (sizeSave \ blockSize) * blockSize + blockSize
            Else
                mOpt.SelectAreaSize(0) = sizeSave
            End If
            '-----
            fpSave = mOpt.FileName(0)
            Dim sizeSaveOrg As Long = My.Computer.FileSystem.GetFileInfo(fpSave).Length
            If mIsCalcFileMd5 Or mIsCalcFileSum32 Or mIsCalcFileCrc32 Then
                ReportAlarm(Lang("开始计算文件校验码...", "Calc File Checksum..."))
            Else
                ReportOnceEnd(Lang("计算文件校验码: ", "Calc File Checksum: ") & Lang("用户选择不计算", "User has not checked them."))
            End If
            If mIsCalcFileMd5 = True Then
                Dim fpSaveMd5 As String = fpSave
                Dim sumMd5 As String = ""
                If ReportCalcFileMd5(fpSaveMd5, sumMd5) = False Then
                    ReportError(Lang("打开错误", "Open Error"), Lang("打开文件导入数据到缓冲区操作失败！", "Load file error."))
                    Return False
                End If
            Else
                ReportOnceEnd(Lang("文件 MD5: ", "File MD5: ") & Lang("用户选择不计算", "User has not checked [MD5]."))
            End If
            If mIsCalcFileSum32 = True Then
                Dim sumVal As String = ""
                If CalcFileChecksum(fpSave, sumVal, , , , False) Then
                    mRep.Info = Lang("文件 Checksum32: ", "File Checksum32: ") & sumVal
                    ReportAlarm(mRep.Info)
                End If
            Else
                ReportOnceEnd(Lang("文件 Checksum32: ", "File Checksum32: ") & Lang("用户选择不计算", "User has not checked [Checksum32]."))
            End If
            If mIsCalcFileCrc32 = True Then
                ReportOnceStart("", "")
                Dim crcVal As Long = 0
                Dim bFileContent(0) As Byte
                bFileContent = My.Computer.FileSystem.ReadAllBytes(fpSave)
                crcVal = CalcCrc32(bFileContent)
                mRep.Info = Lang("文件 CRC-32: ", "File CRC-32: ") & HexLongValue(8, crcVal)
                ReportAlarm(mRep.Info)
                bFileContent = New Byte(0) {}
                ReportOnceEnd()
            Else
                ReportOnceEnd(Lang("文件 CRC-32: ", "File CRC-32: ") & Lang("用户选择不计算", "User has not checked [CRC-32]."))
            End If
            mOpt.NoneBuffer = False
            '-----
            mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
            mRep.Info = Lang("打开S19文件成功，数据已转换为BIN格式导入到缓冲区", "Opened S19 file success, data has been converted to BIN format and imported to BUFFER")
            mRep.Info &= "(0x0-0x" & Hex(sizeSave - 1) & ")"
            If sizeSave < sizeBuffer Then mRep.Info &= Lang(", 后面补齐0x", "Fill the rest of BUFFER with 0x") & "FF(0x" & Hex(sizeSave) & "-0x" & Hex(sizeBuffer - 1) & ")"
            If (sizeSave Mod 512) > 0 Then mRep.Info &= ", *0x" & Hex(mOpt.SelectAreaSize(0))
            ReportSuccess(Lang("打开成功", "Load Success"), mRep.Info)
            ok = CalcCheckSum()
            Return ok

        Catch ex As Exception
            ReportCaution("System Error: " & ex.ToString)
            ReportError(Lang("打开错误", "Open Error"), Lang("打开文件到缓冲区时发生错误", "Open file to BUFFER error") & "[EPF405]!")
            Return False
        End Try
    End Function
    '-------------------------------
    '---------------转换函数-------
    '-------------------------------
    Private Function OpenS19ToBin(ByVal fn As String, ByVal fn_bin As String, ByRef BinSize As Integer) As Boolean
        ' Builds a 262,144-byte image filled with FFh and writes into it the data bytes of every
        ' S1, S2 and S3 line. Other record types are skipped. The image is saved as the whole
        ' buffer file. Bytes whose target index lies past the image are dropped.
        Dim byteAddr As Integer, i As Integer
        Dim curDirectory As String
        Try
            BinSize = 0
            If System.IO.File.Exists(fn) = False Then
                MsgBox(Lang("打开的文件不存在！ 请重新打开文件", "The opened file does not exist! Please reopen the file") & ": " & vbCrLf & fn)
                Return False
            End If
            curDirectory = ""
            curDirectory = IO.Path.GetDirectoryName(fn)
            ReportAlarm(Lang("从目录导入: ", "Load from: ") & curDirectory)
            ReportAlarm(Lang("文件名称: ", "File name: ") & IO.Path.GetFileName(fn) & "", ModuleDLL.gColor.RedBg)
            '第1步 读S19文件

            Dim bufferMax As Integer = 1024 * 256 - 1
            Dim bufferArr(bufferMax) As Byte  'BUFFER ARRAY
            For n As Integer = 0 To bufferMax
                bufferArr(n) = &HFF
            Next
            '第1步.2 处理S19文件某行(segStr代表一行的字符串)
            Dim hexLines() As String = IO.File.ReadAllLines(fn)
            Dim hexFileLen As Integer = hexLines.Length - 1
            Dim conut As Integer = 0
            Dim segStr As String '段 行 字 符 串
            Dim segStrType As String '段 行 类 型
            Dim segIndex As Integer  '段 索 引[FPGA BIT图像]
            Dim flagExit As Boolean
            Dim addrPage As Integer
            For lineIndex As Integer = 0 To hexFileLen
                segStr = hexLines(lineIndex)
                segStrType = Mid(segStr, 1, 2)
                ' The count field is parsed before the type check, so a line shorter than four
                ' characters makes CInt fail, and the whole conversion returns False.
                segIndex = CInt("&h" & Mid(segStr, 3, 2))
                flagExit = False
                Select Case segStrType
                    ' Address width is 4, 6 or 8 hex digits for S1, S2 and S3. The count is
                    ' reduced by the address bytes plus the checksum byte, and i is the column
                    ' where data starts. Example: an S1 line with count 13h (19) holds 16 data
                    ' bytes starting at column 9.
                    Case "S1"
                        byteAddr = CInt("&H" & Mid(segStr, 5, 4))
                        segIndex -= 3
                        i = 9
                        flagExit = True
                    Case "S2"
                        byteAddr = CInt("&H" & Mid(segStr, 5, 6))
                        segIndex -= 4
                        i = 11
                        flagExit = True
                    Case "S3"
                        byteAddr = CInt("&H" & Mid(segStr, 5, 8))
                        segIndex -= 5
                        i = 13
                        flagExit = True
                    Case "S0"
                    Case "S7"
                    Case "S8"
                    Case "S9"
                End Select
                If flagExit Then
                    ' Addresses with any of bits 16 to 19 set are moved into the image. Examples:
                    ' F8100h becomes C100h, D9000h becomes 5000h, and E9000h becomes 1000h +
                    ' 3C000h - 4000h = 39000h.
                    addrPage = byteAddr And &HF0000
                    If addrPage > 0 Then
                        If addrPage = &HF0000 Then
                            byteAddr = (byteAddr And &HFFFF) - &H8000 + &HC000
                        ElseIf addrPage = &HD0000 Then
                            byteAddr = (byteAddr And &HFFFF) - &H8000 + &H4000
                        Else
                            byteAddr = (byteAddr And &HFFFF) - &H8000 + &H3C000 - (15 - (addrPage >> 16)) * &H4000
                        End If
                    End If
                    ' segIndex becomes the last data index, so j covers exactly the data bytes: 0
                    ' to 15 for a count of 13h on an S1 line.
                    segIndex -= 1
                    For j As Integer = 0 To segIndex
                        If byteAddr + j <= bufferMax Then
                            bufferArr(byteAddr + j) = CByte("&h" & Mid(segStr, i + j * 2, 2))
                            conut += 1
                        End If
                    Next
                End If
            Next
            BinSize = bufferArr.Length
            ' WriteAllBytes replaces the whole buffer file. buffer0.buf becomes exactly 262,144
            ' bytes whatever the area size, so OpenFile's FFh fill does not survive here.
            System.IO.File.WriteAllBytes(fn_bin, bufferArr)
            ReportAlarm(Lang("已加载S19到缓冲区 ", "Load S19 to buffer ") & conut & "-Bytes", ModuleDLL.gColor.RedBg)
            ' SelectAreaSize(0) gets the full image length here, and the caller then overwrites it
            ' with its rounded value.
            mOpt.SelectAreaSize(0) = bufferArr.Length
            Return True
        Catch ex As Exception
            ' Exceptions return False without a report of their own; the caller then reports
            ' ESF001.
            Return False
        End Try
    End Function

    '辅助函数，计算文件校验和
    Private Function CalcFileChecksum(
            ByVal fn As String,
            ByRef sumVal As String,
            Optional ByVal addrStart As Long = 0,
            Optional ByVal addrEnd As Long = 0,
            Optional ByVal reports As Boolean = False,
            Optional ByVal is64Bit As Boolean = False) As Boolean
        ' Sums the bytes of fn over a clamped range in 8 MiB reads via CalcBlockChecksum and
        ' formats the total with FormatChecksum. addrEnd 0, or past the end, means the last byte,
        ' and addrStart is clamped into the file. An empty file reads no block and gives
        ' '00000000'.
        Try
            ' 初始化返回值
            sumVal = ""
            mCancel = False
            ' 检查文件是否存在
            If Not System.IO.File.Exists(fn) Then
                ReportAlarm($"{Lang("文件不存在", "File Not found")}[EF103]! {fn}", ModuleDLL.gColor.RedBg)
                Return False
            End If
            ' 使用using确保文件流被正确释放
            Using fileStream As System.IO.FileStream = New System.IO.FileStream(fn, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim fileLen As Long = fileStream.Length
                ' 验证地址范围
                addrStart = Math.Max(0, Math.Min(addrStart, fileLen - 1))
                addrEnd = If((addrEnd = 0) Or (addrEnd >= fileLen), fileLen - 1, Math.Max(addrStart, addrEnd))
                Dim areaSize As Long = addrEnd - addrStart + 1
                If reports Then ReportAlarm($"{Lang("正在计算文件校验码", "Calculating file checksum")}: {System.IO.Path.GetFileName(fn)} (0x{Hex(addrStart)} - 0x{Hex(addrEnd)})...")
                '--------计算文件校验和
                Dim checksum As Long = 0 '文件和
                Dim blockSize As Integer = 8388608 '块尺寸 = 8 MB
                Dim buffer(blockSize - 1) As Byte
                Dim currentAddress As Long = addrStart
                While currentAddress <= addrEnd
                    Dim actualBytesRead As Integer
                    Dim blockChecksum As Long
                    ' 本次读取的块长度
                    Dim lastBlockSize As Integer = CInt(Math.Min(CLng(blockSize), addrEnd - currentAddress + 1))
                    ' 读取数据块
                    fileStream.Seek(currentAddress, System.IO.SeekOrigin.Begin)
                    ' Example: a 20,000,000-byte file is read as 8,388,608, 8,388,608 and
                    ' 3,222,784 bytes.
                    actualBytesRead = fileStream.Read(buffer, 0, Math.Min(lastBlockSize, buffer.Length))
                    ' 计算这个块的校验和
                    blockChecksum = CalcBlockChecksum(buffer, actualBytesRead, 0, 0)
                    ' Only the bytes actually read are summed; CalcBlockChecksum treats a count of
                    ' 0 as the whole buffer.
                    checksum += blockChecksum
                    ' 报告进度
                    ReportProg(CInt(((currentAddress - addrStart) * 100) / areaSize))
                    If mCancel Then
                        ReportCancel()
                        Return False
                    End If
                    ' The loop advances by the requested length, not by what Read returned, so it
                    ' ends after a fixed number of passes.
                    currentAddress += lastBlockSize
                End While
                ' 设置返回值
                sumVal = FormatChecksum(checksum, is64Bit, False)
                If reports Then ReportAlarm($"{Lang("文件校验码", "File Checksum")}: {sumVal}")
                Return True
            End Using
        Catch ex As Exception
            ReportError("System Error", $"System Exception Information[ECF016]:{vbCrLf}{ex}")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the byte sum of buffer(addrStart..addrEnd) after clamping the range to bytesRead.
    ''' The scan stops where the block first becomes neither all 00h nor all FFh, and the remaining
    ''' bytes are summed in a second loop. Mixed, all-00h (0) and all-FFh (length*255) blocks
    ''' therefore all yield the plain byte sum.
    ''' </summary>
    Private Function CalcBlockChecksum(ByVal buffer() As Byte, Optional ByVal bytesRead As Integer = 0,
            Optional ByVal addrStart As Integer = 0,
            Optional ByVal addrEnd As Integer = 0) As Long
        ' 如果缓冲区为空或长度为0，直接返回0
        If buffer Is Nothing OrElse buffer.Length = 0 Then Return 0
        ' 默认读取长度为缓冲区长度
        If bytesRead = 0 Then bytesRead = buffer.Length
        ' 调整起始和结束地址的边界
        addrStart = Math.Max(0, addrStart)
        ' addrEnd 0 means the last byte read. A range whose end lies before its start shrinks to
        ' the single byte at addrStart.
        addrEnd = If(addrEnd = 0, bytesRead - 1, Math.Min(bytesRead - 1, addrEnd))
        ' 确保起始地址不大于结束地址
        If addrEnd < addrStart Then addrEnd = addrStart
        ' 计算数据块大小
        Dim blockSize As Integer = addrEnd - addrStart + 1
        If blockSize <= 0 Then Return 0
        ' 用于标记数据块的类型
        Dim isAllZero As Boolean = True    ' 全为0标记
        Dim isAllFF As Boolean = True      ' 全为FF标记
        ' 初始化校验和
        Dim checksum As Long = 0
        Dim hasValidData As Boolean = False    ' 是否存在有效数据
        ' 遍历数据块
        Dim firstValidIndex As Integer = addrEnd
        '--------------------------------------
        '----判断数据块 全0 全FF 有效数据  ++++
        '--------------------------------------
        For i As Integer = addrStart To addrEnd
            Dim currentByte As Byte = buffer(i)
            ' 计算校验和
            checksum += currentByte
            ' 检查是否全是0
            If currentByte <> 0 Then
                isAllZero = False
            End If
            ' 检查是否全是FF
            If currentByte <> 255 Then
                isAllFF = False
            End If
            ' 检查是否存在有效数据（非0非FF）
            If Not isAllZero AndAlso Not isAllFF Then
                ' The scan stops at the first byte that breaks both patterns. For bytes 00h, FFh,
                ' 12h it stops at index 1 with 255 counted, and the second loop adds 12h from
                ' index 2.
                hasValidData = True
                firstValidIndex = i
                Exit For
            End If
        Next
        '--------------------------------------
        '----根据检查去返回数据  ++++
        '--------------------------------------
        If isAllZero Then
            Return 0 '全0返回0
        ElseIf isAllFF Then
            Return blockSize * 255L   '全FF返回数据块长度 * 255
        Else
            If hasValidData Then
                For i As Integer = firstValidIndex + 1 To addrEnd
                    checksum += buffer(i)
                Next
            End If
            Return checksum   ' 返回算法和
        End If
    End Function
    ''' <summary>
    ''' Pads the sum to 8 or 16 hex digits. The 32-bit form keeps only the last 8; the 64-bit form
    ''' splits into two groups of 8. Example: 1000000FFh gives '000000FF' or '00000001 000000FF'.
    ''' </summary>
    Private Function FormatChecksum(ByVal checksum As Long, Optional ByVal is64Bit As Boolean = False, Optional ByVal useLowerCase As Boolean = False) As String
        Dim desiredLength As Integer = If(is64Bit, 16, 8)
        Dim hexString As String = FormatHexValue(checksum, useLowerCase, desiredLength)
        If Not is64Bit Then
            Return If(hexString.Length > 8, hexString.Substring(hexString.Length - 8), hexString)
        Else
            Return $"{hexString.Substring(0, 8)} {hexString.Substring(8, 8)}"
        End If
    End Function
    ''' <summary>
    ''' Builds a format string such as 'X8', so minLength pads with zeros but never truncates.
    ''' </summary>
    Private Function FormatHexValue(ByVal value As Long, ByVal useLowerCase As Boolean, Optional ByVal minLength As Integer = 0) As String
        Dim format As String = If(useLowerCase, "x", "X")
        If minLength > 0 Then
            format &= minLength
        End If
        Return value.ToString(format)
    End Function

    ''server验证
    Private mOper As String = ""
    ''' <summary>
    ''' VerifyMeschecksum32 compares checksums only when this holds 'OpenWebFile'.
    ''' </summary>
    Friend WriteOnly Property Oper() As String
        Set(ByVal configValue As String)
            mOper = configValue
        End Set
    End Property
    ''' <summary>
    ''' Replaces the first line of Mes.ini that starts with 'Checksum=' (any case), or appends one,
    ''' creating the folder if needed. All other lines are kept in order. Read and write errors are
    ''' shown in a message box only.
    ''' </summary>
    Private Sub SaveMesChecksum(ByVal checksum32 As String)
        ''创建并写入Mes.ini文件（如果文件不存在）
        Dim iniFilePath As String = GetIniFilePath()
        Dim directoryPath As String = System.IO.Path.GetDirectoryName(iniFilePath)
        If Not System.IO.Directory.Exists(directoryPath) Then
            System.IO.Directory.CreateDirectory(directoryPath)
        End If
        Try
            Dim lines As New List(Of String)()
            ''读取现有的所有行（如果文件存在）
            If System.IO.File.Exists(iniFilePath) Then
                lines.AddRange(System.IO.File.ReadAllLines(iniFilePath))
            End If
            ''检查是否已存在 Checksum= 行
            Dim checksumLineFound As Boolean = False
            For i As Integer = 0 To lines.Count - 1
                ' Only the first matching line is updated; any later Checksum= lines stay as they
                ' were.
                If lines(i).StartsWith("Checksum=", System.StringComparison.OrdinalIgnoreCase) Then
                    ''更新现有的 Checksum 值
                    lines(i) = $"Checksum={checksum32}"
                    checksumLineFound = True
                    Exit For
                End If
            Next
            ''如果没有找到 Checksum 行，则添加
            If Not checksumLineFound Then
                lines.Add($"Checksum={checksum32}")
            End If
            ''写入更新后的所有行回文件
            System.IO.File.WriteAllLines(iniFilePath, lines)
        Catch ex As Exception
            MsgBox($"Error Writing Mes Checksum: {ex.Message}")
        End Try
    End Sub
    ''' <summary>
    ''' The file sits in a fixed UpAutoIni folder at the root of the application's drive: an
    ''' application in X:\Tools\Bin resolves to X:\UpAutoIni\Mes.ini.
    ''' </summary>
    Private Function GetIniFilePath() As String
        ''获取当前运行目录
        Dim currentDirectory As String = My.Application.Info.DirectoryPath
        ''获取当前目录的根路径（例如 D:\）
        Dim rootPath As String = System.IO.Path.GetPathRoot(currentDirectory)
        ''构建相对于根路径的固定路径
        Return System.IO.Path.Combine(rootPath, "UpAutoIni", "Mes.ini")
    End Function
    ''' <summary>
    ''' Returns the trimmed text after the first '=' on the first line whose trimmed form starts
    ''' with 'Checksum=' (any case). Example: '  checksum=0x00ab12cd ' yields '0x00ab12cd'. A
    ''' missing file, no such line, or a read error gives an empty string, and a line written as
    ''' 'Checksum = ...' does not match.
    ''' </summary>
    Private Function ReadMesChecksum() As String
        ''从指定路径读取 Mes.ini 中的 Checksum 值
        Dim iniFilePath As String = GetIniFilePath()
        If Not System.IO.File.Exists(iniFilePath) Then
            Return ""
        End If
        Try
            ''读取文件中的所有行
            Dim lines As String() = System.IO.File.ReadAllLines(iniFilePath)
            ''查找以 'Checksum=' 开头的行
            Dim checksumLine As String = System.Array.Find(lines, Function(line) line.Trim().StartsWith("Checksum=", System.StringComparison.OrdinalIgnoreCase))
            If Not String.IsNullOrEmpty(checksumLine) Then
                ''提取等号右边的值
                Dim parts As String() = checksumLine.Split(New Char() {"="c}, 2)
                If parts.Length = 2 Then
                    Return parts(1).Trim()
                End If
            End If
            ''如果没有找到 Checksum 行或格式不正确，返回默认值
            Return ""
        Catch ex As Exception
            ReportError("Error Checksum", $"Error Reading Mes Checksum: {ex}")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Acts only when Oper is 'OpenWebFile', and an empty MES value passes. A supplied checksum32
    ''' is compared first. When none is supplied, or reCalc is set, the sum of buffer0.buf is
    ''' computed and compared as well. Any mismatch or exception is reported and shown in a message
    ''' box, and the method returns False.
    ''' </summary>
    Private Function VerifyMeschecksum32(ByVal checksum32 As String, Optional ByVal reCalc As Boolean = False) As Boolean
        If mOper <> "OpenWebFile" Then Return True
        ReportAlarm("Verify BUFFER Checksum32 matches MES value...")
        ''从 Mes.ini 读取 checksum32
        Try
            Dim mesChecksum As String = ReadMesChecksum()
            ''如果MES值为空，则忽略校验
            If String.IsNullOrWhiteSpace(mesChecksum) Then
                mRep.Info = $"Verify Checksum Ignore. The MES value ;Checksum:{"Null"}; NOT found, Default to pass."
                ReportAlarm(mRep.Info)
                Return True
            End If
            ''正常化MES值和校验码
            mesChecksum = NormalizeChecksum(mesChecksum)
            ''有校验码则先比较
            If Not String.IsNullOrWhiteSpace(checksum32) Then
                ' Both sides go through NormalizeChecksum, which does not pad. A MES value of
                ' '1A2B' therefore never equals a computed '00001A2B'; it must carry all eight
                ' digits.
                Dim calculatedChecksum As String = NormalizeChecksum(checksum32)
                ''检查校验码是否匹配
                If calculatedChecksum <> mesChecksum Then
                    Dim mssage As String = "STOP！Verify Checksum Error(ECM072)! " &
                    $"The BUFFER Checksum32 ({checksum32}) does not match the MES value ;Checksum:{mesChecksum}; for the valid data within the image file. " &
                    "Please verify and confirm the valid file before operating again."
                    ReportError(Lang("打开错误", "Open Error"), mssage)
                    MsgBox(mssage, MsgBoxStyle.Exclamation, "MES " & mOpt.AppName)
                    ReportAlarm(Lang("用户已阅读以上报错的警告信息并确认。", "The User has Read and Confirmed the above Warning Message.") & "   (" & Now.ToString & ")")
                    Return False
                End If
            End If
            ''如果没有直接提供 checksum32 或者强制重新计算，则计算缓冲区的 checksum32
            If String.IsNullOrWhiteSpace(checksum32) OrElse reCalc Then
                ' The computed sum comes from CalcChecksum32_Buffer0's default path under
                ' ModuleDLL.gcBasePath\Buf, not from mOpt.BufferPath.
                checksum32 = CalcChecksum32_Buffer0(False, "", False)
                Dim calculatedChecksum As String = NormalizeChecksum(checksum32)
                If calculatedChecksum <> mesChecksum Then
                    Dim mssage As String = "STOP！Verify Checksum Error(ECM073)! " &
                    $"The BUFFER Checksum32 ({checksum32}) does not match the MES value ;Checksum:{mesChecksum}; for the valid data within the image file. " &
                    "Please verify and confirm the valid file before operating again."
                    ReportError(Lang("打开错误", "Open Error"), mssage)
                    MsgBox(mssage, MsgBoxStyle.Exclamation, "MES " & mOpt.AppName)
                    ReportAlarm(Lang("用户已阅读以上报错的警告信息并确认。", "The User has Read and Confirmed the above Warning Message.") & "   (" & Now.ToString & ")")
                    Return False
                End If
            End If
            mRep.Info = $"Verify Checksum OK. The BUFFER Checksum32 ({checksum32}) matchs the MES value ;Checksum:{mesChecksum}; for the valid data within the image file."
            ReportAlarm(mRep.Info)
            Return True
        Catch ex As Exception
            Dim mssage As String = "STOP！Verify Checksum Error(ECM074)! " & $"Verify Checksum Error(ECM074)! System Infomation: {ex}"
            ReportError(Lang("打开错误", "Open Error"), mssage)
            MsgBox(mssage, MsgBoxStyle.Exclamation, "MES " & mOpt.AppName)
            ReportAlarm(Lang("用户已阅读以上报错的警告信息并确认。", "The User has Read and Confirmed the above Warning Message.") & "   (" & Now.ToString & ")")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Strips a leading '0x', upper-cases the text, and keeps at most the last 8 characters.
    ''' Example: '0x1234abcd9' becomes '234ABCD9'. Surrounding spaces are not trimmed.
    ''' </summary>
    Private Function NormalizeChecksum(ByVal checksum As String) As String
        If String.IsNullOrWhiteSpace(checksum) Then Return ""
        ''去除可能的 "0x" 前缀
        If checksum.StartsWith("0x", System.StringComparison.OrdinalIgnoreCase) Then
            checksum = checksum.Substring(2)
        End If
        ''将校验码转换为大写，并确保不会超过 8 位（取最后8位）
        checksum = checksum.ToUpper()
        If checksum.Length > 8 Then
            checksum = checksum.Substring(checksum.Length - 8)
        End If
        Return checksum
    End Function

    ''' <summary>
    ''' Sums every byte of filePath (default buffer0.buf under mOpt.BufferPath) as an unsigned
    ''' 64-bit value in sequential 4 MiB reads. The result is 16 hex digits, or by default its low
    ''' 32 bits as 8 digits. An error or a cancel returns an empty string.
    ''' </summary>
    Friend Function CalcChecksum32_Buffer0_NOR_OLD_OK(Optional ByVal X16 As Boolean = False, Optional ByVal filePath As String = "", Optional ByVal repTips As Boolean = False) As String
        If repTips = True Then ReportStart(Lang("计算校验码", "Calculating"), Lang("正在计算校验码 ", "Calc BUFFER Checksum ") & "(Checksum64)...")
        mCancel = False
        Dim startTime As Integer = My.Computer.Clock.TickCount
        Dim checksum As ULong = 0
        Dim blockSize As Integer = 4194304 '4MB
        Try
            If filePath = "" Then filePath = mOpt.BufferPath & "\" & "buffer0.buf"
            If Not IO.File.Exists(filePath) Then
                ReportError(Lang("文件错误", "File Error"), Lang("找不到文件: ", "File not found: ") & filePath)
                Return ""
            End If
            Dim checksumStr As String
            Using fs As FileStream = New IO.FileStream(filePath, FileMode.Open, FileAccess.Read)
                Dim fileLen As Long = fs.Length
                Dim oneBlock(blockSize - 1) As Byte
                Dim bytesRead As Integer, addrBuffer As Long = 0
                While addrBuffer < fileLen
                    bytesRead = fs.Read(oneBlock, 0, blockSize)
                    Dim prog As Integer
                    For i As Integer = 0 To bytesRead - 1
                        checksum += oneBlock(i) '累加计算文件中所有字节的总和
                    Next
                    addrBuffer += bytesRead
                    '进度报告每 5% 更新一次
                    prog = CInt(addrBuffer * 100 / fileLen)
                    ' Progress is sent only when the percentage after a read is a multiple of 5,
                    ' so a file smaller than one read sends only the final 100.
                    If prog Mod 5 = 0 Then
                        mRep.Prog = prog
                        Report()
                    End If
                    If mCancel Then
                        ReportCancel()
                        Return ""
                    End If
                End While
            End Using
            '(64 - bit)
            checksumStr = ""
            If X16 Then
                checksumStr &= checksum.ToString("X16")
            Else
                ' Example: a sum of 123456789h returns '23456789', or '0000000123456789' with X16.
                Dim checksum_32 As UInteger = CUInt(checksum And &HFFFFFFFFUL)
                checksumStr &= checksum_32.ToString("X8")
            End If
            mRep.Prog = 100
            mRep.Times = (My.Computer.Clock.TickCount - startTime) / 1000
            If repTips = True Then ReportSuccess(Lang("计算成功", "Calc Success"), Lang("计算校验码成功", "Calculate buffer checksum successfully"))
            Return checksumStr
        Catch ex As Exception
            ReportAlarm("System Error: " & ex.ToString)
            Dim alarm As String = Lang("计算校验码失败(ECCS001)，请重启软件后重新操作 (", "Failed to calculate the checksum (ECCS001),Please restart the software and operate again (") & "V3.5.07.30)."
            ReportError(Lang("操作错误", "Operation error"), alarm)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Delegates to CalcFileChecksum over the whole file, defaulting to buffer0.buf under
    ''' ModuleDLL.gcBasePath\Buf. The 64-bit form has its separating space removed, so '00000001
    ''' 23456789' becomes '0000000123456789'. Any failure returns an empty string.
    ''' </summary>
    Friend Function CalcChecksum32_Buffer0(Optional ByVal X16 As Boolean = False, Optional ByVal filePath As String = "", Optional ByVal repTips As Boolean = False) As String
        Try
            If repTips = True Then ReportStart(Lang("计算校验码", "Calculating"), Lang("正在计算校验码 ", "Calc BUFFER Checksum ") & "(Checksum64)...")
            If String.IsNullOrEmpty(filePath) Then
                filePath = System.IO.Path.Combine(ModuleDLL.gcBasePath, "Buf", "buffer0.buf")
            End If
            Dim result As String = ""
            Dim is64Bit As Boolean = X16
            Dim success As Boolean = CalcFileChecksum(filePath, result, 0, 0, repTips, is64Bit)
            If success Then
                Return If(is64Bit, result.Replace(" ", ""), result)
            Else
                Return ""
            End If
        Catch ex As Exception
            ReportError("System Error", $"Calc BUFFER Checksum Exception: {ex}")
            Return ""
        End Try
    End Function


End Class
