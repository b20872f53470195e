Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.IO


''' <summary>
''' Carries a message and an integer to event handlers; both are set once by the constructor and
''' exposed read-only.
''' </summary>
Public Class UpdateEventArgs
    Inherits EventArgs
    Dim _Poruka As String
    Dim _broj As Integer
    Public ReadOnly Property Poruka() As String
        Get
            Return _Poruka
        End Get
    End Property

    Public ReadOnly Property Broj() As Integer
        Get
            Return _broj
        End Get
    End Property

    Public Sub New(ByVal strPoruka As String, ByVal num As Integer)
        _Poruka = strPoruka
        _broj = num
    End Sub
End Class

''' <summary>
''' Mutable pair of a checkpoint label and a message; the constructor fills them through the
''' property setters.
''' </summary>
Public Class ProgressState
    Dim _checkPoint As String
    Dim _message As String
    Public Sub New(ByVal chkpoint As String, ByVal pmessage As String)
        CheckPoint = chkpoint
        Message = pmessage
    End Sub

    Public Property CheckPoint() As String
        Get
            Return _checkPoint
        End Get
        Set(ByVal value As String)
            _checkPoint = value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
        End Set
    End Property

End Class
Public Class CryptoClass
    ''' <summary>
    ''' Overwritten by every Encrypt or Decrypt call, so it holds the key of the most recent call.
    ''' </summary>
    Dim key() As Byte = {}
    ''' <summary>
    ''' Both methods use this same eight-byte IV, which lets Decrypt reverse Encrypt when given the
    ''' same key.
    ''' </summary>
    Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}

    Public Function Decrypt(ByVal stringToDecrypt As String, ByVal sEncryptionKey As String) As String

        Dim inputByteArray(stringToDecrypt.Length) As Byte
        Try
            ' DES needs an 8-byte key, so the first 8 characters must encode to exactly 8 UTF-8
            ' bytes; a shorter string or multi-byte characters make CreateDecryptor throw.
            key = System.Text.Encoding.UTF8.GetBytes(Left(sEncryptionKey, 8))
            Dim des As New DESCryptoServiceProvider()
            inputByteArray = Convert.FromBase64String(stringToDecrypt)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(key, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' Strips the padding; a wrong key or damaged input usually throws
            ' CryptographicException here.
            cs.FlushFinalBlock()
            Return System.Text.Encoding.UTF8.GetString(ms.ToArray())
        Catch ex As System.Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Decrypt: UTF-8 bytes go through DES in its default CBC mode with PKCS7 padding, then
    ''' to Base64; "abc" is 3 bytes, padded to one 8-byte block, giving 12 Base64 characters.
    ''' </summary>
    Public Function Encrypt(ByVal stringToEncrypt As String, ByVal SEncryptionKey As String) As String
        Try
            key = System.Text.Encoding.UTF8.GetBytes(Left(SEncryptionKey, 8))
            Dim des As New DESCryptoServiceProvider()
            Dim inputByteArray() As Byte
            inputByteArray = Encoding.UTF8.GetBytes(stringToEncrypt)
            Dim ms As New System.IO.MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(key, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray())
        Catch ex As System.Exception
            Throw
        End Try
    End Function

End Class
