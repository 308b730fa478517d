' Holds shared definitions and two helpers for the EDI class. Three enums with implicit or
' explicit integer values name GLN roles, EDI message variants and the EAN source, and two
' delegate types give the shapes for log messages and progress updates. GS1LetterString turns a
' string of two-digit pairs into characters, one character per pair. GetStreckeLager looks up a
' GLN in FK_Kunde and then FK_Anschrift and returns one web column from the first table and column
' group that matches. On a lookup exception it raises Message, sets er and returns Nothing.
Imports System.Xml.Serialization
Imports System.Linq
Imports System.Data
Imports Renci.SshNet


Partial Public Class EDI

    Public Enum GLNTyp
        ''' <summary>
        ''' Members take implicit values 0 to 6 in declared order, so inserting or reordering
        ''' members changes the number behind every later name.
        ''' </summary>
        Renchnungsempf
        Warenempf
        Warenendempf
        Eigene
        Käufer
        LiefNrbeiKd
        Lieferant
    End Enum

    Public Enum EDITyp
        ''' <summary>
        ''' Implicit values are D96A = 0, D96B = 1 and D01B = 2; any stored or compared number
        ''' depends on this order.
        ''' </summary>
        D96A
        D96B
        D01B
    End Enum

    ' EAN source setting (registry "EAN"): 0 = szHauptbarcode, 1 to 6 = szUserdefined1 to 6.
    Public Enum EANTyp
        Artikel = 0
        AS1 = 1
        AS2 = 2
        AS3 = 3
        AS4 = 4
        AS5 = 5
        AS6 = 6
    End Enum

    ''' <summary>
    ''' Handlers get a message text, a second string for a line (passed as "" by GetStreckeLager)
    ''' and an icon from frmTransferImport.LogIcons.
    ''' </summary>
    Public Delegate Sub MessageEventHandler(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)
    ''' <summary>
    ''' Handlers get two integers, max and inc; no code here raises an event of this type.
    ''' </summary>
    Public Delegate Sub ProgressBarEventHandler(ByVal max As Integer, ByVal inc As Integer)

#Region "Ereignisse"

#End Region

#Region "Funktionen für die D96A Zeilenmodi"

    ''' <summary>
    ''' Decodes each pair as a number from 00 to 99 and appends one character per pair. Pairs 00 to
    ''' 94 give the character whose code is the pair plus 32, so "3334" gives "AB" and "16" gives
    ''' "0". The return variable is never set before the loop, so an empty or one-character Code
    ''' returns Nothing rather than "". A null Code throws on Code.Length.
    ''' </summary>
    Public Function GS1LetterString(ByVal Code As String) As String

        ' Holds only the current pair and is overwritten on every pass.
        Dim Helper As String = String.Empty

        ' Integer division drops a trailing odd digit, so a length of 5 gives 2 pairs and a length
        ' of 3 gives 1 pair.
        For i As Integer = 1 To Code.Length \ 2
            ' Pair i starts at offset (i - 1) * 2, so for "331634" pass 2 reads "16" at offset 2
            ' and pass 3 reads "34" at offset 4.
            Helper = Code.Substring((i - 1) * 2, 2)
            ' A pair with no matching Case, such as one with a letter or a space, adds nothing, so
            ' the result can be shorter than Length \ 2 with no error.
            Select Case Helper
                Case "00"
                    ' Appending with & to a return value that is still Nothing yields just the new
                    ' character, so the first matched pair starts the string.
                    GS1LetterString = GS1LetterString & " "
                Case "01"
                    GS1LetterString = GS1LetterString & "!"
                Case "02"
                    GS1LetterString = GS1LetterString & """"
                Case "03"
                    GS1LetterString = GS1LetterString & "#"
                Case "04"
                    GS1LetterString = GS1LetterString & "$"
                Case "05"
                    GS1LetterString = GS1LetterString & "%"
                Case "06"
                    GS1LetterString = GS1LetterString & "&"
                Case "07"
                    GS1LetterString = GS1LetterString & "'"
                Case "08"
                    GS1LetterString = GS1LetterString & "("
                Case "09"
                    GS1LetterString = GS1LetterString & ")"
                Case "10"
                    GS1LetterString = GS1LetterString & "*"
                Case "11"
                    GS1LetterString = GS1LetterString & "+"
                Case "12"
                    GS1LetterString = GS1LetterString & ","
                Case "13"
                    GS1LetterString = GS1LetterString & "-"
                Case "14"
                    GS1LetterString = GS1LetterString & "."
                Case "15"
                    GS1LetterString = GS1LetterString & "/"
                Case "16"
                    ' Pairs 16 to 25 give the digits 0 to 9, still following the plus-32 rule (16
                    ' + 32 = 48, the code of "0").
                    GS1LetterString = GS1LetterString & "0"
                Case "17"
                    GS1LetterString = GS1LetterString & "1"
                Case "18"
                    GS1LetterString = GS1LetterString & "2"
                Case "19"
                    GS1LetterString = GS1LetterString & "3"
                Case "20"
                    GS1LetterString = GS1LetterString & "4"
                Case "21"
                    GS1LetterString = GS1LetterString & "5"
                Case "22"
                    GS1LetterString = GS1LetterString & "6"
                Case "23"
                    GS1LetterString = GS1LetterString & "7"
                Case "24"
                    GS1LetterString = GS1LetterString & "8"
                Case "25"
                    GS1LetterString = GS1LetterString & "9"
                Case "26"
                    GS1LetterString = GS1LetterString & ":"
                Case "27"
                    GS1LetterString = GS1LetterString & ";"
                Case "28"
                    GS1LetterString = GS1LetterString & "<"
                Case "29"
                    GS1LetterString = GS1LetterString & "="
                Case "30"
                    GS1LetterString = GS1LetterString & ">"
                Case "31"
                    GS1LetterString = GS1LetterString & "?"
                Case "32"
                    GS1LetterString = GS1LetterString & "@"
                Case "33"
                    ' Pairs 33 to 58 give "A" to "Z" (33 + 32 = 65) and pairs 65 to 90 give "a" to
                    ' "z".
                    GS1LetterString = GS1LetterString & "A"
                Case "34"
                    GS1LetterString = GS1LetterString & "B"
                Case "35"
                    GS1LetterString = GS1LetterString & "C"
                Case "36"
                    GS1LetterString = GS1LetterString & "D"
                Case "37"
                    GS1LetterString = GS1LetterString & "E"
                Case "38"
                    GS1LetterString = GS1LetterString & "F"
                Case "39"
                    GS1LetterString = GS1LetterString & "G"
                Case "40"
                    GS1LetterString = GS1LetterString & "H"
                Case "41"
                    GS1LetterString = GS1LetterString & "I"
                Case "42"
                    GS1LetterString = GS1LetterString & "J"
                Case "43"
                    GS1LetterString = GS1LetterString & "K"
                Case "44"
                    GS1LetterString = GS1LetterString & "L"
                Case "45"
                    GS1LetterString = GS1LetterString & "M"
                Case "46"
                    GS1LetterString = GS1LetterString & "N"
                Case "47"
                    GS1LetterString = GS1LetterString & "O"
                Case "48"
                    GS1LetterString = GS1LetterString & "P"
                Case "49"
                    GS1LetterString = GS1LetterString & "Q"
                Case "50"
                    GS1LetterString = GS1LetterString & "R"
                Case "51"
                    GS1LetterString = GS1LetterString & "S"
                Case "52"
                    GS1LetterString = GS1LetterString & "T"
                Case "53"
                    GS1LetterString = GS1LetterString & "U"
                Case "54"
                    GS1LetterString = GS1LetterString & "V"
                Case "55"
                    GS1LetterString = GS1LetterString & "W"
                Case "56"
                    GS1LetterString = GS1LetterString & "X"
                Case "57"
                    GS1LetterString = GS1LetterString & "Y"
                Case "58"
                    GS1LetterString = GS1LetterString & "Z"
                Case "59"
                    GS1LetterString = GS1LetterString & "["
                Case "60"
                    GS1LetterString = GS1LetterString & "\"
                Case "61"
                    GS1LetterString = GS1LetterString & "]"
                Case "62"
                    GS1LetterString = GS1LetterString & "^"
                Case "63"
                    GS1LetterString = GS1LetterString & "_"
                Case "64"
                    GS1LetterString = GS1LetterString & "`"
                Case "65"
                    GS1LetterString = GS1LetterString & "a"
                Case "66"
                    GS1LetterString = GS1LetterString & "b"
                Case "67"
                    GS1LetterString = GS1LetterString & "c"
                Case "68"
                    GS1LetterString = GS1LetterString & "d"
                Case "69"
                    GS1LetterString = GS1LetterString & "e"
                Case "70"
                    GS1LetterString = GS1LetterString & "f"
                Case "71"
                    GS1LetterString = GS1LetterString & "g"
                Case "72"
                    GS1LetterString = GS1LetterString & "h"
                Case "73"
                    GS1LetterString = GS1LetterString & "i"
                Case "74"
                    GS1LetterString = GS1LetterString & "j"
                Case "75"
                    GS1LetterString = GS1LetterString & "k"
                Case "76"
                    GS1LetterString = GS1LetterString & "l"
                Case "77"
                    GS1LetterString = GS1LetterString & "m"
                Case "78"
                    GS1LetterString = GS1LetterString & "n"
                Case "79"
                    GS1LetterString = GS1LetterString & "o"
                Case "80"
                    GS1LetterString = GS1LetterString & "p"
                Case "81"
                    GS1LetterString = GS1LetterString & "q"
                Case "82"
                    GS1LetterString = GS1LetterString & "r"
                Case "83"
                    GS1LetterString = GS1LetterString & "s"
                Case "84"
                    GS1LetterString = GS1LetterString & "t"
                Case "85"
                    GS1LetterString = GS1LetterString & "u"
                Case "86"
                    GS1LetterString = GS1LetterString & "v"
                Case "87"
                    GS1LetterString = GS1LetterString & "w"
                Case "88"
                    GS1LetterString = GS1LetterString & "x"
                Case "89"
                    GS1LetterString = GS1LetterString & "y"
                Case "90"
                    GS1LetterString = GS1LetterString & "z"
                Case "91"
                    GS1LetterString = GS1LetterString & "{"
                Case "92"
                    GS1LetterString = GS1LetterString & "|"
                Case "93"
                    GS1LetterString = GS1LetterString & "}"
                Case "94"
                    ' Pair 94 is the last one that follows the plus-32 rule, giving "~" (code
                    ' 126).
                    GS1LetterString = GS1LetterString & "~"
                Case "95"
                    ' From 95 on the plus-32 rule stops: 95 to 99 give "Ã", "Ä", "Å", "Æ" and "Ç"
                    ' rather than codes 127 to 131.
                    GS1LetterString = GS1LetterString & "Ã"
                Case "96"
                    GS1LetterString = GS1LetterString & "Ä"
                Case "97"
                    GS1LetterString = GS1LetterString & "Å"
                Case "98"
                    GS1LetterString = GS1LetterString & "Æ"
                Case "99"
                    GS1LetterString = GS1LetterString & "Ç"
            End Select
        Next i

    End Function

#End Region

    ''' <summary>
    ''' Checks three column groups in a fixed order and stops at the first whose existence check
    ''' passes: FK_Kunde address columns, then FK_Kunde delivery columns, then FK_Anschrift address
    ''' columns. It returns that row group's web column, or Nothing if no group matches or an
    ''' exception occurs.
    ''' </summary>
    Private Function GetStreckeLager(ByVal GLN As String) As String

        ' Stays Nothing unless a branch assigns it, so a GLN found in no table returns Nothing.
        Dim Value As String = Nothing
        ' A null GLN becomes "", and each single quote is doubled so it stays inside the quoted
        ' SQL literals built below; "12'3" becomes "12''3".
        Dim SqlGLN As String = If(GLN, "").Replace("'", "''")

        Try

            ' The existence check covers only Anschrift_Zusatz and Anschrift_Ansprech. A GLN
            ' stored only in an szUserdefined column fails it and goes on to the delivery and
            ' FK_Anschrift checks.
            If lc.CheckExistance("FK_Kunde", "Anschrift_Zusatz = '" & SqlGLN & "' OR Anschrift_Ansprech = '" & SqlGLN & "'") = True Then
                ' Once the check passes, this WHERE also accepts matches in szUserdefined1 to 6,
                ' so the value returned can come from any row meeting one of the eight conditions.
                Value = lc.GetValue("SELECT Anschrift_Web FROM FK_Kunde WHERE " &
                    "Anschrift_Zusatz = '" & SqlGLN & "' OR " &
                    "Anschrift_Ansprech = '" & SqlGLN & "' OR " &
                    "szUserdefined1 = '" & SqlGLN & "' OR " &
                    "szUserdefined2 = '" & SqlGLN & "' OR " &
                    "szUserdefined3 = '" & SqlGLN & "' OR " &
                    "szUserdefined4 = '" & SqlGLN & "' OR " &
                    "szUserdefined5 = '" & SqlGLN & "' OR " &
                    "szUserdefined6 = '" & SqlGLN & "'")
            ElseIf lc.CheckExistance("FK_Kunde", "Liefer_Zusatz = '" & SqlGLN & "' OR Liefer_Ansprech = '" & SqlGLN & "'") = True Then
                ' Reached only when no FK_Kunde row matched on the address columns; reads the
                ' delivery web column using the delivery columns in both the check and the query.
                Value = lc.GetValue("SELECT Liefer_Web FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlGLN & "' OR Liefer_Ansprech = '" & SqlGLN & "'")
            ElseIf lc.CheckExistance("FK_Anschrift", "Anschrift_Zusatz = '" & SqlGLN & "' OR Anschrift_Ansprech = '" & SqlGLN & "'") = True Then
                ' The last fallback searches the FK_Anschrift table with the same two address
                ' columns as the first check.
                Value = lc.GetValue("SELECT Anschrift_Web FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlGLN & "' OR Anschrift_Ansprech = '" & SqlGLN & "'")
            End If

        Catch ex As Exception
            ' Logs the unescaped GLN with an error icon and sets er before returning Nothing.
            ' Callers therefore get the same Nothing as for an unknown GLN and can only tell the
            ' two apart through er.
            RaiseEvent Message("Adressfehler erkannt, GLN " + GLN, "", frmTransferImport.LogIcons.Error)
            er = True
            Return Nothing
        End Try

        ' Returns whatever the selected query gave, or Nothing when none of the three checks
        ' passed.
        Return Value

    End Function

End Class
