''' <summary>
''' General purpose crypto
''' </summary>
Public Class Crypt

    Shared Function decrypt(ByVal input As String) As String
        If input = "" Then Return ""
        ' Encryption and decryption must use the same provider and key. Changing either makes
        ' stored values unreadable.
        Dim n As Symmetric = New Symmetric(Symmetric.Provider.Rijndael, True)
        Dim k, v, dec As Data
        k = New Data("ENCRYPTION-KEY-PLACEHOLDER")
        v = New Data
        v.Base64 = input

        dec = n.Decrypt(v, k)
        Return dec.ToString
    End Function

    Shared Function enc(ByVal input As String) As String
        ' Empty input stays empty. Otherwise the output is Base64 text suitable for the
        ' registry.
        If input = "" Then Return ""
        Dim n As Symmetric = New Symmetric(Symmetric.Provider.Rijndael, True)
        Dim k As Data = New Data("ENCRYPTION-KEY-PLACEHOLDER")
        Dim v As Data = n.Encrypt(New Data(input), k)
        enc = v.ToBase64()
    End Function

End Class
