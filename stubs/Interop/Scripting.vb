' Small working replacement for the Windows Scripting runtime's FileSystemObject (scrrun), written from the program's callers.
Namespace Scripting

    Public Class FileSystemObjectClass
        Public Sub CopyFolder(Source As String, Destination As String, Optional OverWriteFiles As Boolean = True)
            If Destination.EndsWith("\") OrElse Destination.EndsWith("/") Then Destination = IO.Path.Combine(Destination, IO.Path.GetFileName(Source))
            IO.Directory.CreateDirectory(Destination)
            For Each file As String In IO.Directory.GetFiles(Source)
                IO.File.Copy(file, IO.Path.Combine(Destination, IO.Path.GetFileName(file)), OverWriteFiles)
            Next
            For Each folder As String In IO.Directory.GetDirectories(Source)
                CopyFolder(folder, IO.Path.Combine(Destination, IO.Path.GetFileName(folder)), OverWriteFiles)
            Next
        End Sub
    End Class

End Namespace
