Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Section is set by the caller and prefixes every log entry and message-box title this class
''' writes, so each entry shows which part of the program asked for it.
''' </summary>
Public Class CEncryption
    Private m_section As String

    Public Property Section() As String
        Get
            Section = m_section
        End Get
        Set(ByVal Value As String)
            m_section = Value
        End Set
    End Property

    ''' <summary>
    ''' Produces the unprefixed format that Decrypt treats as its default case: Base64 of
    ''' Rijndael-encrypted bytes holding rawKey as a BinaryWriter string. If any step raises an
    ''' error, the error is logged and the result comes from EncryptTripleDES instead, which starts
    ''' with "D3S", or is "" when that also fails.
    ''' </summary>
    Public Function Encrypt(ByVal rawKey As String) As String
        'Create byte arrays to hold the salt and the encrypted data.
        Dim salt() As Byte = New Byte(7) {}
        Dim encryptedData() As Byte
        Dim Ret As String
        Dim lineNumber As Integer
        On Error GoTo ErrorHandler
        ' lineNumber only records the last step reached, so the handler's log entry can say where
        ' the failure happened.
        lineNumber = 2
        Dim byteStream As New MemoryStream()
        Dim sparkle As String = "ENCRYPTION_PASSWORD_PLACEHOLDER"

        'Create the passwordDeriveBytes, key, and IV.
        Dim random As New RNGCryptoServiceProvider
        lineNumber = 4
        random.GetBytes(salt)

        lineNumber = 6
        Dim pdb As New PasswordDeriveBytes(sparkle, salt)
        lineNumber = 8
        ' A 128-bit key is 16 bytes, a size Rijndael accepts both as its key and as the 16-byte IV
        ' it is reused for below.
        Dim key() As Byte = pdb.CryptDeriveKey("RC2", "SHA", 128, salt)

        Dim rijn As New RijndaelManaged()
        rijn.Key = key
        rijn.IV = key

        lineNumber = 10
        'Create a CryptoStream over the memory stream and tell it to encrypt.
        Dim encStream As CryptoStream = New CryptoStream(byteStream, rijn.CreateEncryptor(), CryptoStreamMode.Write)
        lineNumber = 12
        Dim encWriter As New BinaryWriter(encStream)
        'Write all data to the stream.
        lineNumber = 14
        ' BinaryWriter writes the string after a length prefix, which is what lets Decrypt read it
        ' back with ReadString without knowing its size.
        encWriter.Write(rawKey)
        lineNumber = 16
        ' FlushFinalBlock pads and writes the last block. Without it, ToArray would miss the tail
        ' of the ciphertext and decryption would fail.
        encStream.FlushFinalBlock()
        lineNumber = 18
        encryptedData = byteStream.ToArray
        lineNumber = 20
        Ret = Convert.ToBase64String(encryptedData)
        Encrypt = Ret

        Exit Function
