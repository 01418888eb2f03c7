' Stand-in for Windows CNG's System.Security.Cryptography.RSACng: Mono has no CNG, so the RSACng
' wraps an RSA key Mono has and hands every operation on to it. Compiled into xSigner, whose
' RSACngSignature names RSACng. Only the members that it and iText call.
Imports System.Security.Cryptography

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
