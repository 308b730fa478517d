' Stand-in for Windows' COM server "Shell.Application" (Microsoft Shell Controls And Automation,
' Shell32), which can't be had here. Only what the program calls: NameSpace of a folder or a zip
' file, its Items, and CopyHere, which unpacks a zip file's items into the folder.
Imports System.Runtime.InteropServices

Namespace Shell32

    Public Interface IShellDispatch2
        Function [NameSpace](vDir As Object) As Folder
    End Interface

    Public Interface Folder
        ReadOnly Property Items As Object
        Sub CopyHere(vItem As Object, vOptions As Object)
    End Interface

    <ProgId("Shell.Application")>
    Public Class ShellApplication
        Implements IShellDispatch2

        Public Function [NameSpace](vDir As Object) As Folder Implements IShellDispatch2.NameSpace
            Return New ShellFolder With {.Path = CStr(vDir)}
        End Function
    End Class

    Public Class ShellFolder
        Implements Folder
        Public Path As String

        ''' <summary>The items of a zip file: the zip file itself, which CopyHere unpacks.</summary>
        Public ReadOnly Property Items As Object Implements Folder.Items
            Get
                Return Me
            End Get
        End Property

        Public Sub CopyHere(vItem As Object, vOptions As Object) Implements Folder.CopyHere
            IO.Compression.ZipFile.ExtractToDirectory(CType(vItem, ShellFolder).Path, Path)
        End Sub
    End Class

End Namespace
