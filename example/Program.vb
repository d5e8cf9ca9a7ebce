' The COM caller's part: create LanvoLio.CEncryption by its ProgId, then encrypt or decrypt a text.
' Usage: encrypt TEXT | decrypt TEXT
Module Program
    Sub Main(args As String())
        Dim encryption As Object = CreateObject("LanvoLio.CEncryption")
        Select Case args(0)
            Case "encrypt"
                Console.WriteLine(encryption.Encrypt(args(1)))
            Case "decrypt"
                Console.WriteLine(encryption.Decrypt(args(1)))
        End Select
    End Sub
End Module
