''' <summary>
''' Gives each test a new folder of its own, removed after it.
''' </summary>
Public MustInherit Class TempDirTest
    Implements IDisposable
    Protected ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "up" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub
End Class
