Namespace Encryption

    ''' <summary>
    ''' Symmetric encryption of a Data value with the framework's Rijndael. The key is the second
    ''' Data value of Encrypt and Decrypt, padded or cut to a key size that Rijndael takes.
    ''' </summary>
    Public Class Symmetric

        Public Enum Provider
            Rijndael
        End Enum

        ''' <summary>
        ''' Used when the constructor is asked for the default initialisation vector, so that data
        ''' encrypted in one run can be decrypted in a later one.
        ''' </summary>
        Private Shared ReadOnly DefaultIV As Byte() = {&H1F, &H8A, &H3C, &H52, &HD7, &H6, &H9E, &H41, _
                                                       &HB3, &H2D, &H75, &HE8, &H10, &HC9, &H64, &HFA}

        Private mCrypto As SymmetricAlgorithm

        Public Sub New(ByVal pProvider As Provider, ByVal pUseDefaultInitializationVector As Boolean)
            'Rijndael is the only provider.
            mCrypto = New RijndaelManaged
            If pUseDefaultInitializationVector Then
                mCrypto.IV = DefaultIV
            End If
        End Sub

        Public Function Encrypt(ByVal pData As Data, ByVal pKey As Data) As Data
            Encrypt = Transform(pData, pKey, True)
        End Function

        Public Function Decrypt(ByVal pData As Data, ByVal pKey As Data) As Data
            Decrypt = Transform(pData, pKey, False)
        End Function

        Private Function Transform(ByVal pData As Data, ByVal pKey As Data, ByVal pEncrypt As Boolean) As Data
            Dim KeyBytes As Byte() = pKey.Bytes

            'Pad with zeros or cut to the nearest of the key sizes 16, 24 and 32 bytes.
            ReDim Preserve KeyBytes(Math.Min(32, Math.Max(16, CInt(Math.Ceiling(KeyBytes.Length / 8)) * 8)) - 1)
            mCrypto.Key = KeyBytes

            Dim Transformer As ICryptoTransform = If(pEncrypt, mCrypto.CreateEncryptor, mCrypto.CreateDecryptor)
            Transform = New Data(Transformer.TransformFinalBlock(pData.Bytes, 0, pData.Bytes.Length))
        End Function

    End Class

    ''' <summary>
    ''' Bytes to be encrypted or decrypted, made from text (UTF-8) or from Base64.
    ''' </summary>
    Public Class Data

        Friend Bytes As Byte() = {}

        Public Sub New()
        End Sub

        Public Sub New(ByVal pText As String)
            Bytes = Encoding.UTF8.GetBytes(pText)
        End Sub

        Friend Sub New(ByVal pBytes As Byte())
            Bytes = pBytes
        End Sub

        Public Property Base64() As String
            Get
                Base64 = ToBase64()
            End Get
            Set(ByVal Value As String)
                Bytes = Convert.FromBase64String(Value)
            End Set
        End Property

        Public Function ToBase64() As String
            ToBase64 = Convert.ToBase64String(Bytes)
        End Function

        ''' <summary>
        ''' Gives the bytes back as UTF-8 text.
        ''' </summary>
        Public Overrides Function ToString() As String
            ToString = Encoding.UTF8.GetString(Bytes)
        End Function

    End Class

End Namespace
