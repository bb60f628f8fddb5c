' Stand-in for the Dart mail component's message types (namespace Dart.Mail), which no registry
' serves. Only the members that 003_excelmail45dart's Module1 calls are here; MimeKit builds and
' signs the message.

Namespace Mail
    Public Class Part
        ''' <summary>"default" is the encoding of the text and the subject of every message sent.</summary>
        Public Shared ReadOnly Property EncodingMap As New Dictionary(Of String, Encoding)
    End Class

    Public Class HeaderField
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As String

        Public Sub New(name As String, value As String)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class HeaderCollection
        Private ReadOnly list As HeaderList

        Friend Sub New(list As HeaderList)
            Me.list = list
        End Sub

        Public Sub Add(name As String, field As HeaderField)
            list.Add(field.Name, Part.EncodingMap("default"), field.Value)
        End Sub

        ''' <summary>Takes every header of that name out of the message.</summary>
        Public Sub Remove(name As String)
            list.RemoveAll(name)
        End Sub
    End Class

    Public Class Attachment
        Friend ReadOnly Property Content As MimePart

        ''' <summary>Reads the file now, so a missing one fails here.</summary>
        Public Sub New(path As String)
            Dim name As String = IO.Path.GetFileName(path)
            Content = New MimePart(MimeTypes.GetMimeType(name)) With {
                .Content = New MimeContent(New MemoryStream(File.ReadAllBytes(path))),
                .ContentDisposition = New ContentDisposition(ContentDisposition.Attachment),
                .ContentTransferEncoding = ContentEncoding.Base64,
                .FileName = name}
        End Sub
    End Class

    Public Class MailMessage
        Private ReadOnly mime As New MimeMessage()
        Private ReadOnly html As String
        Private signed As MimeEntity

        Public Property Text As String = ""
        ''' <summary>Comma-separated addresses, each with or without a display name.</summary>
        Public Property [To] As String = ""
        Public Property Cc As String = ""
        Public Property Bcc As String = ""
        Public Property From As String = ""
        Public Property Subject As String = ""
        Public ReadOnly Property Headers As HeaderCollection
        Public ReadOnly Property Attachments As New List(Of Attachment)

        Public Sub New()
            Headers = New HeaderCollection(mime.Headers)
        End Sub

        ''' <summary>A message whose body is the HTML when one is given, else the text.</summary>
        Public Sub New(text As String, html As String, attachments As IEnumerable(Of Attachment))
            Me.New()
            Me.Text = If(text, "")
            Me.html = html
            If attachments IsNot Nothing Then Me.Attachments.AddRange(attachments)
        End Sub

        Private Function Body() As MimeEntity
            Dim textPart As New TextPart(If(html Is Nothing, "plain", "html"))
            textPart.SetText(Part.EncodingMap("default"), If(html, Text))
            If Attachments.Count = 0 Then Return textPart
            Dim mixed As New Multipart("mixed") From {textPart}
            For Each attachment As Attachment In Attachments
                mixed.Add(attachment.Content)
            Next
            Return mixed
        End Function

        ''' <summary>
        ''' Signs the body as it stands now as S/MIME (multipart/signed). The signature carries the
        ''' signing certificate; the certificates above it are not looked up, whatever the include
        ''' option, and the further options are not used.
        ''' </summary>
        Public Sub SecureSign(certificate As X509Certificate2, includeOption As X509IncludeOption, ParamArray options As Object())
            Using context As New TemporarySecureMimeContext()
                signed = MultipartSigned.Create(context, New CmsSigner(certificate), Body())
            End Using
        End Sub

        Friend Function ToMime() As MimeMessage
            Dim encoding As Encoding = Part.EncodingMap("default")
            SetAddresses(mime.From, From, encoding)
            SetAddresses(mime.To, [To], encoding)
            SetAddresses(mime.Cc, Cc, encoding)
            SetAddresses(mime.Bcc, Bcc, encoding)
            mime.Headers.Replace(HeaderId.Subject, encoding, Subject)
            mime.Body = If(signed, Body())
            Return mime
        End Function

        Private Shared Sub SetAddresses(list As InternetAddressList, addresses As String, encoding As Encoding)
            list.Clear()
            If Len(addresses) > 0 Then
                For Each address As InternetAddress In InternetAddressList.Parse(addresses)
                    address.Encoding = encoding
                    list.Add(address)
                Next
            End If
        End Sub
    End Class
End Namespace
