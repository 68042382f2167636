Imports System.IO

Friend Module TestFolder
    Friend Function Create() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "BranoMexTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
