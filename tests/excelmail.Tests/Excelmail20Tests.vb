Imports System.Text
Imports MimeKit
Imports Xunit

''' <summary>
''' Runs the shared tests against the excelmail20 build, with its own checks for the stc: code page
''' line.
''' </summary>
Public Class Excelmail20Tests
    Inherits MailProgramTests
    Protected Overrides ReadOnly Property Exe As String = ExePath("002_excelmail20", "excelmail20.exe")

    <Fact>
    Public Sub Utf16_order_file_with_code_page_sends_title_and_body_in_it()
        ' Prepends an stc: line holding a name and a code page after a dollar, writes the order as
        ' UTF-16 (Encoding.Unicode), and passes flag 1 instead of the default 0.
        Dim result = Send("TEST_UTF16", Function(lines) {"stc:utf8$65001"}.Concat(lines).ToArray(), "1", Encoding.Unicode)
        Assert.Equal("0", Status(StatusKey, "TEST_UTF16"))
        Dim mail = Assert.Single(result.Mails)
        ' Checks the raw bytes, so the subject is shown to go out as a UTF-8 encoded word and not
        ' merely to decode.
        Assert.Contains("subject: =?utf-8?", Encoding.ASCII.GetString(mail.Data).ToLower())
        Dim message As MimeMessage = Parse(mail)
        Assert.Equal("テスト件名", message.Subject)
        Assert.Equal("utf-8", message.BodyParts.OfType(Of TextPart)().First().ContentType.Charset.ToLower())
        Assert.Contains("本文です。", message.TextBody)
    End Sub

    <Fact>
    Public Sub Code_page_without_dollar_reports_an_error()
        ' The same stc: line without the dollar and code page must fail with this title.
        AssertReported("文字コード指定エラー", "TEST_STC", Function(lines) {"stc:utf8"}.Concat(lines).ToArray())
    End Sub
End Class
