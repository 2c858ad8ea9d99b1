' Stand-in for the outside encryption library that Crypt uses: only the members Crypt calls,
' doing real Rijndael (AES) encryption with System.Security.Cryptography.
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Bytes with the text and Base64 views Crypt reads and writes.
''' </summary>
Public Class Data
    Private _bytes As Byte() = New Byte() {}

    Public Sub New()
    End Sub

    Public Sub New(ByVal text As String)
        _bytes = Encoding.UTF8.GetBytes(text)
    End Sub

    Public Sub New(ByVal bytes As Byte())
        _bytes = bytes
    End Sub

    Public ReadOnly Property Bytes As Byte()
        Get
            Return _bytes
        End Get
    End Property

    Public Property Base64 As String
        Get
            Return Convert.ToBase64String(_bytes)
        End Get
        Set(ByVal value As String)
            _bytes = Convert.FromBase64String(value)
        End Set
    End Property

    Public Function ToBase64() As String
        Return Base64
    End Function

    Public Overrides Function ToString() As String
        Return Encoding.UTF8.GetString(_bytes)
    End Function
End Class

''' <summary>
''' Symmetric encryption with a key given as Data; the key is cut or padded to the algorithm's
''' largest legal size.
''' </summary>
Public Class Symmetric
    Public Enum Provider
        Rijndael
    End Enum

    Private ReadOnly _algorithm As SymmetricAlgorithm

    Public Sub New(ByVal p As Provider, ByVal useDefaultInitializationVector As Boolean)
        _algorithm = New RijndaelManaged()
        If useDefaultInitializationVector Then
            _algorithm.IV = Encoding.ASCII.GetBytes("Default Init Vec")
        End If
    End Sub

    Private Function Transform(ByVal input As Data, ByVal key As Data, ByVal encrypt As Boolean) As Data
        Dim size As Integer = _algorithm.LegalKeySizes(0).MaxSize \ 8
        Dim k(size - 1) As Byte
        Array.Copy(key.Bytes, k, Math.Min(size, key.Bytes.Length))
        _algorithm.Key = k
        Using t As ICryptoTransform = If(encrypt, _algorithm.CreateEncryptor(), _algorithm.CreateDecryptor())
            Return New Data(t.TransformFinalBlock(input.Bytes, 0, input.Bytes.Length))
        End Using
    End Function

    Public Function Encrypt(ByVal input As Data, ByVal key As Data) As Data
        Return Transform(input, key, True)
    End Function

    Public Function Decrypt(ByVal input As Data, ByVal key As Data) As Data
        Return Transform(input, key, False)
    End Function
End Class
