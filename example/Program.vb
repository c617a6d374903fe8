''' <summary>
''' Passes IN and OUT to SoldaDex: "encrypt" encrypts, and "decrypt" decrypts, clearing the
''' encrypted file and key unless a fourth argument is "keep".
''' </summary>
Module Program

    'encrypt IN OUT | decrypt IN OUT [keep]
    Sub Main(ByVal args As String())
        Dim objSoldaDex As New SoldaDex.SoldaDex()
        Select Case args(0)
            Case "encrypt"
                objSoldaDex.EncryptFile(args(1), args(2))
            Case "decrypt"
                objSoldaDex.DecryptFile(args(1), args(2), args.Length < 4 OrElse args(3) <> "keep")
        End Select
    End Sub

End Module
