Imports System.Security.Cryptography
Namespace SharedModule
    Public Module _Shared
        Public ConnString As String = ""
        Public Kljuc As String = "YOUR_KLJUC_HERE"
        ''' <summary>
        ''' Key shared by Encrypt and Decrypt; it must be assigned before either is called, and only
        ''' the same key reverses an encryption.
        ''' </summary>
        Public sKey As Encryption.Data
        Public sKeyString As String = "YOUR_SKEY_HERE"
        Public FingerPrint As String = ""
        Public PIBKorisnika As String = ""
        Public SkraceniPIB As String = ""
        Public BrojKlijenta As String = ""
        Public OrgJedSN As String = ""

        ''' <summary>
        ''' Encrypts text with RC2 under sKey and returns hex, the form Decrypt accepts.
        ''' </summary>
        Function Encrypt(ByVal text As String)
            Dim sym As New Encryption.Symmetric(Encryption.Symmetric.Provider.RC2, True)
            Dim enc As Encryption.Data = sym.Encrypt(New Encryption.Data(text), sKey)
            Return enc.ToHex
        End Function

        Function Decrypt(ByVal hexstream As String)
            ' Malformed hex or a key mismatch falls into the empty Catch, so the function returns
            ' Nothing instead of throwing.
            Try
                Dim sym As New Encryption.Symmetric(Encryption.Symmetric.Provider.RC2, True)
                Dim encheks As New Encryption.Data
                encheks.Hex = hexstream
                Dim decryptHex As Encryption.Data = sym.Decrypt(encheks, sKey)
                Return decryptHex.ToString
            Catch ex As Exception

            End Try


        End Function

        Function VratiSkraceniPIB(ByVal PIBPreduzeca As String) As String
            If (PIBPreduzeca.Length <> 9) Then Throw New Exception("PIB preduzeca mora sadrzati tacno devet brojeva!")

            ' This local shadows the module-level SkraceniPIB, so the shared field stays
            ' unchanged.
            Dim SkraceniPIB As String = ""

            ' Keeps characters at positions 0, 2, 4, 6 and 8; for example 123456789 becomes 13579.
            SkraceniPIB += PIBPreduzeca(0)
            SkraceniPIB += PIBPreduzeca(2)
            SkraceniPIB += PIBPreduzeca(4)
            SkraceniPIB += PIBPreduzeca(6)
            SkraceniPIB += PIBPreduzeca(8)


            Return SkraceniPIB
        End Function
    End Module
End Namespace
