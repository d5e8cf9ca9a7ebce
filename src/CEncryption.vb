Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

''' <summary>
''' Exposes the encryption helper to COM under the given ProgId. It passes fixed salt, IV, iteration
''' and key-size settings to CGeneric_Encryption_Rijndael, so callers supply only the text and,
''' optionally, a passphrase. Ciphertext goes in and out as Base64 strings.
''' </summary>
<ComClass()>
<ProgId("LanvoLio.CEncryption")>
Public Class CEncryption
    Implements ICEncryption
    '==============================================================================================
    ' Demonstates the usage of Microsoft's AES/Rijndael implementation from the .NET framework
    '==============================================================================================
    Private Const mstrPASSPHRASE As String = "AJWj43miSgdsqDfu99T4ynKamZm"        ' can be any string
    ''' <summary>
    ''' The salt, passphrase, IV, iteration count and key size must all match between Encrypt and
    ''' Decrypt. Changing any of them makes text encrypted earlier impossible to decrypt.
    ''' </summary>
    Private Const mstrSALT_VALUE As String = "jdifwherjss"        ' can be any string of 8 bytes or more
    Private Const mstrHASH_ALGORITHM As String = "MD5"           ' can be "MD5"
    Private Const mintPASSWORD_ITERATIONS As Integer = 1              ' can be any number
    ''' <summary>
    ''' This is ASCII-encoded before use, and its 16 bytes match RijndaelManaged's default 128-bit
    ''' block size.
    ''' </summary>
    Private Const mstrINIT_VECTOR As String = "H6H6f8J2k6V1J9J5"        ' must be 16 bytes
    ''' <summary>
    ''' The helper turns this into a key length in bytes as 256 / 8 = 32.
    ''' </summary>
    Private Const mintKEY_SIZE As Integer = 256             ' can be 192 or 128
    Private Const mlngBLOCK_SIZE As Long = 128           '128

    ''' <summary>
    ''' Created once in New and shared by all four Encrypt and Decrypt overloads.
    ''' </summary>
    Private mobjRijndaelEncryption As CGeneric_Encryption_Rijndael

    Public Sub New()

        ' If construction fails, the error is printed and execution resumes, leaving the field
        ' Nothing. The failure then shows up only when an Encrypt or Decrypt call uses the field
        ' and rethrows.
        On Error GoTo ErrorHandler

        mobjRijndaelEncryption = New CGeneric_Encryption_Rijndael

        Exit Sub
ErrorHandler:
        Debug.Print(Err.Number & ": " & Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Uses the built-in passphrase, so it only reverses output from the one-argument Encrypt. Text
    ''' encrypted with a caller passphrase needs the two-argument overload and the same passphrase.
    ''' </summary>
    Public Overloads Function Decrypt(ByVal strStringToDecrypt As String) As String

        On Error GoTo ErrorHandler

        With mobjRijndaelEncryption
            Decrypt = .Decrypt(strStringToDecrypt, mstrPASSPHRASE, mstrSALT_VALUE,
                               mstrHASH_ALGORITHM, mintPASSWORD_ITERATIONS, mstrINIT_VECTOR, mintKEY_SIZE)
        End With

        On Error Resume Next

        Exit Function
ErrorHandler:
        Debug.Print(Err.Number & ": " & Err.Description)
        ' Logs the error, then rethrows the original exception, so callers (COM clients included)
        ' see the failure instead of an empty result.
        Throw Err.GetException()
    End Function

    ''' <summary>
    ''' The interface member that COM clients reach through ICEncryption. Only the passphrase varies
    ''' here; the salt, IV, iterations and key size are still the class constants.
    ''' </summary>
    Public Overloads Function Decrypt(ByVal strStringToDecrypt As String, ByVal strPassphrase As String) As String Implements ICEncryption.Decrypt
        On Error GoTo ErrorHandler

        Decrypt = mobjRijndaelEncryption.Decrypt(strStringToDecrypt, strPassphrase, mstrSALT_VALUE,
                               mstrHASH_ALGORITHM, mintPASSWORD_ITERATIONS, mstrINIT_VECTOR, mintKEY_SIZE)

        On Error Resume Next

        Exit Function
ErrorHandler:
        Debug.Print(Err.Number & ": " & Err.Description)
        Throw Err.GetException()


    End Function

    Public Overloads Function Encrypt(ByVal strStringToEncryption As String) As String

        On Error GoTo ErrorHandler

        With mobjRijndaelEncryption
            Encrypt = .Encrypt(strStringToEncryption, mstrPASSPHRASE, mstrSALT_VALUE,
                               mstrHASH_ALGORITHM, mintPASSWORD_ITERATIONS, mstrINIT_VECTOR, mintKEY_SIZE)
        End With

        On Error Resume Next

        Exit Function
ErrorHandler:
        Debug.Print(Err.Number & ": " & Err.Description)
        Throw Err.GetException()


    End Function

    ''' <summary>
    ''' Output from this overload decrypts only through the two-argument Decrypt given the identical
    ''' passphrase.
    ''' </summary>
    Public Overloads Function Encrypt(ByVal strStringToEncryption As String, ByVal strPassphrase As String) As String Implements ICEncryption.Encrypt
        On Error GoTo ErrorHandler

        Encrypt = mobjRijndaelEncryption.Encrypt(strStringToEncryption, strPassphrase, mstrSALT_VALUE,
                               mstrHASH_ALGORITHM, mintPASSWORD_ITERATIONS, mstrINIT_VECTOR, mintKEY_SIZE)

        On Error Resume Next

        Exit Function
ErrorHandler:
        Debug.Print(Err.Number & ": " & Err.Description)
        Throw Err.GetException()


    End Function

    ''' <summary>
    ''' Truncates at the first Chr(0). For example, "abc" &amp; Chr(0) &amp; "xyz" gives an InStr of
    ''' 4, so Left keeps 3 characters and returns "abc". A string without a null comes back
    ''' unchanged.
    ''' </summary>
    Public Function StripNulls(ByVal OriginalStr As String) As String
        On Error GoTo ErrorHandler
        ' This removes the extra Nulls so comparisons will work'
        If InStr(OriginalStr, Chr(0)) > 0 Then
            OriginalStr = Left(OriginalStr, InStr(OriginalStr, Chr(0)) - 1)
        End If
        StripNulls = OriginalStr
        Exit Function
