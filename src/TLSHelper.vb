Imports System
Imports System.Net
Imports System.Net.Security

Public NotInheritable Class TLSHelper

    Private Sub New()
        ' Prevent instantiation
    End Sub

    ''' <summary>
    ''' Initializes the HttpWebRequest environment settings for the application.
    ''' Configures TLS, certificate revocation checking, and other global policies.
    ''' </summary>
    Public Shared Sub Initialize()
        ' Set modern TLS security
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ' Assigning Tls12 above allows TLS 1.2 only; bodies are sent without waiting for a
        ' 100-Continue reply.
        ServicePointManager.Expect100Continue = False

        ServicePointManager.DefaultConnectionLimit = 500
        ServicePointManager.CheckCertificateRevocationList = True
    End Sub

End Class
