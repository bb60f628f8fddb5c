Imports System.IO
Imports System.Linq
Imports System.Text
Imports MimeKit
Imports Xunit

''' <summary>
''' The jobs that every program does: the version box, a send, and the error reports. Each
''' program's class says which exe it is and where it keeps its status.
''' </summary>
Public MustInherit Class MailProgramTests
    ''' <summary>
    ''' Each subclass names its built program; every test below runs against it.
    ''' </summary>
    Protected MustOverride ReadOnly Property Exe As String
    ''' <summary>
    ''' Registry key under the current user where the program writes each run's status; the tests
    ''' expect 0 after a send and 9 after an error.
    ''' </summary>
    Protected Overridable ReadOnly Property StatusKey As String = "Software\VB and VBA Program Settings\DHT\DHT09\STATUS"
    Protected Overridable ReadOnly Property RefusedTitle As String = "メイン送信エラー"
    ''' <summary>Tokens after the port on the smtp: line for a send, e.g. a login.</summary>
    Protected Overridable ReadOnly Property SendLogin As String = ""
    Protected Overridable ReadOnly Property FromLine As String = "sender@example.com"
    ''' <summary>How the error file shows a password, where it shows one at all.</summary>
    Protected Overridable ReadOnly Property MaskedPassword As String = Nothing

    ''' <summary>
    ''' The valid order every test starts from; each test passes a transform that edits these lines.
    ''' It also writes att.txt, so the attach: line names a real file.
    ''' </summary>
    Private Function Order(port As Integer, folder As String) As String()
        File.WriteAllText(Path.Combine(folder, "att.txt"), "attached")
        ' head: splits name and value with $$$, so the send test expects X-Order to be 42; the
        ' lines after body: are the body text.
        Return {"smtp:127.0.0.1 port:" & port & SendLogin, "from:" & FromLine, "to:to1@example.com,to2@example.com",
                "cc:cc@example.com", "bcc:bcc@example.com", "attach:" & Path.Combine(folder, "att.txt"),
                "dat", "head:X-Order$$$42", "title:テスト件名", "body:", "本文です。", "二行目"}
    End Function

    ''' <summary>Runs the program on the order lines and gives the mails that arrived.</summary>
    Protected Function Send(name As String, lines As Func(Of String(), String()), Optional flag As String = "0", Optional encoding As Encoding = Nothing) As (Folder As String, Mails As List(Of TestSmtpServer.Mail))
        Dim folder As String = NewFolder()
        ' Clearing the status first means that any value read afterwards was written by this run.
        ClearStatus(StatusKey, name)
        ' The server starts before the order is written, so its port can go into the smtp: line;
        ' disposing it after the run stops the listener.
        Using server As New TestSmtpServer()
            ' lines gets the base order and returns the edited one; the arguments are the status
            ' name, the folder, the order file's name inside the folder, and the flag.
            Run(Exe, name, folder, WriteOrder(folder, lines(Order(server.Port, folder)), encoding), flag)
            ' Gives the server's own list, holding the mails that arrived before the program
            ' ended.
            Return (folder, server.Mails)
        End Using
    End Function

    Protected Shared Function Parse(mail As TestSmtpServer.Mail) As MimeMessage
        ' Data holds the DATA lines with the dot-stuffing removed, which is the whole message as
        ' sent.
        Return MimeMessage.Load(New MemoryStream(mail.Data))
    End Function

    <Fact>
    Public Sub Version_box_stays_open_and_writes_no_status()
        ClearStatus(StatusKey, "STATUS_NO")
        Using p = Start(Exe)
            ' With no arguments the program shows a version box; ending within 8 seconds fails the
            ' test, and a still-running process is killed.
            Dim exited As Boolean = p.WaitForExit(8000)
            If Not exited Then p.Kill()
            Assert.False(exited, "the program ended instead of showing its version box")
        End Using
        ' Showing the box must write no status under this name.
        Assert.Null(Status(StatusKey, "STATUS_NO"))
    End Sub

    <Fact>
    Public Sub Send_delivers_addresses_header_japanese_text_and_attachment()
        Dim result = Send("TEST_SEND", Function(lines) lines)
        Assert.Equal("0", Status(StatusKey, "TEST_SEND"))
        Dim mail As TestSmtpServer.Mail = Assert.Single(result.Mails)
        ' The envelope includes the bcc address; the list is sorted, so the order of RCPT commands
        ' does not matter.
        Assert.Equal({"bcc@example.com", "cc@example.com", "to1@example.com", "to2@example.com"}, mail.Recipients.OrderBy(Function(a) a))
        Dim message As MimeMessage = Parse(mail)
        Assert.Equal({"to1@example.com", "to2@example.com"}, message.To.Mailboxes.Select(Function(m) m.Address))
        Assert.Equal("cc@example.com", message.Cc.Mailboxes.Single().Address)
        Assert.Equal("42", message.Headers("X-Order"))
        Assert.Equal("テスト件名", message.Subject)
        ' Carriage returns are removed, so the check holds whatever line ending the body uses.
        Assert.Contains("本文です。" & vbLf & "二行目", message.TextBody.Replace(vbCr, ""))
        Dim attachment = Assert.IsAssignableFrom(Of MimePart)(message.Attachments.Single())
        Assert.Equal("att.txt", attachment.FileName)
        Using content As New MemoryStream()
            attachment.Content.DecodeTo(content)
            Assert.Equal("attached", Encoding.ASCII.GetString(content.ToArray()))
        End Using
        ' Lets each program add its own checks on the same mail.
        CheckSent(mail, message)
    End Sub

    ''' <summary>Runs an order that must fail: no mail, status 9, and the error file's title. Gives the file's text.</summary>
    Protected Function AssertReported(title As String, name As String, lines As Func(Of String(), String())) As String
        Dim result = Send(name, lines)
        ' A failing order must send nothing, set status 9 and write err_msg_<name>.txt in the
        ' folder, beginning with the title.
        Assert.Empty(result.Mails)
        Assert.Equal("9", Status(StatusKey, name))
        Dim text As String = ErrorFile(result.Folder, name)
        Assert.StartsWith(title, text)
        Return text
    End Function

    ''' <summary>What a program's own send adds to the common checks.</summary>
    Protected Overridable Sub CheckSent(mail As TestSmtpServer.Mail, message As MimeMessage)
    End Sub

    <Fact>
    Public Sub Order_without_to_reports_an_error()
        ' Drops the to: line.
        AssertReported("to 指定なしエラー", "TEST_NOTO", Function(lines) lines.Where(Function(l) Not l.StartsWith("to:")).ToArray())
    End Sub

    <Fact>
    Public Sub Order_ending_after_dat_or_title_reports_an_error()
        ' Cutting before head: leaves the order ending after dat, and cutting before body: leaves
        ' it ending after title:, and each gives its own error.
        AssertReported("タイトル 指定エラー", "TEST_ENDDAT", Function(lines) lines.TakeWhile(Function(l) Not l.StartsWith("head:")).ToArray())
        AssertReported("メール内容 指定エラー", "TEST_ENDTITLE", Function(lines) lines.TakeWhile(Function(l) Not l.StartsWith("body:")).ToArray())
    End Sub

    <Fact>
    Public Sub Missing_attachment_reports_an_error()
        ' Adds a second, non-existent file to the attach: list.
        AssertReported("添付ファイルセットエラー", "TEST_ATTACH", Function(lines) lines.Select(Function(l) If(l.StartsWith("attach:"), l & ",missing.txt", l)).ToArray())
    End Sub

    <Fact>
    Public Sub Refused_connection_reports_an_error_with_the_password_hidden()
        Dim closed As Integer = ClosedPort()
        ' Points the smtp: line at a port where nothing listens, with a login whose password must
        ' not show in the error file.
        Dim text As String = AssertReported(RefusedTitle, "TEST_REFUSED", Function(lines) lines.Select(Function(l) If(l.StartsWith("smtp:"), "smtp:127.0.0.1 port:" & closed & " user:someone pass:secret99", l)).ToArray())
        Assert.DoesNotContain("secret99", text)
        ' Where MaskedPassword is Nothing, only the absence of the password is checked.
        If MaskedPassword IsNot Nothing Then Assert.Contains(MaskedPassword, text)
    End Sub
End Class
