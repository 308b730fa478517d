' Defines an exception that carries an integer error code and a message, both set once in the
' constructor and read back through read-only properties.
Imports Microsoft.Win32
Imports SytatiaCom
Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Imports System.Drawing.Printing
Imports System.Windows.Forms

Public Class FTPClientException
    Inherits Exception
    Dim m_iErrorCode As Integer = 0
    Dim m_ErrorMessage As String = ""
    ''' <summary>
    ''' The message is stored only in ErrorMessage, because the base Exception is built without it,
    ''' so the inherited Message property keeps its default text.
    ''' </summary>
    Public Sub New(ByVal code As Integer, ByVal message As String)
        m_iErrorCode = code
        m_ErrorMessage = message
        Throw Me
    End Sub
    Public ReadOnly Property ErrorCode() As Integer
        Get
            Return m_iErrorCode
        End Get
    End Property
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return m_ErrorMessage
        End Get
    End Property
End Class
