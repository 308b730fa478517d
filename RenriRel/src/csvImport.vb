' Opens CSV data, either from a file path or from the stream behind a StreamWriter, as one shared
' StreamReader. The encoding comes from the license type and the selected profile's encoding
' setting. The close method then closes that same reader. ReadStream instead reads a whole file
' into a string through its own reader and leaves the shared one untouched.
Imports System.Text
Imports System.ComponentModel
Imports System.IO
Imports LexCom.CustomMessageBox
Imports Sap.Data.SQLAnywhere
Imports LexCom.Base

Partial Public Class csvImport
    ''' <summary>
    ''' Reader assigned by either Open overload and closed by close.
    ''' </summary>
    Private stream As StreamReader
    Private sqlite As sqlite
    Private _tmpArtikelBezeichnung As String
    Private _tmpArtikelWarengruppe As String
    Private _tmpEK As Double
    Private _tmpVK As Double
    Private _tmpEVKStamm As Boolean
    Private txt As String

    Public Event Message As MessageEventHandler

    Public Function Open(ByVal path As String) As Boolean
        Try
            ' When LicenseType equals "2", UTF-8 is used and the profile's Dateicodierung is
            ' ignored.
            If Main.lic.License.LicenseType = CStr(2) Then
                stream = New StreamReader(path, Encoding.UTF8, True)
            Else
                ' Values 0, 1 and 2 pick the system default, UTF-8 or ASCII. Because the detect
                ' flag is True, a byte order mark in the data overrides the chosen encoding.
                Select Case Main.selectedProfile.Dateicodierung
                    Case 0
                        stream = New StreamReader(path, Encoding.Default, True)
                    Case 1
                        stream = New StreamReader(path, Encoding.UTF8, True)
                    Case 2
                        stream = New StreamReader(path, Encoding.ASCII, True)
                End Select
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Function Open(ByVal writer As StreamWriter) As Boolean
        Try
            ' Rewinds the stream so reading starts at the first written byte instead of where
            ' writing stopped.
            writer.BaseStream.Position = 0
            If Main.lic.License.LicenseType = CStr(2) Then
                stream = New StreamReader(writer.BaseStream, Encoding.UTF8, True)
            Else
                Select Case Main.selectedProfile.Dateicodierung
                    Case 0
                        stream = New StreamReader(writer.BaseStream, Encoding.Default, True)
                    Case 1
                        stream = New StreamReader(writer.BaseStream, Encoding.UTF8, True)
                    Case 2
                        stream = New StreamReader(writer.BaseStream, Encoding.ASCII, True)
                End Select
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Chooses UTF-8 or the system default only by license type. It returns Nothing if the file
    ''' cannot be opened and closes its reader after reading everything.
    ''' </summary>
    Public Function ReadStream(path As String) As String
        Dim Reader As StreamReader
        Try
            If Main.lic.License.LicenseType = CStr(2) Then
                Reader = New StreamReader(path, Encoding.UTF8, True)
            Else
                Reader = New StreamReader(path, Encoding.Default, True)
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        ReadStream = Reader.ReadToEnd()
        Reader.Close()

        Return ReadStream
    End Function

    ''' <summary>
    ''' Closing the reader also closes its underlying stream, including the StreamWriter's base
    ''' stream.
    ''' </summary>
    Public Sub close()
        stream.Close()
    End Sub

End Class