ErrorHandler:
        WriteToLog(m_section & ".E", "Error occurred at line " & lineNumber & ".  Reason: " & Err.Description)
        Err.Clear()
        WriteToLog(m_section & ".E", "Trying D3S")
        Ret = EncryptTripleDES(rawKey)
        ' Both branches return Ret and differ only in what is logged, so a failed fallback yields
        ' the empty string.
        If Ret <> "" Then
            WriteToLog(m_section & ".E", "D3S succeeded")
            Encrypt = Ret
        Else
            WriteToLog(m_section & ".E", "D3S failed")
            Encrypt = Ret
        End If
    End Function

    ''' <summary>
    ''' Same steps as Encrypt, but with TripleDES and a fixed IV. The "D3S" prefix on the result is
    ''' what routes the text to DecryptTripleDES. On error a message box is shown and "" is
    ''' returned.
    ''' </summary>
    Function EncryptTripleDES(ByVal rawkey As String) As String
        Dim tripleDes As TripleDESCryptoServiceProvider

        'Create byte arrays to hold the salt and the encrypted data.
        Dim salt() As Byte = New Byte(7) {}
        Dim encryptedData() As Byte
        Dim Ret As String
        Dim lineNumber As Integer
        Const sIV As String = "IVHOLDER"
        ' IVHOLDER has 8 ASCII characters, giving the 8-byte IV that the 8-byte TripleDES block
        ' requires.
        Dim ivBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(sIV)
        On Error GoTo ErrorHandler
        lineNumber = 2
        Dim byteStream As New MemoryStream()
        Dim sparkle As String = "ENCRYPTION_PASSWORD_PLACEHOLDER"

        'Create the passwordDeriveBytes, key, and IV.
        Dim random As New RNGCryptoServiceProvider
        lineNumber = 4
        random.GetBytes(salt)

        lineNumber = 6
        Dim pdb As New PasswordDeriveBytes(sparkle, salt)
        lineNumber = 8
        Dim key() As Byte = pdb.CryptDeriveKey("RC2", "SHA", 128, salt)

        lineNumber = 10
        tripleDes = New TripleDESCryptoServiceProvider()
        ' TripleDES accepts 128-bit keys, so the same 16-byte derived key fits here.
        tripleDes.Key = key
        tripleDes.IV = ivBytes

        lineNumber = 12
        Dim encStream As New CryptoStream(byteStream, tripleDes.CreateEncryptor(), CryptoStreamMode.Write)

        lineNumber = 14
        Dim encWriter As New BinaryWriter(encStream)

        'Write all data to the stream.
        lineNumber = 16
        encWriter.Write(rawkey)

        lineNumber = 18
        encStream.FlushFinalBlock()

        lineNumber = 20
        encryptedData = byteStream.ToArray

        lineNumber = 22
        Ret = Convert.ToBase64String(encryptedData)

        EncryptTripleDES = "D3S" & Ret
        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".E3DES")
        Err.Clear()
        EncryptTripleDES = ""
    End Function


    ''' <summary>
    ''' Only encodes: the text is UTF-8 encoded and written as Base64, with "X64" marking it for
    ''' DecryptBase64. On error the message is shown and Nothing is returned.
    ''' </summary>
    Public Function EncryptBase64(ByVal rawKey As String) As String
        Dim utf8bytes As Byte()
        Dim mystring As String
        On Error GoTo ErrorHandler
        utf8bytes = System.Text.Encoding.UTF8.GetBytes(rawKey)
        mystring = Convert.ToBase64String(utf8bytes)
        EncryptBase64 = "X64" & mystring
        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".EX64")
    End Function

    ''' <summary>
    ''' Dispatches on the first three characters. "D3S" goes to DecryptTripleDES, "X64" goes to
    ''' DecryptBase64, and anything else, including strings shorter than three characters, is read
    ''' as Encrypt's Rijndael format. An error on the Rijndael path falls back to DecryptTripleDES,
    ''' which itself falls back to Base64.
    ''' </summary>
    Public Function Decrypt(ByVal key As String) As String
        Dim sPrefix As String
        Dim encryptedData() As Byte
        Dim actualKey As String
        Dim lineNumber As Integer
        Dim salt() As Byte = New Byte(7) {}
        On Error GoTo ErrorHandler
        If key.Length >= 3 Then
            sPrefix = key.Substring(0, 3)
        Else
            sPrefix = ""
        End If

        If sPrefix = "D3S" Then
            ' The prefix is removed here. DecryptTripleDES also strips it, so either form reaches
            ' the same bytes.
            actualKey = key.Substring(3, key.Length - 3)
            Return DecryptTripleDES(actualKey)
        ElseIf sPrefix = "X64" Then
            actualKey = key.Substring(3, key.Length - 3)
            Decrypt = DecryptBase64(actualKey)
        Else
            actualKey = key
            encryptedData = Convert.FromBase64String(actualKey)
            Dim byteStream As New MemoryStream(encryptedData)
            Dim sparkle As String = "ENCRYPTION_PASSWORD_PLACEHOLDER"

            'Create the passwordDeriveBytes, key, and IV.
            Dim random As New RNGCryptoServiceProvider
            random.GetBytes(salt)

            Dim pdb As New PasswordDeriveBytes(sparkle, salt)
            Dim key1() As Byte = pdb.CryptDeriveKey("RC2", "SHA", 128, salt)

            Dim rijn As New RijndaelManaged()
            rijn.Key = key1
            rijn.IV = key1
            Dim decStream As New CryptoStream(byteStream, rijn.CreateDecryptor(), CryptoStreamMode.Read)
            Dim decReader As New BinaryReader(decStream)
            ' ReadString reads the length prefix that BinaryWriter.Write stored, then the string's
            ' UTF-8 bytes.
            Decrypt = decReader.ReadString()
        End If
        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".D")
        Err.Clear()
        WriteToLog(m_section & ".D", "Trying D3S")
        Return DecryptTripleDES(actualKey)
    End Function

    ''' <summary>
    ''' Accepts text with or without the "D3S" prefix, and hands "X64" text straight to
    ''' DecryptBase64. If TripleDES decryption raises an error, the same prefix-free text is tried
    ''' as Base64.
    ''' </summary>
    Public Function DecryptTripleDES(ByVal key As String) As String
        Dim tripleDes As TripleDESCryptoServiceProvider
        Const sIV As String = "IVHOLDER"
        Dim ivBytes() As Byte

        ivBytes = System.Text.Encoding.ASCII.GetBytes(sIV)
        Dim encryptedData() As Byte
        Dim lineNumber As Integer
        Dim actualKey As String = key
        Dim salt() As Byte = New Byte(7) {}
        On Error GoTo ErrorHandler
        If key.StartsWith("X64") Then
            Return DecryptBase64(key)
        ElseIf key.StartsWith("D3S") Then
            actualKey = key.Substring(3, key.Length - 3)
        Else
            actualKey = key
        End If
        lineNumber = 2
        encryptedData = Convert.FromBase64String(actualKey)

        lineNumber = 4
        Dim byteStream As New MemoryStream(encryptedData)
        Dim sparkle As String = "ENCRYPTION_PASSWORD_PLACEHOLDER"

        'Create the passwordDeriveBytes, key, and IV.
        Dim random As New RNGCryptoServiceProvider
        lineNumber = 6
        random.GetBytes(salt)

        lineNumber = 8
        Dim pdb As New PasswordDeriveBytes(sparkle, salt)
        lineNumber = 10
        Dim key1() As Byte = pdb.CryptDeriveKey("RC2", "SHA", 128, salt)

        lineNumber = 12
        tripleDes = New TripleDESCryptoServiceProvider()
        tripleDes.Key = key1
        tripleDes.IV = ivBytes

        lineNumber = 14
        Dim decStream As New CryptoStream(byteStream, tripleDes.CreateDecryptor(), CryptoStreamMode.Read)

        lineNumber = 16
        Dim decReader As New BinaryReader(decStream)
        lineNumber = 18
        DecryptTripleDES = decReader.ReadString()
        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".D3DES")
        Err.Clear()
        WriteToLog(m_section & ".D3DES", "Trying X64")
        DecryptTripleDES = DecryptBase64(actualKey)
    End Function

    ''' <summary>
    ''' Strips an optional "X64" prefix and decodes the Base64 back to UTF-8 text. On error the
    ''' message is shown and Nothing is returned.
    ''' </summary>
    Public Function DecryptBase64(ByVal key As String) As String
        On Error GoTo ErrorHandler
        Dim actualKey As String
        If key.StartsWith("X64") Then
            actualKey = key.Substring(3, key.Length - 3)
        Else
            actualKey = key
        End If
        Dim utf8bytes As Byte() = Convert.FromBase64String(actualKey)

        DecryptBase64 = System.Text.Encoding.UTF8.GetString(utf8bytes)
        Exit Function
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, m_section & ".DX64")
    End Function

    ''' <summary>
    ''' A new CLog is made for each message, and SaveMessage decides from the settings whether
    ''' anything is written.
    ''' </summary>
    Private Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
        Dim l As New CLog
        l.SaveMessage(m_section & ".CEncryption", functionName, msg)
        l = Nothing
    End Sub


End Class
