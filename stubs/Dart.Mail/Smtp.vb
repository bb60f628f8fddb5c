' Stand-in for the Dart mail component (namespaces Dart and Dart.Mail), which no registry serves.
' It holds only the members that 003_excelmail45dart's Module1 calls, and hands the SMTP session
' on to MailKit.

''' <summary>When the session turns on TLS: Explicit is STARTTLS after the greeting.</summary>
Public Enum Encrypt
    None
    Explicit
End Enum

Public Class SecurityOptions
    Public Property Encrypt As Encrypt
    Public Property Protocols As SslProtocols
    Public Property ValidationCallback As RemoteCertificateValidationCallback
End Class

Public Class IPEndPoint
    Public ReadOnly Property HostNameOrAddress As String
    Public ReadOnly Property Port As Integer

    Public Sub New(hostNameOrAddress As String, port As Integer)
        Me.HostNameOrAddress = hostNameOrAddress
        Me.Port = port
    End Sub
End Class

Namespace Mail
    Public Enum Authentication
        None
        Login
    End Enum

    Public Class SmtpSession
        Public Property Security As New SecurityOptions
        Public Property RemoteEndPoint As IPEndPoint
        Public Property Username As String = ""
        Public Property Password As String = ""
        Public Property Authentication As Authentication
    End Class

    Public Class Smtp
        Private client As SmtpClient

        Public Property Session As New SmtpSession

        ''' <summary>587, the submission port, for STARTTLS; else 25.</summary>
        Public Shared Function GetDefaultPort(session As SmtpSession) As Integer
            Return If(session.Security.Encrypt = Encrypt.Explicit, 587, 25)
        End Function

        Public Sub Connect()
            client = New SmtpClient() With {
                .SslProtocols = Session.Security.Protocols,
                .ServerCertificateValidationCallback = Session.Security.ValidationCallback}
            client.Connect(Session.RemoteEndPoint.HostNameOrAddress, Session.RemoteEndPoint.Port,
                           If(Session.Security.Encrypt = Encrypt.Explicit, SecureSocketOptions.StartTls, SecureSocketOptions.None))
        End Sub

        ''' <summary>Logs in with LOGIN when the session asks for it; otherwise does nothing.</summary>
        Public Sub Authenticate()
            If Session.Authentication = Authentication.Login Then
                client.Authenticate(New SaslMechanismLogin(Session.Username, Session.Password))
            End If
        End Sub

        Public Sub Send(message As MailMessage)
            client.Send(message.ToMime())
        End Sub

        Public Sub Close()
            client.Disconnect(True)
            client.Dispose()
        End Sub
    End Class
End Namespace
