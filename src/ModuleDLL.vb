''' <summary>
''' The shared module the host hands to every App: the program's folder, and the device, option and
''' report structures passed between the host and the App.
''' </summary>
Namespace Global.UP2013Module
    Public Module ModuleDLL
        '@ 程序文件目录，含 App\、Buf\、DAT\
        Public gcBasePath As String = UP2013FILE.My.Application.Info.DirectoryPath

        '@ 报告颜色
        Public Enum gColor
            Green = 0
            RedBg = 1
            CaurionD = 2
            BlueD = 3
        End Enum

        '@ 报告结果
        Public Enum gRes
            None = 0
            Wait = 1
            ResUnit = 2
            Undo = 3
            Cnl = 4
        End Enum

        '@ 器件结构
        Public Structure gDeviceStructure
            '@ 厂商
            Dim Manu As String
            '@ 型号
            Dim Device As String
            '@ 每个区域容量(USER, CE1, ...)
            Dim SizeNor() As Long
            '@ NAND 页、主区、备用区容量与块数
            Dim SizeNandPage() As Long
            Dim SizeNandMain() As Long
            Dim SizeNandSpare() As Long
            Dim SizeNandBlockSum() As Long
        End Structure

        '@ 操作参数结构
        Public Structure gOptionStructure
            Dim AppName As String
            Dim Language As String
            '@ 缓冲区目录
            Dim BufferPath As String
            Dim ProjectName As String
            Dim ImageName As String
            '@ Checksum32 或 Checksum64
            Dim ChecksumAlgo As String
            Dim ChecksumTotal As String
            '@ 每个区域的文件、选择、有效容量与校验码
            Dim FileName() As String
            Dim SelectArea() As Boolean
            Dim SelectAreaSize() As Long
            Dim ChecksumValue() As String
            '@ 不写入缓冲区
            Dim NoneBuffer As Boolean
        End Structure

        '@ 报告结构
        Public Structure gReportStructure
            Dim AppId As String
            Dim Oper As String
            Dim TipAll As String
            Dim Info As String
            Dim Log As String
            Dim ProgText As String
            Dim Ts As String
            Dim Res() As gRes
            Dim ResAll As gRes
            Dim Tip() As String
            Dim Color As gColor
            Dim Prog As Integer
            Dim Times As Single
        End Structure
    End Module
End Namespace