ErrorHandler:
        Resume Next

    End Function

    ''' <summary>
    ''' Encodes the password as UTF-8, then ReDim Preserve fixes the result at 32 bytes (indexes 0
    ''' to 31). Shorter input is zero-padded, so "abc" becomes 3 bytes followed by 29 zeros, and
    ''' longer input is cut off.
    ''' </summary>
    Private Function GetPassword(ByVal strPassword As String) As Byte()

        On Error GoTo ErrorHandler


        Dim data() As Byte
        data = System.Text.Encoding.UTF8.GetBytes(strPassword)

        ReDim Preserve data(31)

        GetPassword = data

        Exit Function
ErrorHandler:
        Resume Next

    End Function

    ''' <summary>
    ''' Builds the UTF-16 string by writing raw little-endian bytes. Each character takes 2 bytes,
    ''' the low byte set and the high byte left zero, so every data byte costs 4 bytes for its two
    ''' hex characters. A two-space separator comes after every k bytes. For n = 5 and k = 2, the
    ''' buffer is 20 + 2 * 4 = 28 bytes, giving "AABB  CCDD  EE".
    ''' </summary>
    Private Function HexDisplay(ByVal data() As Byte, ByVal n As Integer, ByVal k As Integer) As String
        Dim i As Integer
        Dim j As Integer
        Dim b As Integer
        Dim B2() As Byte

        On Error Resume Next

        HexDisplay = ""
        If LBound(data) = 0 Then
            ReDim B2(n * 4 - 1 + (n - 1) \ k * 4)
            j = 0
            For i = 0 To n - 1
                If (i Mod k) = 0 Then
                    ' i is nonzero here, so no separator is placed before the first byte.
                    If i Then
                        B2(j) = Asc(" ")
                        B2(j + 2) = Asc(" ")
                        j = j + 4
                    End If
                End If
                b = data(i) \ 16
                If b < 10 Then
                    B2(j) = CByte(b + 48)
                Else
                    ' Adding 55 maps nibble values 10 to 15 onto "A" to "F" (10 + 55 = 65), so the
                    ' output is uppercase hex.
                    B2(j) = CByte(b + 55)
                End If
                b = data(i) And 15
                If b < 10 Then
                    B2(j + 2) = CByte(b + 48)
                Else
                    B2(j + 2) = CByte(b + 55)
                End If
                j = j + 4
            Next i
            HexDisplay = System.Text.Encoding.Unicode.GetString(B2)
        End If
    End Function

    ''' <summary>
    ''' Reverses HexDisplay and returns the number of bytes decoded. It reads only the low byte of
    ''' each UTF-16 code unit, stepping j by 2, and skips non-hex characters such as the separator
    ''' spaces. If nothing decodes, data becomes Nothing and the result is 0.
    ''' </summary>
    Private Function HexDisplayRev(ByVal TheString As String, ByRef data() As Byte) As Integer
        Dim i As Integer
        Dim j As Integer
        Dim b As Integer
        Dim c As Integer
        Dim k As Integer
        Dim m As Integer
        Dim BX() As Byte

        On Error Resume Next

        m = 2 * Len(TheString)
        BX = System.Text.Encoding.Unicode.GetBytes(TheString)
        ' Sized to Len \ 2 bytes, the most possible at two characters per byte. It is trimmed to
        ' the real count afterwards.
        ReDim data(m \ 4 - 1)
        c = 0
        i = 0
        j = 0
        While j < m
            k = BX(j)
            Select Case k
                Case 48 To 57 '0
                    ' A nonzero c holds a pending high nibble, stored in the form of a digit's
                    ' character code. A trailing unpaired digit is dropped when the loop ends.
                    If c Then
                        data(i) = CByte((k - 48) Or ((c - 48) * 16))
                        i = i + 1
                        c = 0
                    Else
                        c = k
                    End If
                Case 65 To 70 'A
                    If c Then
                        data(i) = CByte((k - 55) Or ((c - 48) * 16))
                        i = i + 1
                        c = 0
                    Else
                        ' Letters are shifted so that c - 48 still gives the nibble: "A" (65) - 7
                        ' = 58, and 58 - 48 = 10. For example, "1F" decodes as 15 Or (1 * 16) =
                        ' 31.
                        c = k - 7
                    End If
                Case 97 To 102 'a
                    If c Then
                        data(i) = CByte((k - 87) Or ((c - 48) * 16))
                        i = i + 1
                        c = 0
                    Else
                        c = k - 39
                    End If
            End Select
            j = j + 2
        End While
        m = i

        If m = 0 Then
            data = Nothing
        Else
            ReDim Preserve data(m - 1)
        End If
        HexDisplayRev = m
    End Function

End Class

''' <summary>
''' Does the actual Rijndael CBC work. The key is derived from the passphrase and salt with
''' Rfc2898DeriveBytes, and the IV comes directly from the ASCII bytes of strInitVector.
''' </summary>
<ComVisible(False)>
Public Class CGeneric_Encryption_Rijndael
    Public Function Decrypt(ByVal strCipherText As String, ByVal strPassPhrase As String, ByVal strSaltValue As String, ByVal strHashAlgorithm As String, ByVal intPasswordIterations As Integer, ByVal strInitVector As String, ByVal intKeySize As Integer) As String
        '==============================================================================================
        ' Decrypts specified ciphertext using Rijndael algorithm
        '==============================================================================================
        On Error GoTo ErrorHandler

        Dim initVectorBytes As Byte()
        ' Salt and IV are ASCII-encoded in both methods, so only identical strings reproduce the
        ' same key and IV.
        initVectorBytes = System.Text.Encoding.ASCII.GetBytes(strInitVector)
        Dim saltValueBytes As Byte()
        saltValueBytes = System.Text.Encoding.ASCII.GetBytes(strSaltValue)
        Dim cipherTextBytes As Byte()
        cipherTextBytes = Convert.FromBase64String(strCipherText)
        Dim password As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(strPassPhrase, saltValueBytes, intPasswordIterations)
        Dim keyBytes As Byte()
        ' The key size in bits is divided by 8 to get the byte count: 256 / 8 = 32 bytes.
        keyBytes = password.GetBytes(CInt(intKeySize / 8))
        ' RijndaelManaged defaults to a 128-bit block and PKCS7 padding, so the IV must be 16
        ' bytes.
        Dim symmetricKey As RijndaelManaged = New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
        Dim memoryStream As IO.MemoryStream = New IO.MemoryStream(cipherTextBytes)
        Dim cryptoStream As New CryptoStream(memoryStream,
        decryptor,
        CryptoStreamMode.Read)
        ' Because the VB bound is an upper index, the buffer holds cipherTextBytes.Length + 1
        ' bytes. Plaintext with its padding removed is never longer than the ciphertext.
        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length) {}
        Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
        memoryStream.Close()
        cryptoStream.Close()
        ' Decodes only the bytes actually read, so unused buffer bytes don't turn into null
        ' characters.
        Dim decryptedText As String = System.Text.Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
        Decrypt = decryptedText

        Exit Function
