''' <summary>
''' Holds program-wide constants and shared settings: a version string and suffix, a table of area
''' names, the application name read at run time, an info text, and AppIniStructure. AppIniStructure
''' is a serializable value type of String, Integer and Boolean fields, declared with Dim and
''' therefore public. It has no logic or constructor, so each copy starts with zeros, False and
''' Nothing until code assigns its fields.
''' </summary>
Module ModuleFile
    '-------------------------------------------------------------------------------------------:
    '程序版本

    '2017/02/27 V3.5.07.30.a
    ' 1.重新初始化更新文件目录
    '-------------------------------------------------------------------------------------------:
    '# 程序信息
    '-
    ' # 程序常量
    Friend Const gcAppVersion = "V3.5.07.30"
    Friend Const gcAppVerDay = ".a"

    ''' <summary>
    ''' The array has nine entries, and indexes 5 to 8 are empty strings.
    ''' </summary>
    Friend gAreaName() As String = {"USER ", "CE1 ", "CE2 ", "CE3 ", "PART", "", "", "", ""}

    ''' <summary>
    ''' This value is read from the executing assembly's name, so it follows the built assembly
    ''' rather than a literal.
    ''' </summary>
    Friend gcAppName As String = Reflection.Assembly.GetExecutingAssembly.GetName.Name
    Friend gcAppInfo As String = "Support specified device. Already initialized the APP settings."

    '-
    ' # 程序设置结构
    <Serializable()> _
    Friend Structure AppIniStructure
        '@ 程序名称，判断标识符，勿改动
        Dim AppName As String
        '@ 版本信息
        Dim AppVersion As Integer
        '@ 程序是否初始化
        Dim AppInit As Boolean
        '@ 版本信息
        Dim AppRelease As String
        '@ 程序说明
        Dim AppInfo As String

        '@  自动烧录模式，0-手动 1-单文件，2-多文件，99-列表（VB自由模式）
        Dim AutoMode As Integer
        '@  编程器型号，0-930U1，1-930U2
        Dim ProNo As Integer
        '@  适配器序号，适用于打印
        Dim AdNo As Integer

        '@  校验ID
        Dim CheckId As Boolean
        '@  校验UID一线式地址
        Dim CheckUid As Boolean
        '@  检查坏块
        Dim CheckBadBlock As Boolean
        '@  检查坏块是否单字节判断
        Dim CheckBadBlockByOne As Boolean

        '@  检查空
        Dim Blank As Boolean
        '@  检查空块数量
        Dim BlankBlocks As Integer

        '@  擦除
        Dim BlankErase As Boolean
        '@  全部擦除（包括坏块和EE标记）
        Dim EraseAll As Boolean
        '@  擦除次数
        Dim EraseCount As Integer
        '@  每次之后检查坏块
        Dim EraseCheckBadBlock As Boolean
        '@  每次之后检查空
        Dim EraseBlank As Boolean
        '@  每次之后检查空块数量
        Dim EraseBlankBlocks As Integer

        '@  写入
        Dim Program As Boolean
        '@  写入校验
        Dim ProgramVerify As Boolean
        '@  写入重试
        Dim ProgramRetry As Boolean
        '@  写入重试次数
        Dim ProgramRetryCount As Integer
        '@  验证校验
        Dim Verify As Boolean
        '@  快速校验，单独将二进制码与芯片逐片逐个对比
        Dim VerifyFast As Boolean
        Dim VerifyA As Boolean

        ' 最后操作
        '@  最后擦除
        Dim EraseLast As Boolean
        '@  最后擦除次数
        Dim EraseLastCount As Integer
        '@  最后检查空
        Dim BlankLast As Boolean
        '@  最后检查空块数量
        Dim BlankLastBlocks As Integer

    End Structure

End Module
