' Sends one email described by a Shift-JIS text file, and reports each stage as a string status
' code in a registry value under the current user's key. Main reads the positional arguments into
' module fields and then calls mail_send, so those fields must be set before any other routine
' runs. mail_send reads the file once, in a fixed order: setting lines up to a "dat" line, then
' header lines, a title line, a body marker line, and finally the body text. Any failure goes
' through err_set, which writes an err_msg_ file into the mail folder and records status 9, or
' 97/98 when that file cannot be written.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Web.Mail

'変数定義
Module Module1
    ''' <summary>
    ''' Written into every error file and shown in the message box when the program is started with
    ''' no arguments.
    ''' </summary>
    Public Const ver_str As String = "v31.02 : 2015.11 : DotNet1.1"

    '2015.06.08
    Public Const m_reg_subkey As String = "Software\VB and VBA Program Settings\DHT\DHT09\STATUS"

    ''' <summary>
    ''' Folder of the mail file and also where error files go; if it is empty, errors cannot be
    ''' written and status 98 is recorded instead.
    ''' </summary>
    Public mail_folder As String
    Public mail_file As String

    Public smtp_str As String

    Public from_str As String

    Public arg_strcd_str As String
    ''' <summary>
    ''' Name of the registry value that receives the status codes, and the suffix of the error file
    ''' name.
    ''' </summary>
    Public reg_val As String
    ''' <summary>
    ''' Last status code; each stage sets it and then passes it to s99_registry_write.
    ''' </summary>
    Public rw_string As String

    Public attach_str As String

    'メイン処理
    Sub Main(ByVal CmdArgs() As String)
        ' Arguments are positional: 0 is the registry value name, 1 the folder, 2 the file name, 3
        ' the value stored in arg_strcd_str; arguments after the fourth are ignored.
        Dim strCnt As Integer
        Dim arg_lbound As Integer
        Dim arg_ubound As Integer

        mail_folder = ""
        mail_file = ""

        '2015.07.01
        reg_val = "STATUS_NO"
        arg_strcd_str = "0"

        ' With no arguments nothing is sent and no registry value is touched.
        If CmdArgs.Length > 0 Then
            arg_lbound = 0
            arg_ubound = UBound(CmdArgs)

            For strCnt = arg_lbound To arg_ubound
                Select Case strCnt
                    Case 0
                        reg_val = CmdArgs(strCnt)
                    Case 1
                        mail_folder = CmdArgs(strCnt)
                    Case 2
                        mail_file = CmdArgs(strCnt)
                    Case 3
                        arg_strcd_str = CmdArgs(strCnt)
                End Select
            Next

            'レジストリ書き込み:スタート
            rw_string = "2"

            '2015.06.08
            s99_registry_write(rw_string)

            ' The outcome is reported only through the registry and the error file; Main does not
            ' inspect it.
            mail_send()

        Else
            '2015.11.09
            MsgBox("メール一括送信用中核モジュール" & ":" & ver_str)
        End If

    End Sub

    Public Sub mail_send()
        'レジストリ書き込み:データ格納した
        rw_string = "3"
        '2015.06.08
        s99_registry_write(rw_string)

        ' These locals hide the module fields of the same name, so the module-level smtp_str,
        ' from_str and attach_str are not assigned by this routine.
        Dim smtp_str As String
        Dim from_str As String

        smtp_str = ""
        from_str = ""

        Dim to_str As String
        Dim cc_str As String
        Dim bcc_str As String

        Dim attach_str As String

        Dim title_str As String
        Dim body_str As String

        to_str = ""
        cc_str = ""
        bcc_str = ""

        attach_str = ""

        title_str = ""

        body_str = ""

        '2015.10.22
        Dim is_page_html As Boolean
        is_page_html = False

        Dim objStreamReader As StreamReader

        ' The path is the folder and file joined with a backslash, read as Shift-JIS; opening it
        ' is not inside any Try here.
        objStreamReader = New StreamReader(mail_folder & "\" & mail_file, System.Text.Encoding.GetEncoding("Shift-jis"))

        Dim attach_array() As String

        ' 1001 slots to receive the comma-separated attachment paths.
        ReDim attach_array(1000)

        Dim line_str As String
        Dim str_kind As String

        Dim i As Integer
        Dim max_i As Integer

        Dim max_line_kensu As Integer

        Dim str_i As Integer

        ' The settings section is scanned for at most 100 lines.
        max_line_kensu = 100

        max_i = 0

        For str_i = 1 To max_line_kensu
            line_str = objStreamReader.ReadLine()
            ' Empty lines, and a Nothing at end of file (Len gives 0), are skipped but still count
            ' toward the 100-line limit.
            If Len(line_str) > 0 Then
                ' The keyword is matched on its first three characters, lowercased, and the value
                ' starts after a fixed prefix length: "smtp:srv" gives "srv", "to:" skips 3,
                ' "bcc:" 4, and the attachment line skips 7. Unknown keywords are ignored, and a
                ' "dat" line ends the section.
                str_kind = Mid(line_str, 1, 3).ToLower
                Select Case str_kind
                    Case "smt"
                        smtp_str = line_str.Substring(5)
                    Case "fro"
                        from_str = line_str.Substring(5)
                    Case "to:"
                        to_str = line_str.Substring(3)
                    Case "cc:"
                        cc_str = line_str.Substring(3)
                    Case "bcc"
                        bcc_str = line_str.Substring(4)
                    Case "att"
                        attach_str = line_str.Substring(7)
                    Case "htm"
                        ' The text after the ninth character must equal TRUE in any case to switch
                        ' on HTML format.
                        If line_str.Substring(9).ToUpper() = "TRUE" Then
                            is_page_html = True
                        End If
                    Case "stc"
                        Continue For
                    Case "dat"
                        Exit For
                End Select
            End If
        Next

        'error処理、追加
        If Len(smtp_str) <= 0 Then
            err_set("SMTPサーバー 指定なしエラー", "SMTPサーバー 指定なしエラー")
            Exit Sub
        End If

        If Len(from_str) <= 0 Then
            err_set("from 指定なしエラー", "from 指定なしエラー")
            Exit Sub
        End If

        If Len(to_str) <= 0 Then
            err_set("to 指定なしエラー", "to 指定なしエラー")
            Exit Sub
        End If

        '2015.11.01
        Dim str_head_start As String

        Dim str_head_key As String
        Dim str_head_value As String

        Dim objNVC As System.Collections.Specialized.NameValueCollection

        line_str = ""

        Dim j As Integer

        i = 1

        '2015.11.01
        str_head_start = ""

        str_head_key = ""
        str_head_value = ""

        objNVC = New System.Collections.Specialized.NameValueCollection

        '2015.11.01
        max_i = 0

        Dim head_i As Integer

        ' Header lines follow the settings. The first line that does not begin with "head" ends
        ' the loop and stays in line_str for the title check.
        For head_i = 1 To 100

            line_str = objStreamReader.ReadLine()

            ' Only four characters are compared, so "titl" in the next Case leads to the same exit
            ' as Case Else.
            str_head_start = Mid(line_str, 1, 4)

            Select Case str_head_start
                Case "head:".Substring(0, 4)

                    '2015.11.01
                    str_head_key = ""
                    str_head_value = ""

                    '2015.11.01
                    str_head_bunkatsu(line_str, str_head_key, str_head_value)

                    ' A repeated key adds a second value under the same name, but only the first
                    ' value of each key is copied into the message later.
                    objNVC.Add(str_head_key, str_head_value)

                Case "title:".Substring(0, 4)
                    Exit For
                Case Else
                    Exit For
            End Select

        Next

        ' The line that ended the header loop must start with "title:"; otherwise that line itself
        ' becomes the error message.
        If line_str IsNot Nothing AndAlso line_str.StartsWith("title:") Then
            title_str = line_str.Substring(6)
        Else
            err_set("タイトル 指定エラー", line_str)
            Exit Sub
        End If

        ' The line right after the title must start with "body:"; any text after "body:" on that
        ' line is discarded.
        line_str = objStreamReader.ReadLine()
        If line_str IsNot Nothing AndAlso line_str.StartsWith("body:") Then
        Else
            err_set("メール内容 指定エラー", line_str)
            Exit Sub
        End If

        ' Every remaining line up to end of file is appended with CR LF, so a non-empty body
        ' always ends with CR LF.
        While True
            line_str = objStreamReader.ReadLine()
            If line_str Is Nothing Then
                Exit While
            Else
                body_str = body_str & line_str & vbCr & vbLf
            End If
        End While

        objStreamReader.Close()

        'レジストリ書き込み:csvデータ格納した
        rw_string = "6"

        '2015.06.08
        s99_registry_write(rw_string)

        'smtpサーバー指定
        Dim objMailMsg As System.Web.Mail.MailMessage
        objMailMsg = New System.Web.Mail.MailMessage

        '2015.10.19
        Dim smtp_kubiri_cnt As Long
        Dim smtp_kubiri_str As String

        '2015.11.05
        Try
            ' The smtp value is space-separated: the first token is the server and the rest are
            ' NAME:value tokens. For example, "srv port:587 ssl:ssl" sets the server to "srv", the
            ' port field to "587" and smtpusessl to True. Names match in any case, and a token
            ' whose Split(":") does not give exactly two parts is skipped.
            If smtp_str.Split(" ").Length > 1 Then

                '2015.10.21
                For smtp_kubiri_cnt = 1 To smtp_str.Split(" ").Length - 1

                    smtp_kubiri_str = smtp_str.Split(" ").GetValue(smtp_kubiri_cnt)

                    If smtp_kubiri_str.Split(":").Length = 2 Then
                        Select Case smtp_kubiri_str.ToUpper().Split(":").GetValue(0)
                            Case "PORT"
                                objMailMsg.Fields("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = _
                                    smtp_kubiri_str.Split(":").GetValue(1)
                            Case "USER"
                                ' Giving a user also turns on CDO SMTP authentication with the
                                ' value 1.
                                objMailMsg.Fields("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate") = 1
                                objMailMsg.Fields("http://schemas.microsoft.com/cdo/configuration/sendusername") = _
                                    smtp_kubiri_str.Split(":").GetValue(1)
                            Case "PASS"
                                objMailMsg.Fields("http://schemas.microsoft.com/cdo/configuration/sendpassword") = _
                                    smtp_kubiri_str.Split(":").GetValue(1)
                            Case "SSL"
                                Dim ssl_str As String
                                ssl_str = smtp_kubiri_str.Split(":").GetValue(1)
                                If ssl_str.ToUpper() = "SSL" Then
                                    objMailMsg.Fields("http://schemas.microsoft.com/cdo/configuration/smtpusessl") = True
                                End If
                        End Select
                    End If
                Next

                '2015.10.19
                System.Web.Mail.SmtpMail.SmtpServer = _
                smtp_str.Split(" ").GetValue(0)

            Else
                System.Web.Mail.SmtpMail.SmtpServer = smtp_str
            End If

        Catch de9 As Exception
            Dim err_str As String
            err_str = "err:" & de9.ToString() _
                    & vbCrLf & "*:" & de9.Message _
                    & vbCrLf & "*:" & de9.InnerException.Message _
                    & vbCrLf & "*:" & de9.InnerException.InnerException.Message

            '2015.11.19
            err_set("smtpセットエラー", err_str)

            Exit Sub
        End Try

        Try

            objMailMsg.From = from_str
            objMailMsg.To = to_str
            objMailMsg.Cc = cc_str
            objMailMsg.Bcc = bcc_str
            objMailMsg.Subject = title_str
            ' The body is encoded as iso-2022-jp when sent, whatever the encoding of the input
            ' file.
            objMailMsg.BodyEncoding = System.Text.Encoding.GetEncoding("iso-2022-jp")
            objMailMsg.Body = body_str

            If is_page_html = True Then
                objMailMsg.BodyFormat = System.Web.Mail.MailFormat.Html
            End If

            If objNVC.Count > 0 Then
                ' Headers are copied by index, and only the first value of each key is used.
                For i = 1 To objNVC.Count

                    Dim key As String
                    Dim val As String

                    key = objNVC.Keys(i - 1)
                    val = objNVC.GetValues(i - 1)(0)

                    If Len(key) > 0 Then
                        objMailMsg.Headers.Add(key, val)
                    Else
                        objMailMsg.Headers.Remove(key)
                    End If
                Next
            End If

            'レジストリ書き込み:メールヘッダ準備した
            rw_string = "7"

            '2015.06.08
            s99_registry_write(rw_string)

            ' Each comma-separated path is passed unchanged to MailAttachment; the first one that
            ' fails is logged and stops the whole send.
            If Len(attach_str) > 0 Then

                max_i = 0

                '2015.09.02
                s99_1_line_change_csv_to_out_array(attach_str, attach_array, max_i)

                ' max_i holds the field count from the splitter, e.g. "a.pdf,b.xls" gives 2.
                For j = 1 To max_i
                    Try
                        '2015.11.01
                        objMailMsg.Attachments.Add(New MailAttachment(attach_array(j - 1)))

                    Catch de12 As Exception
                        Dim err_str As String
                        err_str = "err:" & attach_array(j - 1) & vbCrLf & de12.ToString()

                        '2015.11.19
                        err_set("添付ファイルセットエラー", err_str)

                        Exit Sub
                    End Try
                Next

            End If

        Catch de11 As Exception
            Dim err_str As String
            err_str = "err:" & de11.ToString() _
            & vbCrLf & "*:" & de11.Message _
            & vbCrLf & "*:" & de11.InnerException.Message _
            & vbCrLf & "*:" & de11.InnerException.InnerException.Message

            '2015.11.19
            err_set("メール項目セットエラー", err_str)

            Exit Sub
        End Try

        'レジストリ書き込み:送信した
        rw_string = "8"

        '2015.06.08
        s99_registry_write(rw_string)

        '2015.10.22
        Try
            ' On success status 0 is written; on failure err_set writes the error file and then
            ' status 9 if it can.
            System.Web.Mail.SmtpMail.Send(objMailMsg)

            'レジストリ書き込み:送信成功
            rw_string = "0"

            '2015.06.08
            s99_registry_write(rw_string)

        Catch de2 As Exception
            Dim err_str As String
            Dim log_smtp_str As String
            ' Masks the password token before logging, case-insensitively: "srv pass:abc" becomes
            ' "srv pass:****".
            log_smtp_str = Regex.Replace(smtp_str, "(?i)pass:\S*", "pass:****")

            err_str = "err:" & "*:" & de2.InnerException?.InnerException?.Message & vbCrLf & "*:" & de2.InnerException?.Message _
                & vbCrLf & "*:" & de2.Message _
                & vbCrLf & "*SMTP_str:" & log_smtp_str _
                & vbCrLf & "*:" & de2.ToString()

            '2015.11.19
            err_set("メイン送信エラー", err_str)

            Exit Sub
        End Try

        objMailMsg = Nothing

    End Sub

    ''' <summary>
    ''' Writes the error file first and records status 9 only if that write succeeded; otherwise the
    ''' writer has already recorded 97 or 98.
    ''' </summary>
    Public Sub err_set(ByVal err_title As String, ByVal err_msg As String)
        'エラー

        '2015.11.19
        Dim write_err_flg As Boolean
        write_err_flg = False

        '2015.11.19
        s99_objStreamWriter_write(err_title, err_msg, write_err_flg)

        If write_err_flg = False Then
            rw_string = "9"

            s99_registry_write(rw_string)
        Else
        End If
    End Sub

    Sub s99_objStreamWriter_write(ByVal err_title As String, ByVal err_msg As String, ByRef write_err_flg As Boolean)
        Dim objStreamWriter As StreamWriter

        ' Starts as failure and is cleared only after the file has been written and closed.
        write_err_flg = True

        If Len(mail_folder) > 0 Then
            Try

                Dim csv_file As String

                csv_file = "err_msg_" & reg_val & ".txt"

                ' Append is False, so each error replaces the earlier file for the same reg_val;
                ' Encoding.Default is the system code page.
                objStreamWriter = New StreamWriter(mail_folder & "\" & csv_file, False, Encoding.Default)

                '2015.11.05
                objStreamWriter.Write(err_title & ":exe" & ":" & ver_str & ":" & vbCrLf & err_msg)

                objStreamWriter.Close()

                write_err_flg = False
            Catch de3 As Exception
                'レジストリ書き込み:error:入出力関連エラー
                rw_string = "97"

                s99_registry_write(rw_string)

                Exit Sub
            End Try
        Else
            'レジストリ書き込み:error:ディレクトリ指定関連エラー
            rw_string = "98"

            s99_registry_write(rw_string)
        End If
    End Sub

    ''' <summary>
    ''' Splits at every comma with no quoting, filling the array from index 0, and sets max_i to the
    ''' comma count plus one. For example, "a,b," gives "a", "b", "" and max_i 3.
    ''' </summary>
    Private Sub s99_1_line_change_csv_to_out_array(ByRef csv_1_line As String, ByRef out_array_1_line() As String, ByRef max_i As Integer)
        Dim csv_i As Integer
        Dim csv_char As Char

        Dim out_i As Integer
        Dim stack_str As String

        out_i = 0
        stack_str = ""

        For csv_i = 1 To csv_1_line.Length

            csv_char = csv_1_line.Substring(csv_i - 1, 1)

            Select Case csv_char
                Case ","

                    out_array_1_line(out_i) = stack_str
                    out_i = out_i + 1

                    stack_str = ""

                Case Else

                    stack_str = stack_str & csv_char

            End Select
        Next

        out_array_1_line(out_i) = stack_str

        max_i = out_i + 1
    End Sub

    ''' <summary>
    ''' Splits "head:KEY$$$VALUE" at the first "$$$", so "head:X-A$$$1$$$2" gives key "X-A" and
    ''' value "1$$$2". When the line is too short, the delimiter is missing, or the key would be
    ''' empty, both outputs stay empty.
    ''' </summary>
    Sub str_head_bunkatsu(ByVal csv_1_line As String, ByRef str_head_key As String, ByRef str_head_value As String)
        Dim delimiter_pos As Integer

        str_head_key = ""
        str_head_value = ""

        ' A line no longer than "head:" has nothing after the prefix.
        If Len(csv_1_line) <= "head:".Length Then
            Exit Sub
        End If

        Dim stack_str As String
        Dim delimiter_kugiri As String

        stack_str = csv_1_line.Substring("head:".Length)

        '2015.10.20
        delimiter_kugiri = "$$$"

        delimiter_pos = stack_str.IndexOf(delimiter_kugiri)

        If delimiter_pos <= 0 Then
            Exit Sub
        End If

        str_head_key = stack_str.Substring(0, delimiter_pos)
        str_head_value = stack_str.Substring(delimiter_pos + "$$$".Length)
    End Sub

    ''' <summary>
    ''' Reads the status value back; if the subkey cannot be opened, the resulting exception is
    ''' caught and read_string stays empty.
    ''' </summary>
    Sub s99_registry_read(ByRef read_string As String)

        '2015.08.06
        Dim objRegistryKey As Microsoft.Win32.RegistryKey
        objRegistryKey = Microsoft.Win32.Registry.CurrentUser

        objRegistryKey = objRegistryKey.OpenSubKey(m_reg_subkey)

        read_string = ""

        Try
            read_string = objRegistryKey.GetValue(reg_val)

            objRegistryKey.Close()
        Catch de6 As Exception
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Creates the subkey if needed and overwrites the value with a string, so only the latest
    ''' status is kept.
    ''' </summary>
    Sub s99_registry_write(ByRef write_string As String)
        Dim objRegistryKey As Microsoft.Win32.RegistryKey
        objRegistryKey = Microsoft.Win32.Registry.CurrentUser

        objRegistryKey = objRegistryKey.CreateSubKey(m_reg_subkey)

        objRegistryKey.SetValue(reg_val, write_string)

        objRegistryKey.Close()
    End Sub

End Module
