Imports System.Security.Cryptography

Namespace security

    ''' <summary>
    ''' Checks a file against its detached signature with an RSA public key.
    ''' </summary>
    Public Class RSAFileVerifierCF

        ''' <summary>
        ''' True when signaturefile holds the RSA (PKCS#1 v1.5, SHA-1) signature of filename's
        ''' contents made with the private key of publickeyxml (an RSAKeyValue).
        ''' </summary>
        Public Shared Function VerifyFileSignature(ByVal filename As String, ByVal signaturefile As String, ByVal publickeyxml As String) As Boolean
            Try
                Dim rsa As New RSACryptoServiceProvider
                rsa.FromXmlString(publickeyxml)
                Return rsa.VerifyData(IO.File.ReadAllBytes(filename), New SHA1CryptoServiceProvider, IO.File.ReadAllBytes(signaturefile))
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace
