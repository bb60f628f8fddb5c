' Sends one e-mail described by a text file and reports progress through a registry status value.
' Main takes the status value name, folder, file name and an input encoding flag from the command
' line, then mail_send reads the file in a fixed order: directive lines, optional head: lines, a
' title: line, a body: line and the body text. The parsed settings configure the shared Smtp
' component and a MailMessage, to which attachments and an optional signature made with a
' certificate from the current user's store are added before connecting and sending. Each stage
' writes a numeric code to the status value, and detected failures go through err_set, which
' writes an err_msg text file beside the mail file and sets code 9.
Imports System.IO
Imports System.Collections.Specialized
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Security
Imports Microsoft.Win32

Imports Dart
Imports Dart.Mail

''' <summary>
''' Keeps its state in module-level fields so that Main, mail_send and the error and registry
''' helpers share the same status value name and mail folder without passing them around.
''' </summary>
Module Module1
    ''' <summary>
    ''' Shown by Main when started without arguments and written into every error file after the
    ''' ':exe:' marker.
    ''' </summary>
    Public Const ver_str As String = "Ver:S-33.01.14 :  2025.06 : DotNet48"

    ''' <summary>
    ''' Single SMTP component for the process; mail_send sets its session security, endpoint,
    ''' credentials and authentication before calling Connect, Authenticate, Send and Close in that
    ''' order.
    ''' </summary>
    Private WithEvents now_DART_Smtp1 As New Smtp

    ''' <summary>
    ''' Folder of the mail file, from the second argument; error files are written here, and an
    ''' empty value makes the error writer set status 98 instead.
    ''' </summary>
    Public mail_folder As String
    Public mail_file As String
    ''' <summary>
    ''' Raw text after the 'smt' directive: a server token optionally followed by space-separated
    ''' KEY:value options; error messages include it only through mask_smtp_pass.
    ''' </summary>
    Public smtp_str As String
    Public from_str As String
    ''' <summary>
    ''' Fourth argument; any value other than "0" makes mail_send read the mail file as UTF-16
    ''' instead of Shift-JIS.
    ''' </summary>
    Public arg_strcd_str As String
    ''' <summary>
    ''' Name of the registry value that carries the status code, also used in the error file name;
    ''' "STATUS_NO" is used when no argument supplies it.
    ''' </summary>
    Public reg_val As String
    ''' <summary>
    ''' Last status code passed to s99_registry_write; err_set and the writer helpers change it as
    ''' well as mail_send.
    ''' </summary>
    Public rw_string As String
    ''' <summary>
    ''' Attachment paths as one comma-separated list from the 'att' directive.
    ''' </summary>
    Public attach_str As String

    ''' <summary>
    ''' Subkey under HKEY_CURRENT_USER in which s99_registry_write creates the status value.
    ''' </summary>
    Public Const m_reg_subkey As String = "Software\VB and VBA Program Settings\PELDETRO\PELDETRO09\STATUS"

    ''' <summary>
    ''' Arguments are positional: 0 status value name, 1 folder, 2 file name, 3 input encoding flag;
    ''' extra arguments are ignored and missing ones keep the defaults set just below.
    ''' </summary>
    Public Sub Main(ByVal CmdArgs() As String)
        Dim now_i As Integer

        mail_folder = ""
        mail_file = ""
        reg_val = "STATUS_NO"
        arg_strcd_str = "0"

        If CmdArgs.Length > 0 Then
            '起動にマクロからの場合、マクロが利用するレジストリー変数の設定
            For now_i = 0 To UBound(CmdArgs)
                Select Case now_i
                    Case 0
                        reg_val = CmdArgs(now_i)
                    Case 1
                        mail_folder = CmdArgs(now_i)
                    Case 2
                        mail_file = CmdArgs(now_i)
                    Case 3
                        arg_strcd_str = CmdArgs(now_i)
                End Select
            Next
            ' Status 2 is written under the value named by the first argument, which is why
            ' reg_val must be assigned before this call.
            rw_string = "2"
            s99_registry_write(rw_string)
            '起動ならここから
            mail_send()
        Else
            '開発時のみここから
            MsgBox("メール一括送信用中核モジュール" & ":" & ver_str)
        End If
    End Sub

    ''' <summary>
    ''' Runs the send in stages and stops at the first reported error; codes 3, 6, 7 and 8 mark the
    ''' stages reached, and 0 is written only after Send and Close both return.
    ''' </summary>
    Public Sub mail_send()
        rw_string = "3"
        s99_registry_write(rw_string)

        Dim FRM_str As String = ""
        Dim TO_str As String = ""
        Dim CC_str As String = ""
        Dim BCC_str As String = ""
        Dim title_str As String = ""
        Dim MAIL_str As String = ""

        Dim html_flg As Boolean = False

        Dim body_CODE_str As String = ""
        Dim body_CODE As Integer = 0

        ' The body encoding stays at code page 932 unless the 'stc' directive gives a non-zero
        ' number.
        Dim body_ENCODE As System.Text.Encoding = System.Text.Encoding.GetEncoding(932)       'shift-jis

        Dim flg_sign As Boolean = False

        Dim in_CODE As System.Text.Encoding


        ' The input file's encoding is chosen only from the fourth argument and is independent of
        ' the body encoding used when sending.
        If arg_strcd_str <> "0" Then
            in_CODE = System.Text.Encoding.GetEncoding("utf-16")
        Else
            in_CODE = System.Text.Encoding.GetEncoding("Shift-jis")
        End If

        Dim file_reader As New System.IO.StreamReader(mail_folder & "\" & mail_file, in_CODE)

        Dim all_line_str As String

        Dim one_line_str As String

        ' Receives the split attachment list; indices 0 to 1000 are available.
        Dim str_list(1000) As String
        Dim now_list_num As Integer

        Dim now_i As Integer
        now_i = 0

        ' Directive section: at most 100 lines are read, blank lines included, and a line whose
        ' first three letters are 'dat' in any case ends it. The lowercased three-letter prefix
        ' selects the field and a fixed-length Substring drops the label, e.g. 'to:a,b' yields
        ' 'a,b' and 'bcc:x' yields 'x'; an unknown prefix is ignored and a later line with the
        ' same prefix overwrites the earlier value.
        Dim do_max As Integer = 100
        now_i = 1
        Do While now_i <= do_max
            one_line_str = file_reader.ReadLine()
            If Len(one_line_str) > 0 Then
                Select Case Mid(one_line_str, 1, 3).ToLower()
                    Case "smt"   'SMTPサーバーURL
                        smtp_str = one_line_str.Substring(5)
                    Case "fro"     'Fromアドレス
                        FRM_str = one_line_str.Substring(5)
                    Case "to:"     'ToアドレスCSV
                        TO_str = one_line_str.Substring(3)
                    Case "cc:"     'CcアドレスCSV
                        CC_str = one_line_str.Substring(3)
                    Case "bcc"     'BccアドレスCSV
                        BCC_str = one_line_str.Substring(4)
                    Case "att"   '添付ファイル名CSV
                        attach_str = one_line_str.Substring(7)
                    Case "htm"     'html形式送信かのフラグが
                        ' The HTML flag turns on only when the text after the ninth character
                        ' equals TRUE in any case; any other value leaves it False. The 'sig' flag
                        ' below follows the same rule after the fourth character.
                        If one_line_str.Substring(9).ToUpper() = "TRUE" Then
                            html_flg = True
                        End If
                    Case "stc"   '文字コード
                        body_CODE_str = one_line_str.Substring(5)
                    Case "sig"   '電子署名
                        If one_line_str.Substring(4).ToUpper() = "TRUE" Then
                            flg_sign = True
                        End If
                    Case "dat"
                        Exit Do
                End Select
            End If
            now_i += 1
        Loop

        ' Server, From and To are required; Cc, Bcc, attachments, headers and the flags may be
        ' absent.
        If Len(smtp_str) <= 0 Then
            err_set("SMTPサーバー 指定なしエラー", "SMTPサーバー 指定なしエラー")
            Exit Sub
        End If
        If Len(FRM_str) <= 0 Then
            err_set("from 指定なしエラー", "from 指定なしエラー")
            Exit Sub
        End If
        If Len(TO_str) <= 0 Then
            err_set("to 指定なしエラー", "to 指定なしエラー")
            Exit Sub
        End If

        ' The 'stc' value must contain '$' and the text after it picks a code page: 'x$932' gives
        ' 932, 'x$' or 'x$0' keeps the default, and a non-numeric or unknown number is reported as
        ' an error.
        If Len(body_CODE_str) > 0 Then
            If InStr(body_CODE_str, "$") <= 0 Then
                err_set("文字コード指定エラー", "$なしエラー" & body_CODE_str)
                Exit Sub
            Else
                ' Only the second piece of the split is used, so in 'a$932$1' the number read is
                ' 932.
                Dim body_CODE_str_NUM As String = body_CODE_str.Split("$"c).GetValue(1)
                If Len(body_CODE_str_NUM) <= 0 Then
                    body_CODE_str_NUM = "0"
                End If
                If IsNumeric(body_CODE_str_NUM) Then
                    body_CODE = CLng(body_CODE_str_NUM)
                Else
                    err_set("文字コード指定エラー", "$の後に数値なしエラー" & body_CODE_str)
                    Exit Sub
                End If

                If body_CODE <> 0 Then
                    Try
                        body_ENCODE = System.Text.Encoding.GetEncoding(body_CODE)
                    Catch ex As Exception
                        err_set("文字コード指定エラー", "文字コード該当なしエラー" & body_CODE_str)
                        Exit Sub
                    End Try
                End If
            End If

        End If

        ' Header section: lines starting with 'head' are collected until any other line appears,
        ' for at most 100 iterations; the line that ends the loop stays in all_line_str and must
        ' be the title.
        all_line_str = ""
        now_list_num = 1

        Dim str_head_key As String = ""
        Dim str_head_value As String = ""

        ' A NameValueCollection keeps insertion order and merges repeated keys, so later code
        ' takes only the first value given for a key.
        Dim header_list As New System.Collections.Specialized.NameValueCollection

        now_list_num = 1
        Do
            all_line_str = file_reader.ReadLine()
            Select Case Mid(all_line_str, 1, 4)
                ' Only the first four characters are compared, so 'head' and 'titl' decide the
                ' branch, and both the title branch and Case Else end the loop.
                Case "head:".Substring(0, 4)
                    str_head_key = ""
                    str_head_value = ""
                    str_head_bunkatsu(all_line_str, str_head_key, str_head_value)
                    header_list.Add(str_head_key, str_head_value)
                Case "title:".Substring(0, 4)
                    Exit Do
                Case Else
                    Exit Do
            End Select
            now_list_num += 1
            If now_list_num > 100 Then
                Exit Do
            End If
        Loop

        ' The title is everything after 'title:' on the line that ended the header loop.
        If all_line_str IsNot Nothing AndAlso all_line_str.StartsWith("title:") Then
            title_str = all_line_str.Substring(6)
        Else
            err_set("タイトル 指定エラー", all_line_str)
            Exit Sub
        End If

        ' The line right after the title must start with 'body:'; any text after 'body:' on that
        ' line is not part of the body.
        all_line_str = file_reader.ReadLine()

        If all_line_str Is Nothing OrElse Not all_line_str.StartsWith("body:") Then
            err_set("メール内容 指定エラー", all_line_str)
            Exit Sub
        End If

        'ここからmail内容
        Do
            ' Every remaining line up to end of file is appended with CRLF, so a non-empty body
            ' always ends in a line break.
            all_line_str = file_reader.ReadLine()
            If all_line_str Is Nothing Then
                Exit Do
            Else
                MAIL_str = MAIL_str & all_line_str & vbCrLf
            End If
        Loop

        '閉じる
        file_reader.Close()

        '''''''変数にセット 
        rw_string = "6"
        s99_registry_write(rw_string)

        Dim smtp_server As String = ""
        Dim smtp_port As String = ""
        Dim smtp_user As String = ""
        Dim smtp_pass As String = ""
        Dim smtp_ssl As String = ""

        ' A server string such as 'host PORT:587 USER:u PASS:p SSL:1' splits on single spaces: the
        ' first token is the host, and each later token counts only if it contains exactly one
        ' colon, so a bare 'SSL' or a value holding a colon is skipped. Keys match in any case
        ' while values keep theirs.
        If smtp_str.Split(" "c).Length > 1 Then
            Dim smtp_i As Long = 0
            Dim smtp_kubiri_str As String = ""
            For smtp_i = 1 To smtp_str.Split(" "c).Length - 1
                smtp_kubiri_str = smtp_str.Split(" "c).GetValue(smtp_i)
                If smtp_kubiri_str.Split(":"c).Length = 2 Then
                    Select Case smtp_kubiri_str.ToUpper.Split(":"c).GetValue(0)
                        Case "PORT"
                            smtp_port = smtp_kubiri_str.Split(":"c).GetValue(1)
                        Case "USER"
                            smtp_user = smtp_kubiri_str.Split(":"c).GetValue(1)
                        Case "PASS"
                            smtp_pass = smtp_kubiri_str.Split(":"c).GetValue(1)
                        Case "SSL"
                            smtp_ssl = "SSL"
                    End Select
                End If
            Next
            smtp_server = smtp_str.Split(" "c).GetValue(0)
        Else
            smtp_server = smtp_str
        End If

        Try
            ' With SSL the connection uses explicit encryption limited to TLS 1.2 or 1.3, and the
            ' server certificate is checked by OnRemoteCertificateValidationCallback.
            If smtp_ssl = "SSL" Then
                now_DART_Smtp1.Session.Security.Encrypt = Encrypt.Explicit
                now_DART_Smtp1.Session.Security.Protocols = SslProtocols.Tls12 Or SslProtocols.Tls13
                now_DART_Smtp1.Session.Security.ValidationCallback = AddressOf OnRemoteCertificateValidationCallback
            End If

            Dim con_port_num As Integer = 0
            Dim port_err_flg As Boolean = False

            ' An empty, "0" or non-numeric port falls back to the library default for this
            ' session, which is asked only after the encryption mode has been set; e.g. 'PORT:abc'
            ' uses the default and 'PORT:587' uses 587.
            If smtp_port = "" Or smtp_port = "0" Then
                port_err_flg = True
            Else
                If IsNumeric(smtp_port) Then
                    con_port_num = smtp_port
                Else
                    port_err_flg = True
                End If
            End If
            If port_err_flg Then
                con_port_num = Smtp.GetDefaultPort(now_DART_Smtp1.Session)
            End If

            now_DART_Smtp1.Session.RemoteEndPoint = New IPEndPoint(smtp_server, con_port_num)

            now_DART_Smtp1.Session.Username = smtp_user
            now_DART_Smtp1.Session.Password = smtp_pass

            ' Login authentication is requested only when a user or a password was given;
            ' otherwise no authentication mode is set here.
            If Len(smtp_user) + Len(smtp_pass) > 0 Then
                now_DART_Smtp1.Session.Authentication = Dart.Mail.Authentication.Login
            End If

            ' Puts the chosen body encoding into the library's shared EncodingMap under the
            ' 'default' key before the message is built.
            Dart.Mail.Part.EncodingMap("default") = body_ENCODE
        Catch ex As Exception
            ' The error text gathers the messages of the exception and of up to two levels of
            ' inner exceptions plus the full exception text; the server string is passed through
            ' mask_smtp_pass so a PASS: value is not written out.
            Dim ee1_message As String = ex.Message
            Dim ee1_sub_exception As New System.Exception
            ee1_sub_exception = ex.InnerException
            Dim ee2_message As String = ""
            Dim ee3_message As String = ""

            If Not ee1_sub_exception Is Nothing Then
                ee2_message = ee1_sub_exception.Message

                Dim ee2_sub_exception As New System.Exception
                ee2_sub_exception = ee1_sub_exception.InnerException
                If Not ee2_sub_exception Is Nothing Then
                    ee3_message = ee2_sub_exception.Message
                End If

            End If

            Dim wk_err_content As String = "err:" & ee1_message & " : " & ex.ToString & vbCrLf & "*:" & ee2_message & vbCrLf & "*:" & ee3_message & "*:" & mask_smtp_pass(smtp_str)
            err_set("smtpセットエラー", wk_err_content)
            Exit Sub
        End Try

        Dim sm1_MailMessage As New MailMessage
        Dim sm1_fromaddress As String = ""

        Try
            ' Plain text goes into Text of the existing message; for HTML a new message is built
            ' from the body with the three-argument constructor, replacing the empty one.
            If html_flg = False Then
                sm1_MailMessage.Text = MAIL_str
            Else
                sm1_MailMessage = New MailMessage(Nothing, MAIL_str, Nothing)
            End If

            ' Recipients are assigned as the raw comma-separated text from the directives.
            sm1_MailMessage.To = TO_str
            sm1_MailMessage.Cc = CC_str
            sm1_MailMessage.Bcc = BCC_str
            sm1_MailMessage.From = FRM_str
            ' The bare address is taken from the From value stored on the message and is later
            ' used to find a signing certificate; an empty result stops the run.
            sm1_fromaddress = get_FROM_mail_address(sm1_MailMessage.From)
            If Len(sm1_fromaddress) <= 0 Then
                Dim wk_err_content As String = "err:FROMが正しくありません： " & sm1_MailMessage.From
                err_set("FROMセットエラー", wk_err_content)
                Exit Sub
            End If

            ' Header lines are applied in order: a non-empty value adds a header field under that
            ' name, and an empty value removes any header of that name, e.g. 'head:X-A$$$' removes
            ' X-A.
            If header_list.Count > 0 Then
                Dim i_h As Integer
                Dim i_k As String
                Dim i_v As String
                For i_h = 1 To header_list.Count
                    ' Keys and GetValues are indexed from 0, hence i_h - 1; only the first value
                    ' of a repeated key is used.
                    i_k = header_list.Keys(i_h - 1)
                    i_v = header_list.GetValues(i_h - 1)(0)
                    If Len(i_v) > 0 Then
                        sm1_MailMessage.Headers.Add(i_k, New HeaderField(i_k, i_v))
                    Else
                        sm1_MailMessage.Headers.Remove(i_k)
                    End If
                Next
            End If


            sm1_MailMessage.Subject = title_str
        Catch ex As Exception
            Dim ee1_message As String = ex.Message
            Dim ee1_sub_exception As New System.Exception
            ee1_sub_exception = ex.InnerException
            Dim ee2_message As String = ""
            Dim ee3_message As String = ""

            If Not ee1_sub_exception Is Nothing Then
                ee2_message = ee1_sub_exception.Message

                Dim ee2_sub_exception As New System.Exception
                ee2_sub_exception = ee1_sub_exception.InnerException
                If Not ee2_sub_exception Is Nothing Then
                    ee3_message = ee2_sub_exception.Message
                End If

            End If

            ' Unlike the SMTP handlers, this error text leaves out the server string.
            Dim wk_err_content As String = "err:" & ee1_message & " : " & ex.ToString & vbCrLf & "*:" & ee2_message & vbCrLf & "*:" & ee3_message
            err_set("メール項目セットエラー", wk_err_content)
            Exit Sub
        End Try

        Try
            rw_string = "7"
            s99_registry_write(rw_string)
            ' The run stops at the first path that cannot be added as an attachment, and that path
            ' is reported.
            If Len(attach_str) > 0 Then
                now_list_num = 0
                ' now_list_num comes back as the number of entries; 'a.txt,b.txt' fills
                ' str_list(0) and str_list(1) and returns 2.
                Call s99_1_line_change_csv_to_out_array(attach_str, str_list, now_list_num)
                Dim i_att As Integer
                Dim attach_str_kobetu As String
                For i_att = 1 To now_list_num
                    attach_str_kobetu = ""
                    attach_str_kobetu = str_list(i_att - 1)
                    Try
                        sm1_MailMessage.Attachments.Add(New Attachment(attach_str_kobetu))
                    Catch ex As Exception
                        Dim wk_err_content As String = "err:" & attach_str_kobetu & vbCrLf & ex.ToString
                        err_set("添付ファイルセットエラー", wk_err_content)
                        Exit Sub
                    End Try
                Next
            End If
        Catch ex As Exception
            Dim ee1_message As String = ex.Message
            Dim ee1_sub_exception As New System.Exception
            ee1_sub_exception = ex.InnerException
            Dim ee2_message As String = ""
            Dim ee3_message As String = ""

            If Not ee1_sub_exception Is Nothing Then
                ee2_message = ee1_sub_exception.Message

                Dim ee2_sub_exception As New System.Exception
                ee2_sub_exception = ee1_sub_exception.InnerException
                If Not ee2_sub_exception Is Nothing Then
                    ee3_message = ee2_sub_exception.Message
                End If

            End If

            Dim wk_err_content As String = "err:" & ee1_message & " : " & ex.ToString & vbCrLf & "*:" & ee2_message & vbCrLf & "*:" & ee3_message
            err_set("添付セットエラー", wk_err_content)
            Exit Sub
        End Try

        Try
            ' Signing replaces the message with the signed result; Nothing means no certificate in
            ' the user's store matched the From address.
            If flg_sign = True Then
                sm1_MailMessage = getSignedMessage(sm1_MailMessage, sm1_fromaddress)
                If IsNothing(sm1_MailMessage) Then
                    '対応する証明書がない場合
                    Dim wk_err_content As String = "err:FROMに対応するデジタル証明書が当PCに見つかりません : " & sm1_fromaddress
                    err_set("電子署名エラー ", wk_err_content)
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            Dim ee1_message As String = ex.Message
            Dim ee1_sub_exception As New System.Exception
            ee1_sub_exception = ex.InnerException
            Dim ee2_message As String = ""
            Dim ee3_message As String = ""

            If Not ee1_sub_exception Is Nothing Then
                ee2_message = ee1_sub_exception.Message

                Dim ee2_sub_exception As New System.Exception
                ee2_sub_exception = ee1_sub_exception.InnerException
                If Not ee2_sub_exception Is Nothing Then
                    ee3_message = ee2_sub_exception.Message
                End If

            End If

            Dim wk_err_content As String = "err:" & ex.ToString & vbCrLf & "*:" & ee1_message & vbCrLf & "*:" & ee2_message & vbCrLf & "*:" & ee3_message
            err_set("電子署名エラー", wk_err_content)
            '署名エラーで止まる
            Exit Sub
        End Try

        Try
            ' Connect and Authenticate share one handler, so a failure in either is reported under
            ' the same title.
            now_DART_Smtp1.Connect()

            now_DART_Smtp1.Authenticate()

        Catch ex As Exception
            Dim ee1_message As String = ex.Message
            Dim ee1_sub_exception As New System.Exception
            ee1_sub_exception = ex.InnerException
            Dim ee2_message As String = ""
            Dim ee3_message As String = ""

            If Not ee1_sub_exception Is Nothing Then
                ee2_message = ee1_sub_exception.Message

                Dim ee2_sub_exception As New System.Exception
                ee2_sub_exception = ee1_sub_exception.InnerException
                If Not ee2_sub_exception Is Nothing Then
                    ee3_message = ee2_sub_exception.Message
                End If

            End If

            Dim wk_err_content As String = "エラー内容　:　" & ee1_message & " : " & ee3_message & vbCrLf & "*:" & ee2_message & vbCrLf & "*SMTP_str:" & mask_smtp_pass(smtp_str) & vbCrLf & "*:" & ex.ToString
            err_set("SMTP接続・認証エラー", wk_err_content)

            Exit Sub
        End Try

        ' Status 8 is written once connected and authenticated, before sending.
        rw_string = "8"
        s99_registry_write(rw_string)

        Try
            now_DART_Smtp1.Send(sm1_MailMessage)
            ' Status 0 follows only when both Send and Close return; an exception from Close is
            ' reported as a send error.
            now_DART_Smtp1.Close()
            rw_string = "0"
            s99_registry_write(rw_string)
        Catch ex As Exception
            Dim ee1_message As String = ex.Message
            Dim ee1_sub_exception As New System.Exception
            ee1_sub_exception = ex.InnerException
            Dim ee2_message As String = ""
            Dim ee3_message As String = ""

            If Not ee1_sub_exception Is Nothing Then
                ee2_message = ee1_sub_exception.Message

                Dim ee2_sub_exception As New System.Exception
                ee2_sub_exception = ee1_sub_exception.InnerException
                If Not ee2_sub_exception Is Nothing Then
                    ee3_message = ee2_sub_exception.Message
                End If

            End If

            Dim wk_err_content As String = "エラー内容　:　" & ee1_message & " : " & ee3_message & vbCrLf & "*:" & ee2_message & vbCrLf & "*SMTP_str:" & mask_smtp_pass(smtp_str) & vbCrLf & "*:" & ex.ToString
            err_set("メイン送信エラー", wk_err_content)
            Exit Sub
        End Try

    End Sub

    Private Sub TEST_code()
    End Sub

    'PASS:の値を伏せ字にする
    Private Function mask_smtp_pass(in_str As String) As String
        ' Splits on single spaces, replaces any token starting with PASS: in any case by
        ' 'PASS:****' and rejoins with spaces, e.g. 'host pass:abc PORT:25' becomes 'host
        ' PASS:**** PORT:25'. Empty input is returned unchanged.
        If Len(in_str) <= 0 Then
            Return in_str
        End If
        Dim wk_parts() As String = in_str.Split(" "c)
        Dim i_p As Integer
        For i_p = 0 To wk_parts.Length - 1
            If wk_parts(i_p).ToUpper.StartsWith("PASS:") Then
                wk_parts(i_p) = "PASS:****"
            End If
        Next
        Return Join(wk_parts, " ")
    End Function

    '<>内のメールのみ取り出し　無ければ全体；エラーは長さゼロ"" 
    Private Function get_FROM_mail_address(in_str As String) As String
        ' Returns the text between the first '<' and the first '>', e.g. 'Name <ab>' gives i1=6,
        ' i2=9, length 2 and result 'ab'; without '<' the whole input is returned, and a '>' that
        ' is missing or before '<', or '<>' with nothing inside, returns "".
        Dim out_str As String = in_str

        If Len(in_str) > 0 Then
            Dim i1 As Integer = InStr(in_str, "<")
            Dim i2 As Integer = InStr(in_str, ">")
            Dim i2_str As String = ""
            If i1 <= 0 Then
                i2_str = in_str
            Else
                If i2 <= i1 Then
                    'エラー
                    out_str = ""
                    Return out_str
                Else
                    Dim len1 As Integer = i2 - i1 - 1
                    If len1 <= 0 Then
                        'エラー
                        out_str = ""
                        Return out_str
                    Else
                        i2_str = Mid(in_str, i1 + 1, len1)
                    End If
                End If
            End If
            out_str = i2_str
        End If

        Return out_str
    End Function

    ''' <summary>
    ''' Opens the current user's personal store and checks each certificate in store order, first by
    ''' its e-mail name and then by its subject, for a case-insensitive substring match of the From
    ''' address; the first match signs the message in place and the message is returned. Returns
    ''' Nothing when no certificate matches.
    ''' </summary>
    Private Function getSignedMessage(ByVal message As MailMessage, in_FRM_mail_address As String) As MailMessage

        Dim store As X509Store = New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Dim wk_str1 As String

        store.Open(OpenFlags.ReadOnly)

        For Each v1_X509_cert As X509Certificate2 In store.Certificates
            wk_str1 = v1_X509_cert.GetNameInfo(X509NameType.EmailName, False)
            If Len(wk_str1) > 0 Then
                If InStr(wk_str1.ToUpper, in_FRM_mail_address.ToUpper) > 0 Then
                    '証明書見つかり
                    message.SecureSign(v1_X509_cert, X509IncludeOption.ExcludeRoot, 0, True, False)
                    Return message
                End If
            End If

            wk_str1 = v1_X509_cert.Subject
            If Len(wk_str1) > 0 Then
                If InStr(wk_str1.ToUpper, in_FRM_mail_address.ToUpper) > 0 Then
                    '証明書見つかり
                    message.SecureSign(v1_X509_cert, X509IncludeOption.ExcludeRoot, 0, True, False)
                    Return message
                End If
            End If
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Accepts the server certificate only when SslPolicyErrors reports no errors.
    ''' </summary>
    Private Function OnRemoteCertificateValidationCallback(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Replaces 'Dart' and 'dart' in the message with 'Dt' and 'dt' before writing; other
    ''' capitalisations are left as they are. Status 9 is written only if the error file was
    ''' written; otherwise the writer has already set 97 or 98.
    ''' </summary>
    Public Sub err_set(err_title As String, err_msg As String)
        Dim write_fail_flg As Boolean = False
        If Len(err_msg) > 0 Then
            err_msg = err_msg.Replace("Dart", "Dt")
            err_msg = err_msg.Replace("dart", "dt")
        End If
        s99_objStreamWriter_write(err_title, err_msg, write_fail_flg)
        If write_fail_flg = False Then
            rw_string = "9"
            s99_registry_write(rw_string)
        End If
    End Sub

    Public Sub s99_objStreamWriter_write(err_title As String, err_msg As String, ByRef write_err_flg As Boolean)

        ' The flag starts True and is cleared only after the file has been written and closed.
        write_err_flg = True
        Dim err_reg_str As String = ""
        ' The file name follows the status value name, e.g. err_msg_STATUS_NO.txt, and each error
        ' overwrites the previous file.
        err_reg_str = "err_msg_" & reg_val & ".txt"
        If Len(mail_folder) > 0 Then
            Try

                ' Uses the system default encoding and puts the title, the version string and a
                ' line break before the message.
                Dim objStreamWriter As New System.IO.StreamWriter(
                        mail_folder & "\" & err_reg_str, False, System.Text.Encoding.Default)

                objStreamWriter.Write(err_title & ":exe:" & ver_str & ":" & vbCrLf & err_msg)

                objStreamWriter.Close()
                write_err_flg = False

            Catch ex As Exception
                ' 97 marks that the error file could not be written; 98 below marks that no folder
                ' was given.
                rw_string = "97"
                s99_registry_write(rw_string)

            End Try
        Else
            rw_string = "98"
            s99_registry_write(rw_string)
        End If

    End Sub

    ''' <summary>
    ''' Splits on every comma with no quoting or trimming, storing pieces from index 0 and setting
    ''' max_i to their count; a trailing comma yields a final empty piece. The caller's array must
    ''' have room for every piece.
    ''' </summary>
    Private Sub s99_1_line_change_csv_to_out_array(ByRef csv_1_line As String,
                                                     ByRef out_array_1_line() As String,
                                                     ByRef max_i As Integer)
        '戻り値は配列要素の数

        Dim now_i As Integer = 0
        Dim now_mojisu As Integer
        Dim now_moji As Char
        Dim moji_add As String = ""

        For now_mojisu = 1 To csv_1_line.Length
            now_moji = csv_1_line.Substring(now_mojisu - 1, 1)
            If now_moji = "," Then
                out_array_1_line(now_i) = moji_add
                now_i = now_i + 1
                moji_add = ""
            Else
                moji_add = moji_add & now_moji
            End If
        Next

        out_array_1_line(now_i) = moji_add
        max_i = now_i + 1

    End Sub

    ''' <summary>
    ''' Drops the first five characters and splits the rest at the first '$$$', e.g. 'head:X-A$$$v'
    ''' gives key 'X-A' and value 'v'. If there is no '$$$' or it starts the remainder, both outputs
    ''' stay empty.
    ''' </summary>
    Public Sub str_head_bunkatsu(csv_1_line As String, ByRef str_head_key As String, ByRef str_head_value As String)
        str_head_key = ""
        str_head_value = ""
        If Len(csv_1_line) > 5 Then
            Dim wk_str As String = csv_1_line.Substring(5)
            Dim i1 As Integer = wk_str.IndexOf("$$$")
            If i1 > 0 Then
                str_head_key = wk_str.Substring(0, i1)
                str_head_value = wk_str.Substring(i1 + 3)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the status value named by reg_val; if the subkey is absent, OpenSubKey returns
    ''' Nothing, the call inside Try fails and read_string stays empty.
    ''' </summary>
    Public Sub s99_registry_read(ByRef read_string As String)

        Dim regKey As Microsoft.Win32.RegistryKey =
            Microsoft.Win32.Registry.CurrentUser
        regKey = regKey.OpenSubKey(m_reg_subkey)
        read_string = ""
        Try

            read_string = regKey.GetValue(reg_val)

            regKey.Close()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' CreateSubKey opens the subkey or creates it, so the first write of a run needs no setup; the
    ''' code is stored as a string under the value named reg_val.
    ''' </summary>
    Public Sub s99_registry_write(ByRef write_string As String)

        Dim regkey As Microsoft.Win32.RegistryKey =
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(m_reg_subkey)

        regkey.SetValue(reg_val, write_string)

        regkey.Close()

    End Sub

    ''' <summary>
    ''' Tries every code page number from 1 to 65535 and lists each one the runtime accepts as
    ''' 'number , WebName , EncodingName'; numbers that throw are skipped. The numbers listed are
    ''' those usable after '$' in the 'stc' directive.
    ''' </summary>
    Public Sub test_GET_ENCODE_LIST(ByRef now_code_list As String)
        now_code_list = ""
        Dim i1 As Integer
        For i1 = 1 To 65535
            Try
                Dim en_v1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(i1)
                now_code_list = now_code_list & i1 & " , " & en_v1.WebName & " , " & en_v1.EncodingName & vbCrLf
            Catch ex As Exception

            End Try
        Next
    End Sub

End Module
