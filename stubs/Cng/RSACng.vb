' Stand-in for Windows CNG's System.Security.Cryptography.RSACng and for the CNG key that
' X509Certificate2.GetRSAPrivateKey hands out on Windows: Mono has no CNG, so the RSACng wraps the
' RSA key Mono has for the certificate and hands every operation on to it. Compiled into
' FirmaDigitalLib and xSigner, which name RSACng. Only the members that they and iText call.
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' In the project's root namespace, so VB takes this GetRSAPrivateKey before System.Core's.
''' </summary>
Friend Module RSACngCertificados
    ''' <summary>The certificate's RSA private key as an RSACng; Nothing without one.</summary>
    <Extension>
    Friend Function GetRSAPrivateKey(ByVal cert As X509Certificate2) As RSA
        If Not cert.HasPrivateKey Then Return Nothing
        Dim clave = TryCast(cert.PrivateKey, RSA)
        Return If(clave Is Nothing, Nothing, New RSACng(clave))
    End Function
End Module

Namespace Global.System.Security.Cryptography
    Public Class RSACng
        Inherits RSA

        Private ReadOnly clave As RSA

        Public Sub New(ByVal clave As RSA)
            Me.clave = clave
            KeySizeValue = clave.KeySize
        End Sub

        Public Overrides Function SignHash(ByVal hash As Byte(), ByVal hashAlgorithm As HashAlgorithmName, ByVal padding As RSASignaturePadding) As Byte()
            Return clave.SignHash(hash, hashAlgorithm, padding)
        End Function

        Protected Overrides Function HashData(ByVal data As Byte(), ByVal offset As Integer, ByVal count As Integer, ByVal hashAlgorithm As HashAlgorithmName) As Byte()
            Using h = Global.System.Security.Cryptography.HashAlgorithm.Create(hashAlgorithm.Name)
                Return h.ComputeHash(data, offset, count)
            End Using
        End Function

        Public Overrides Function ExportParameters(ByVal includePrivateParameters As Boolean) As RSAParameters
            Return clave.ExportParameters(includePrivateParameters)
        End Function

        Public Overrides Sub ImportParameters(ByVal parameters As RSAParameters)
            clave.ImportParameters(parameters)
        End Sub
    End Class
End Namespace
