''' <summary>
''' Runs the INI and disk-space helpers against files in the per-test temp folder. A repeated
''' WriteINI must replace a key's value, and section and key names must match regardless of case and
''' surrounding spaces. A missing key, section or file must give the default, or "" when no default
''' is given. GetDiskFreeSpace must give 0 for a path that does not exist.
''' </summary>
Public Class CommonTests
    Inherits TempDirTest

    <Fact>
    Public Sub IniWritesReadsAndUpdatesKeysInSections()
        Dim fn As String = Path.Combine(dir, "set.ini")
        Assert.NotEqual(0L, WriteINI("Port", "Name", "COM3", fn))
        Assert.NotEqual(0L, WriteINI("App", "Lang", "English", fn))
        Assert.NotEqual(0L, WriteINI("Port", "Baud", "9600", fn))
        Assert.NotEqual(0L, WriteINI("Port", "Name", "COM12", fn))
        Assert.Equal("COM12", GetINI("Port", "Name", "x", fn))
        Assert.Equal("9600", GetINI("port", " baud ", fn))
        Assert.Equal("English", GetINI("App", "Lang", fn))
        Assert.Equal("none", GetINI("App", "Missing", "none", fn))
        Assert.Equal("", GetINI("Nope", "Name", fn))
        Assert.Equal("dflt", GetINI("Port", "Name", "dflt", Path.Combine(dir, "missing.ini")))
    End Sub

    <Fact>
    Public Sub DiskFreeSpaceOfAFolderAndOfAMissingPath()
        Dim free, total, totalFree As Long
        Assert.NotEqual(0L, GetDiskFreeSpace(dir, free, total, totalFree))
        Assert.True(total >= totalFree AndAlso totalFree >= free AndAlso free > 0)
        Assert.Equal(0L, GetDiskFreeSpace(Path.Combine(dir, "no", "such"), free, total, totalFree))
    End Sub
End Class
