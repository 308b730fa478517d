''' <summary>
''' Pairs an FTP error code with its message text; TransferMode chooses Ascii or Binary.
''' </summary>
Public Structure FTPError
    Public Code As Integer
    Public Message As String
End Structure

Public Enum TransferMode
    Ascii = 0
    Binary = 1
End Enum
