Imports System
Imports System.Security.Cryptography
Public Class EvrolorRSAVerifier
    Private SignerProvider As RSACryptoServiceProvider

    ''' <summary>
    ''' The 4096 size only affects the initial key; FromXmlString then loads the public key from the
    ''' XML, which must be valid RSA key XML.
    ''' </summary>
    Sub New(XMLkeyString As String)
        SignerProvider = New RSACryptoServiceProvider(4096)
        SignerProvider.FromXmlString(XMLkeyString)
    End Sub

    ''' <summary>
    ''' Both arguments must be Base64, otherwise FromBase64String throws. VerifyData hashes the
    ''' decoded text with SHA1 and checks the signature against it.
    ''' </summary>
    Public Function VerifyText(instring As String, sigstring As String) As Boolean

        Dim inBytes As Byte() = Convert.FromBase64String(instring)
        Dim sigBytes As Byte() = Convert.FromBase64String(sigstring)
        Dim sha As New SHA1CryptoServiceProvider()
        Dim ret As Boolean = SignerProvider.VerifyData(inBytes, sha, sigBytes)
        Return ret
    End Function

End Class
