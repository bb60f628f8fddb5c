Imports System.Diagnostics
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports MimeKit
Imports MimeKit.Cryptography
Imports Xunit

''' <summary>
''' Adds to the shared tests for the excelmail45dart build: a login on every send, a sender with a
''' display name, S/MIME signing and sender errors.
''' </summary>
Public Class Excelmail45DartTests
    Inherits MailProgramTests
    Protected Overrides ReadOnly Property Exe As String = ExePath("003_excelmail45dart", "excelmail45dart.exe")
    Protected Overrides ReadOnly Property StatusKey As String = "Software\VB and VBA Program Settings\PELDETRO\PELDETRO09\STATUS"
    Protected Overrides ReadOnly Property RefusedTitle As String = "SMTP接続・認証エラー"
    Protected Overrides ReadOnly Property MaskedPassword As String = "PASS:****"
    ''' <summary>
    ''' Appended after the port, so each common send logs in, and CheckSent then expects exactly
    ''' these credentials.
    ''' </summary>
    Protected Overrides ReadOnly Property SendLogin As String = " user:mailuser pass:mailpass"
    Protected Overrides ReadOnly Property FromLine As String = "送信者 <sender@example.com>"

    Protected Overrides Sub CheckSent(mail As TestSmtpServer.Mail, message As MimeMessage)
        Assert.Equal("LOGIN mailuser mailpass", mail.Login)
        Dim sender As MailboxAddress = message.From.Mailboxes.Single()
        Assert.Equal(("送信者", "sender@example.com"), (sender.Name, sender.Address))
    End Sub

    ''' <summary>
    ''' Gives an order transform that replaces each from: line with the given address; it is applied
    ''' to the lines before the caller's own edits.
    ''' </summary>
    Private Shared Function FromIs(address As String) As Func(Of String(), String())
        Return Function(lines) lines.Select(Function(l) If(l.StartsWith("from:"), "from:" & address, l)).ToArray()
    End Function

    ''' <summary>
    ''' Runs an external tool and fails the test on a nonzero exit code; it waits with no time
    ''' limit.
    ''' </summary>
    Private Shared Sub Exec(file As String, args As String)
        Using p As Process = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub Signed_send_arrives_as_multipart_signed()
        Dim folder As String = NewFolder()
        Dim pfx As String = Path.Combine(folder, "signer.pfx")
        ' Makes a self-signed certificate valid for two days whose email address matches the
        ' sender set below.
        Exec("openssl", $"req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=signer/emailAddress=signer@example.com -keyout {folder}/key.pem -out {folder}/cert.pem")
        ' Packs key and certificate into a PFX with password test, using SHA1 and 3DES for its
        ' protection.
        Exec("openssl", $"pkcs12 -export -in {folder}/cert.pem -inkey {folder}/key.pem -out {pfx} -passout pass:test -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        ' Imports the PFX with its private key through certmgr, besides the store Add below.
        Exec("certmgr", $"-importKey -c -p test My {pfx}")
        Dim certificate As New X509Certificate2(pfx, "test")
        Using store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadWrite)
            store.Add(certificate)
            Try
                ' The sender is the certificate's address; the nocert test below shows that a
                ' sender with no certificate fails.
                Dim result = Send("TEST_SIGNED", Function(lines) {"sig:true"}.Concat(FromIs("signer@example.com")(lines)).ToArray())
                Assert.Equal("0", Status(StatusKey, "TEST_SIGNED"))
                Dim signed = Assert.IsType(Of MultipartSigned)(Parse(Assert.Single(result.Mails)).Body)
                ' Part 1 of a multipart/signed is the detached signature; part 0, checked at the
                ' end, is the signed content.
                Assert.Equal("application/pkcs7-signature", signed(1).ContentType.MimeType)
                Using context As New TemporarySecureMimeContext()
                    Dim signature As IDigitalSignature = signed.Verify(context).Single()
                    ' Verify(True) checks only the signature and not the certificate chain, which
                    ' a self-signed certificate could not pass.
                    Assert.True(signature.Verify(True))
                    ' Thumbprint is upper-case hex, so the fingerprint is upper-cased to compare.
                    Assert.Equal(certificate.Thumbprint, signature.SignerCertificate.Fingerprint.ToUpper())
                End Using
                Assert.Contains("本文です。", CType(signed(0), Multipart).OfType(Of TextPart)().First().Text)
            Finally
                ' Runs even when an assertion fails, so the certificate added above does not stay
                ' in the store.
                store.Remove(certificate)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Signing_without_a_certificate_for_the_sender_reports_an_error()
        AssertReported("電子署名エラー", "TEST_NOCERT", Function(lines) {"sig:true"}.Concat(FromIs("nocert@example.com")(lines)).ToArray())
    End Sub

    <Fact>
    Public Sub Sender_that_is_no_address_reports_an_error()
        ' a<>b is not a usable address, so setting the sender must fail with this title.
        AssertReported("FROMセットエラー", "TEST_FROM", FromIs("a<>b"))
    End Sub
End Class
