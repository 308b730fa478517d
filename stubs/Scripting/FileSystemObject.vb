' Stand-in for Windows' COM server "Scripting.FileSystemObject" (Microsoft Scripting Runtime),
' which can't be had here: only FileExists, which the program calls.
Imports System.Runtime.InteropServices

Namespace Scripting

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function FileExists(FileSpec As String) As Boolean
            Return IO.File.Exists(FileSpec)
        End Function
    End Class

End Namespace