ErrorHandler:
        Debug.Print(Err.Number & ": " & Err.Description)
        Throw Err.GetException()

    End Function

    Public Function Encrypt(ByVal strTextToEncrypt As String, ByVal strPassPhrase As String, ByVal strSaltValue As String, ByVal strHashAlgorithm As String, ByVal intPasswordIterations As Integer, ByVal strInitVector As String, ByVal intKeySize As Integer) As String
        '==============================================================================================
        ' Encrypts specified plaintext using Rijndael algorithm
        '==============================================================================================
        On Error GoTo ErrorHandler

        Dim initVectorBytes As Byte()
        initVectorBytes = System.Text.Encoding.ASCII.GetBytes(strInitVector)
        Dim saltValueBytes As Byte()
        saltValueBytes = System.Text.Encoding.ASCII.GetBytes(strSaltValue)
        Dim plainTextBytes As Byte()
        plainTextBytes = System.Text.Encoding.UTF8.GetBytes(strTextToEncrypt)

        Dim password As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(strPassPhrase, saltValueBytes, intPasswordIterations)
        Dim keyBytes As Byte()
        keyBytes = password.GetBytes(CInt(intKeySize / 8))

        Dim symmetricKey As RijndaelManaged = New RijndaelManaged()
        symmetricKey.Mode = CipherMode.CBC
        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
        Dim memoryStream As IO.MemoryStream = New IO.MemoryStream()
        Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream,
        encryptor,
        CryptoStreamMode.Write)
        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        ' Writes the padded final block. Without this call, ToArray would return ciphertext
        ' missing its last block. A 5-byte plaintext pads to 16 bytes, which becomes 24 Base64
        ' characters.
        cryptoStream.FlushFinalBlock()
        Dim cipherTextBytes As Byte() = memoryStream.ToArray()
        memoryStream.Close()
        cryptoStream.Close()
        ' The Base64 form carries the binary ciphertext as a string, and Decrypt reverses it with
        ' FromBase64String.
        Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)
        Encrypt = cipherText

        Exit Function
ErrorHandler:
        Debug.Print(Err.Number & ": " & Err.Description)
        Throw Err.GetException()
    End Function

End Class

''' <summary>
''' The COM-visible contract. It offers only the passphrase-taking overloads, so COM clients using
''' it must always pass a passphrase.
''' </summary>
<ComVisible(True)>
Public Interface ICEncryption
    Function Decrypt(ByVal strStringToDecrypt As String, ByVal strPassphrase As String) As String
    Function Encrypt(ByVal strStringToEncryption As String, ByVal strPassphrase As String) As String
End Interface
