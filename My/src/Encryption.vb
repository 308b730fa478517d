Imports System.Security.Cryptography


Public Class Encryption

    Private m_Decryptor As ICryptoTransform
    Private m_Encryptor As ICryptoTransform
    Private m_Xor(7) As Byte
    Private m_XorTemp(7) As Byte

    Private Sub memcpy(ByRef dest As Array, ByRef src As Array, ByVal offsetDest As Integer, ByVal offsetSrc As Integer, ByVal size As Integer)

        ' Copy array contents from 'offsetSrc' with length of 'size' to 'dest' array
        ' beginning at 'offsetDest'
        Dim i As Integer
        For i = 0 To size - 1
            dest.SetValue(src.GetValue(offsetSrc + i), offsetDest + i)
        Next
    End Sub

    Private Sub memset(ByRef dest As Array, ByVal value As Byte, ByVal offset As Byte, ByVal size As Integer)

        ' Set array content to 'value' beginning at 'offset' with length of 'size'
        Dim i As Integer
        For i = 0 To size - 1
            dest.SetValue(CType(value, Object), i + offset)
        Next
    End Sub

    Private Sub initCrypt()

        ' DES encrypt-/decryptor

        '        DES, CBC

        Dim ge As New DESCryptoServiceProvider
        Dim key() As Byte = {1, 2, 3, 4, 5, 6, 7, 8}
        Dim iv() As Byte = {0, 1, 2, 3, 4, 5, 6, 7}

        ge.Key = key
        ge.IV = iv
        ge.Padding = PaddingMode.None
        ge.Mode = CipherMode.CBC

        m_Decryptor = ge.CreateDecryptor
        m_Encryptor = ge.CreateEncryptor

    End Sub

    Private Function hex2byte(ByVal hex As String) As Byte()

        ' Convert hex string to byte array

        If hex.Length Mod 2 = 1 Then hex = "0" & hex

        Dim i As Integer
        Dim hexByte(hex.Length / 2 - 1) As Byte

        For i = 0 To hexByte.Length - 1
            hexByte.SetValue(Byte.Parse(hex.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber), i)
        Next

        Return hexByte
    End Function

    Private Function byte2hex(ByVal data As Byte()) As String

        ' Convert byte array into hex string

        Dim i As Integer
        Dim hex As String = ""

        For i = 0 To data.Length - 1
            Dim tmp As String = Convert.ToString(data.GetValue(i), 16)
            ' Add leading zeroes to numbers < 16, because Convert.ToString doesn't do
            ' that for us :(
            While tmp.Length < 2
                tmp = "0" & tmp
            End While
            hex &= tmp
        Next

        Return hex

    End Function

    Private Function byte2string(ByVal data As Byte()) As String

        ' Convert byte array into string

        Dim i As Integer
        Dim str As String = ""

        For i = 0 To data.Length - 1
            str &= Chr(data.GetValue(i))
        Next

        Return str
    End Function

    Private Function string2byte(data As String) As Byte()

        ' Convert string into byte array

        Dim i As Integer
        Dim [cbyte] As Byte
        Dim str(data.Length - 1) As Byte

        For i = 0 To data.Length - 1
            [cbyte] = Asc(data.Substring(i, 1))
            str.SetValue([cbyte], i)
        Next

        Return str
    End Function

    Public Function decodeString(encode As String) As String

        ' Decode string

        Try

            Dim crypt() As Byte = hex2byte(encode)
            Dim crypt_length As Integer = crypt.Length
            Dim plain_temp(7) As Byte
            Dim crypt_blocks As Integer
            Dim pass_len As Integer
            Dim pass_temp As Integer
            Dim pass(0) As Byte
            Dim writed As Integer
            Dim i As Integer

            ' If Encrypted String length is not a multplis of 8, exit
            If crypt_length Mod 8 <> 0 Then Return "Encode String not Valid"

            ' Number of 8 Byte Encrypted Blocks
            crypt_blocks = crypt_length >> 3

            ' Decoded password length
            pass_len = 0

            ' Decoded password length temp
            pass_temp = 0

            ' Decoded password writed position
            writed = 0
            i = 0

            ' Set IV  with 'chr(1)' * 8
            memset(m_Xor, 1, 0, 8)

            ' Copy first 8 Bytes of encrypted data to plain_temp
            memcpy(plain_temp, crypt, 0, 0, 8)

            Do While crypt_blocks
                crypt_blocks -= 1
                ' Save current encrypted 8 Byte block
                memcpy(m_XorTemp, plain_temp, 0, 0, 8)
                ' A fresh decryptor for each block: under Mono a reused CBC transform keeps its chain
                initCrypt()
                plain_temp = m_Decryptor.TransformFinalBlock(plain_temp, 0, plain_temp.Length)
                ' Decrypt 8 Byte Block

                ' Xor 8 Byte Block with IV
                For i = 0 To 7
                    plain_temp.SetValue(plain_temp.GetValue(i) Xor m_Xor.GetValue(i), i)
                Next i

                pass_temp += plain_temp.Length
                pass_len = plain_temp.Length

                If crypt_blocks = 0 Then
                    ' Writing last block

                    pass_len -= CInt(plain_temp.GetValue(7))

                End If

                ReDim Preserve pass(writed + pass_len - 1)

                ' Copy decrypted block to 'pass' at 'writed' with length of 'pass_len'

                memcpy(pass, plain_temp, writed, 0, pass_len)

                writed += pass_len
                ' Swap IV and current block


                memcpy(m_Xor, m_XorTemp, 0, 0, 8)


                ' Get next 8 Byte Block

                If crypt_length > pass_temp Then memcpy(plain_temp, crypt, 0, pass_temp, 8)

            Loop

            Return byte2string(pass)

        Catch ex As Exception

            Return "Encode String not Valid"

        End Try

    End Function

    Public Function encodeString(decode As String) As String

        ' Encode String
        Dim key() As Byte = string2byte(decode)
        Dim key_len As Integer = key.Length
        Dim crypt_temp(7) As Byte
        Dim crypt(0) As Byte
        Dim crypt_written As Integer
        Dim writed As Integer
        Dim added As Boolean = False
        Dim lastpadding As Integer
        Dim i As Integer

        If key_len = 0 Then Return ""

        writed = 0
        crypt_written = 0

        ' Set IV  with 'chr(1)' * 8
        memset(m_Xor, 1, 0, 8)

        ' Set 'crypt_temp' with 0 * 8
        memset(crypt_temp, 0, 0, 8)

        If key_len < 8 Then
            ' Copy 'key' to 'crypt_temp'
            memcpy(crypt_temp, key, 0, 0, key_len)
            writed = key_len
        Else
            ' Copy 8 bytes from 'key' to 'crypt_temp'
            memcpy(crypt_temp, key, 0, 0, 8)
            writed = 8
        End If

        Do While Not added
            If writed < 8 Then
                lastpadding = 8 - writed

                ' Set padding
                memset(crypt_temp, 0, CByte(writed), 8 - writed)
                crypt_temp.SetValue(CByte(lastpadding), 7)
                added = True
            End If

            ' Xor 8 Bytes with IV
            For i = 0 To 7
                crypt_temp.SetValue(crypt_temp.GetValue(i) Xor m_Xor.GetValue(i), i)
            Next i

            ' A fresh encryptor for each block: under Mono a reused CBC transform keeps its chain
            initCrypt()
            ' Encrypt Block
            crypt_temp = m_Encryptor.TransformFinalBlock(crypt_temp, 0, crypt_temp.Length)

            ReDim Preserve crypt(crypt_written + crypt_temp.Length - 1)

            ' write encrypted block to 'crypt'
            memcpy(crypt, crypt_temp, crypt_written, 0, crypt_temp.Length)

            crypt_written = crypt_written + crypt_temp.Length

            ' Set IV to encrypted data
            memcpy(m_Xor, crypt_temp, 0, 0, 8)

            ' More than 8 Bytes left to encrypt ?
            If key_len < crypt_written + 8 Then

                If key_len <= crypt_written Then
                    writed = 0
                Else
                    ' Copy last bytes from 'key' to 'crypt_temp'
                    memcpy(crypt_temp, key, 0, crypt_written, key_len - crypt_written)
                    writed = key_len - crypt_written
                End If

            Else
                ' Copy next 8 bytes from 'key' to 'crypt_temp'
                memcpy(crypt_temp, key, 0, crypt_written, 8)

                writed = 8

            End If

        Loop

        Return byte2hex(crypt)

    End Function
End Class
