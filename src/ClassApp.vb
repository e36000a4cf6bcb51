Imports UP2013Module

''' <summary>
''' The class the host creates. It hands the host's settings to one ClassFile, runs the named
''' operation once the App's gate CheckAppRmi lets it, and relays every ClassFile report.
''' </summary>
Public Class ClassApp
    ''' <summary>
    ''' The one ClassFile that every setter and operation works on. It is created with ClassApp and
    ''' never replaced, so every RunOper call runs on this same instance.
    ''' </summary>
    Private WithEvents mFile As New ClassFile
    ''' <summary>
    ''' The note is kept here as well as in mFile because SaveFileNormal takes it as an argument. It
    ''' stays "" until the host sets DataNote.
    ''' </summary>
    Private mDataNote As String = ""
    Public Event ReportApp(ByVal rep As String)

    ''' <summary>
    ''' RaiseEvent calls the host's handlers synchronously, inside the running ClassFile operation.
    ''' That lets a handler set Cancel while the operation is still going, as the cancel test does.
    ''' </summary>
    Private Sub mFile_ReportFile(ByVal rep As String) Handles mFile.ReportFile
        RaiseEvent ReportApp(rep)
    End Sub

    '@ 录入文件类型(gDataFileType)
    Public WriteOnly Property OpenFileType() As Integer
        Set(ByVal value As Integer)
            ' CType does no range check here. Any Integer becomes a gDataFileType value, and
            ' ClassFile decides what an unknown one does.
            mFile.OpenFileType = CType(value, ModuleOption.gDataFileType)
        End Set
    End Property
    Public WriteOnly Property IsCalcFileMd5() As Boolean
        Set(ByVal value As Boolean)
            mFile.IsCalcFileMd5 = value
        End Set
    End Property
    Public WriteOnly Property IsCalcFileSum32() As Boolean
        Set(ByVal value As Boolean)
            mFile.IsCalcFileSum32 = value
        End Set
    End Property
    Public WriteOnly Property IsCalcFileCrc32() As Boolean
        Set(ByVal value As Boolean)
            mFile.IsCalcFileCrc32 = value
        End Set
    End Property
    Public WriteOnly Property BufferEraseValue() As Byte
        Set(ByVal value As Byte)
            mFile.BufferEraseValue = value
        End Set
    End Property
    Public WriteOnly Property DataNote() As String
        Set(ByVal value As String)
            mDataNote = value
            mFile.DataNote = value
        End Set
    End Property
    Public WriteOnly Property Cancel() As Boolean
        Set(ByVal value As Boolean)
            mFile.Cancel = value
        End Set
    End Property
    Public WriteOnly Property Opt() As gOptionStructure
        Set(ByVal value As gOptionStructure)
            mFile.Opt = value
        End Set
    End Property

    ''' <summary>
    ''' 0 when the App may run with this device.
    ''' </summary>
    Public Function CheckApp(ByVal dev As gDeviceStructure, ByVal opt As gOptionStructure, ByRef note As String) As Integer
        ' The gate fills note with its reason. The tests expect 0 for an accepted App and device,
        ' and 2 for a refused one.
        Return CheckAppRmi(dev, opt, note)
    End Function

    ''' <summary>
    ''' Runs the ClassFile operation of that name and hands its options back in opt. An unknown name,
    ''' or a device or App that the gate refuses, runs nothing and gives False.
    ''' </summary>
    Public Function RunOper(ByVal oper As String, ByVal dev As gDeviceStructure, ByRef opt As gOptionStructure) As Boolean
        ' The gate runs before anything is handed to mFile, so a refused call leaves it untouched.
        ' The tests check that no buffer file appears. This overload passes no note, so the reason
        ' is lost here.
        If CheckAppRmi(dev, opt) <> 0 Then Return False
        ' Dev, Opt and Oper must be set before the dispatch below, because the operations read
        ' them from mFile rather than from arguments.
        mFile.Dev = dev
        mFile.Opt = opt
        mFile.Oper = oper
        Dim ok As Boolean
        Select Case oper
            Case "CreateBuffer"
                ok = mFile.CreateBuffer()
            Case "ClearBuffer"
                ok = mFile.ClearBuffer()
            ' The two names run the same method. Only the Oper value set above tells them apart.
            Case "OpenFile", "OpenWebFile"
                ok = mFile.OpenFile()
            Case "OpenFileNormal"
                ok = mFile.OpenFileNormal(opt.NoneBuffer)
            Case "SaveFile"
                ok = mFile.SaveFile()
            Case "SaveFileNormal"
                ' This uses the note stored by the DataNote setter, which is "" if the host never
                ' set it.
                ok = mFile.SaveFileNormal(mDataNote)
            Case "CalcChecksum"
                ok = mFile.CalcBufferCheckSum()
            Case "CalcChecksum32"
                ' The operation counts as done when the returned checksum text is not empty.
                ok = mFile.CalcChecksum32_Buffer0(False, "", True) <> ""
            Case "CalcFileMd5"
                ok = mFile.ReportCalcFileMd5(opt.FileName(0), "", True)
            Case "CheckDiskFreeSpace"
                ok = mFile.CheckDiskFreeSpace(opt.FileName(0), 0, opt.BufferPath, 0)
            Case Else
                ' Returning here skips the copy-back, so the caller's opt is left as passed. mFile
                ' still holds the dev, opt and oper just set.
                Return False
        End Select
        ' The options are copied back into the caller's ByRef opt whether ok is True or False.
        ' This is how results such as ChecksumValue and SelectAreaSize reach the host.
        opt = mFile.Opt
        Return ok
    End Function

    ''' <summary>
    ''' This passes straight through to ClassFile without the CheckAppRmi gate that RunOper applies.
    ''' </summary>
    Public Function GetImageInfo(ByVal fn As String, ByRef ver As Integer, ByRef partimageproject As Integer, ByRef types As String,
            ByRef manu As String, ByRef device As String, ByRef sizeall As Long, ByRef blocksize As Integer, ByRef sizeArea() As Long, ByRef area() As Boolean, ByRef Note As String) As Boolean
        Return mFile.GetImageInfo(fn, ver, partimageproject, types, manu, device, sizeall, blocksize, sizeArea, area, Note)
    End Function

    ''' <summary>
    ''' The tests expect the text's language to follow the Language of the options last handed in
    ''' through Opt.
    ''' </summary>
    Public Function GetAppAbout() As String()
        Return GetAppAboutSub()
    End Function
End Class
