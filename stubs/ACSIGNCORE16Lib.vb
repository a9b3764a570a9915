' Stand-in for the signature component ACSIGNCORE16Lib: a drawing file is signed when a detached
' CMS signature of its bytes lies beside it as <file>.p7s (DER); System.Security checks it.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates

Namespace ACSIGNCORE16Lib
    Public Class AdskSystemTime
        Public Year, Month, Day, Hour, Minutes, Seconds As Integer
        Friend Sub New(ByVal time As DateTime)
            Year = time.Year : Month = time.Month : Day = time.Day
            Hour = time.Hour : Minutes = time.Minute : Seconds = time.Second
        End Sub
    End Class

    Public Class AdskSignDWG
        Public Sub IsFileSigned(ByVal file As String, ByVal reserved As Object, ByRef isSigned As Integer)
            isSigned = If(IO.File.Exists(file & ".p7s"), 1, 0)
        End Sub

        Public Sub VerifySign(ByVal file As String, ByVal reserved As Object, ByRef isValid As Integer)
            Dim cms As SignedCms = Decode(file)
            Try
                cms.CheckSignature(True)
                isValid = 1
            Catch ex As CryptographicException
                isValid = 0
            End Try
        End Sub

        Public Sub ExtractSignatureInfo(ByVal file As String, ByVal reserved As Object, ByRef subject As String,
                                        ByRef issuer As String, ByRef email As String, ByRef serialNumber As String,
                                        ByRef x500 As String, ByRef comment As String, ByRef notBefore As AdskSystemTime,
                                        ByRef expires As AdskSystemTime, ByRef timeServer As String,
                                        ByRef timeStamp As AdskSystemTime)
            Dim signer As SignerInfo = Decode(file).SignerInfos(0)
            Dim cert As X509Certificate2 = signer.Certificate
            subject = cert.GetNameInfo(X509NameType.SimpleName, False)
            issuer = cert.GetNameInfo(X509NameType.SimpleName, True)
            email = cert.GetNameInfo(X509NameType.EmailName, False)
            serialNumber = cert.SerialNumber
            x500 = cert.Subject
            notBefore = New AdskSystemTime(cert.NotBefore)
            expires = New AdskSystemTime(cert.NotAfter)
            For Each attribute As CryptographicAttributeObject In signer.SignedAttributes
                If attribute.Oid.Value = "1.2.840.113549.1.9.5" Then
                    timeStamp = New AdskSystemTime(New Pkcs9SigningTime(attribute.Values(0).RawData).SigningTime.ToLocalTime())
                End If
            Next
        End Sub

        Private Function Decode(ByVal file As String) As SignedCms
            Dim cms As New SignedCms(New ContentInfo(IO.File.ReadAllBytes(file)), True)
            Try
                cms.Decode(IO.File.ReadAllBytes(file & ".p7s"))
            Catch ex As CryptographicException
                Throw New COMException(ex.Message)
            End Try
            Return cms
        End Function
    End Class
End Namespace
