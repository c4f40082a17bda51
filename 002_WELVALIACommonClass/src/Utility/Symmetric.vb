Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Namespace Utility
    ''' <summary>
    ''' Keeps state between calls. To encrypt, set EncryptSrcStr, call EcryptSymmetric, then read
    ''' EncryptedString together with SecretKey and SecretIV. To decrypt, set DeSecretKey,
    ''' DeSecretIV and the Base64 DecryptSrcStr, call DecryptSymmetric, then read DecryptedString.
    ''' Both directions use Rijndael in CBC mode with zero padding.
    ''' </summary>
    Public Class Symmetric
        Private mEncryptSrcStr As String
        Private mDecryptSrcStr As Byte()
        Private mEncrypt As String
        Private mDecrypt As String
        Private mSakey As String
        Private mSaIV As String
        Private mDSaKey As Byte()
        Private mDSaIV As Byte()

        Public Function EcryptSymmetric() As Boolean
            '取密碼類
            Dim sa As SymmetricAlgorithm = Rijndael.Create()
            Dim encryptByte() As Byte
            Dim encryptstream As CryptoStream
            Dim memStream As MemoryStream

            '進行標準化處理
            sa.GenerateKey()
            sa.Mode = CipherMode.CBC
            ' Zero padding fills the last block with 0 bytes. This is why DecryptSymmetric trims
            ' trailing NUL characters, and it also means a plaintext that itself ends in NUL
            ' characters does not round-trip intact.
            sa.Padding = PaddingMode.Zeros

            '取得密碼產生的編碼Base64 
            mSakey = Convert.ToBase64String(sa.Key)
            mSaIV = Convert.ToBase64String(sa.IV)

            '以對稱演算法，根據密碼金鑰和初始化向量，創轉換物件
            Dim Trans As ICryptoTransform = sa.CreateEncryptor(Convert.FromBase64String(mSakey), Convert.FromBase64String(mSaIV))
            encryptByte = New Byte() {}

            memStream = New MemoryStream()

            encryptstream = New CryptoStream(memStream, Trans, CryptoStreamMode.Write)

            ' In Visual Basic, Nothing compares equal to String.Empty, so both an unset and an
            ' empty source string reach the exception below.
            If mEncryptSrcStr <> String.Empty Then
                '取字元字串轉換成位元組陣列
                encryptByte = Encoding.UTF8.GetBytes(mEncryptSrcStr)

                '將陣列資料以加密方式寫入指定資料加密流
                encryptstream.Write(encryptByte, 0, encryptByte.Length)
                ' FlushFinalBlock writes the zero-padded last block into memStream before it is
                ' read. For example, a 5-byte UTF-8 input becomes one 16-byte block, which gives a
                ' 24-character Base64 string.
                encryptstream.FlushFinalBlock()
                encryptstream.Close()
                encryptstream = Nothing
                mEncrypt = String.Empty

                '將加密完的資料轉換成Base64編碼
                mEncrypt = Convert.ToBase64String(memStream.ToArray())

                If mEncrypt <> String.Empty Then
                    Return True
                Else
                    Return False
                End If

            Else
                Throw New Exception("Error,加密原始字串內容是空值！")
            End If
        End Function

        Public Function DecryptSymmetric() As Boolean
            Dim memStream As New MemoryStream()

            '取密碼類
            Dim sa As SymmetricAlgorithm = Rijndael.Create()

            '進行標準化處理
            sa.Mode = CipherMode.CBC
            sa.Padding = PaddingMode.Zeros

            '設定演算法物件
            sa.Key = mDSaKey
            sa.IV = mDSaIV

            '以對稱演算法，根據密碼金鑰和初始化向量，創轉換物件
            Dim Trans As ICryptoTransform = sa.CreateDecryptor()
            Dim decryptCrypt As New CryptoStream(memStream, Trans, CryptoStreamMode.Write)
            ' DecryptSrcStr must also be set first. If it is not, mDecryptSrcStr is Nothing and
            ' reading its Length throws.
            decryptCrypt.Write(mDecryptSrcStr, 0, mDecryptSrcStr.Length)
            decryptCrypt = Nothing
            ' The plaintext is read from the memory stream after the writes, and trailing NUL
            ' characters left by zero padding are removed. A result that is empty after this trim
            ' makes the method return False.
            mDecrypt = Encoding.UTF8.GetString(memStream.ToArray()).TrimEnd(ChrW(0))
            If mDecrypt <> String.Empty Then
                Return True
            Else
                Return False
            End If

        End Function
        Public WriteOnly Property EncryptSrcStr() As String
            Set(ByVal value As String)
                mEncryptSrcStr = value
            End Set
        End Property

        Public WriteOnly Property DecryptSrcStr() As String
            Set(ByVal value As String)
                ' The value is Base64-decoded here, at set time, so malformed Base64 throws from
                ' this setter rather than from DecryptSymmetric.
                mDecryptSrcStr = Convert.FromBase64String(value)
            End Set
        End Property

        Public ReadOnly Property EncryptedString() As String
            Get
                Return mEncrypt
            End Get
        End Property

        Public ReadOnly Property DecryptedString() As String
            Get
                Return mDecrypt
            End Get
        End Property

        ''' <summary>
        ''' Only meaningful after EcryptSymmetric has run. Both this property and SecretIV are
        ''' Base64 text, in the form DeSecretKey and DeSecretIV accept.
        ''' </summary>
        Public ReadOnly Property SecretKey() As String
            Get
                Return mSakey
            End Get
        End Property

        Public ReadOnly Property SecretIV() As String
            Get
                Return mSaIV
            End Get
        End Property

        Public WriteOnly Property DeSecretKey() As String
            Set(ByVal value As String)
                mDSaKey = Convert.FromBase64String(value)
            End Set
        End Property
        Public WriteOnly Property DeSecretIV() As String
            Set(ByVal value As String)
                mDSaIV = Convert.FromBase64String(value)
            End Set
        End Property
    End Class
End Namespace
