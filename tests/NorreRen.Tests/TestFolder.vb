Imports System.IO
Imports Xunit

' Environment.CurrentDirectory is one for the whole process: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program reads and writes its files in Environment.CurrentDirectory: each test runs in a
''' fresh temporary folder and goes back afterwards. The program joins its paths with "\", which
''' on Linux makes names such as "folder\Panel.bin" beside the folder; they are removed too.
''' </summary>
Public Class TestFolder
    Implements IDisposable
    Private ReadOnly mOld As String = Environment.CurrentDirectory
    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "NorreRenTest" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path)
        Environment.CurrentDirectory = Path
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = mOld
        Directory.Delete(Path, True)
        For Each aFile In Directory.GetFiles(IO.Path.GetTempPath())
            If aFile.StartsWith(Path & "\") Then File.Delete(aFile)
        Next
    End Sub
End Class
