''' <summary>
''' General purpose crypto
''' </summary>
Public Class Crypt

    ''' <summary>
    ''' Expects Base64 text as produced by Encrypt; empty input returns an empty string at once.
    ''' Common.Decrypt catches any exceptions this throws.
    ''' </summary>
    Shared Function Decrypt(ByVal input As String) As String
        If input = "" Then Return ""
        Dim cipher As Symmetric = New Symmetric(Symmetric.Provider.Rijndael, True)
        Dim key, encrypted As Data
        key = New Data("ENCRYPTION-KEY-PLACEHOLDER")
        encrypted = New Data
        encrypted.Base64 = input

        Return cipher.Decrypt(encrypted, key).ToString
    End Function

    ''' <summary>
    ''' Returns Base64 text that Decrypt accepts; empty input returns an empty string without
    ''' creating a cipher.
    ''' </summary>
    Shared Function Encrypt(ByVal input As String) As String
        If input = "" Then Return ""
        Dim cipher As Symmetric = New Symmetric(Symmetric.Provider.Rijndael, True)
        Dim key As Data = New Data("ENCRYPTION-KEY-PLACEHOLDER")
        Return cipher.Encrypt(New Data(input), key).ToBase64()
    End Function

End Class
