''' <summary>
''' Sends one email described by a text file. Main takes a registry value name, a folder, a file
''' name and an input-encoding flag from the command line. mail_send then reads the file's settings
''' lines, custom header lines, title line and body, builds an SmtpClient and a MailMessage, and
''' sends. Progress is reported as a string written under one HKCU registry subkey, in the value
''' named by the first argument: 2 at start, then 3, 6, 7 and 8 by stage, 0 on success, and 9, 97 or
''' 98 after an error. Errors go through err_set, which writes err_msg_&lt;name&gt;.txt into the
''' mail folder and ends the run. The shared fields carry the arguments and the last status, so Main
''' must fill them before mail_send runs.
''' </summary>
Module Module1
    Public Const ver_str = "ver:S-32.02 : 2017.05 : DotNet2"

    Public mail_folder As String
    Public mail_file As String
    ''' <summary>
    ''' mail_send declares locals with the same names as smtp_str, from_str and attach_str, so its
    ''' statements use those locals and leave these module fields untouched.
    ''' </summary>
    Public smtp_str As String
    Public from_str As String
    Public arg_strcd_str As String
    ''' <summary>
    ''' Names both the registry value that receives each status string and the suffix of the error
    ''' file, so each caller that passes a distinct first argument gets its own status slot and
    ''' error file.
    ''' </summary>
    Public reg_val As String
    ''' <summary>
    ''' Holds the last status string; it is passed ByRef to s99_registry_write, so every status
    ''' change goes through this field.
    ''' </summary>
    Public rw_string As String
    Public attach_str As String

    ''' <summary>
    ''' Opened under HKEY_CURRENT_USER; s99_registry_write creates it if it does not exist yet.
    ''' </summary>
    Public Const m_reg_subkey As String = "Software\VB and VBA Program Settings\DHT\DHT09\STATUS"

    ''' <summary>
    ''' Arguments are positional: value name, folder, file, input-encoding flag. Any argument past
    ''' the fourth is ignored.
    ''' </summary>
    Public Sub Main(ByVal CmdArgs() As String)
        mail_folder = ""
        mail_file = ""
        reg_val = "STATUS_NO"
        ' With fewer than four arguments the flag stays "0", so the mail file is read as
        ' Shift-JIS.
        arg_strcd_str = "0"

        If CmdArgs.Length > 0 Then


            For i As Integer = 0 To UBound(CmdArgs)
                Select Case i
                    Case 0
                        reg_val = CmdArgs(i)
                    Case 1
                        mail_folder = CmdArgs(i)
                    Case 2
                        mail_file = CmdArgs(i)
                    Case 3
                        arg_strcd_str = CmdArgs(i)
                End Select
            Next
            ' Status 2 is written before mail_send so that the caller can tell the program started
            ' even if reading the file fails.
            rw_string = "2"
            Call s99_registry_write(rw_string)
            Call mail_send()
        Else
            ' With no arguments nothing is sent and no registry write happens; only the version
            ' string is shown.
            MsgBox("メール一括送信用中核モジュール:" & ver_str)
        End If
    End Sub

    ''' <summary>
    ''' Reads the mail file in two passes over one reader: settings lines until a line starting with
    ''' "dat", then header lines, a title line, a body marker line and the body. Each validation
    ''' failure calls err_set and returns before anything is sent.
    ''' </summary>
    Public Sub mail_send()
        rw_string = "3"
        Call s99_registry_write(rw_string)

        Dim m_strcd As System.Text.Encoding
        Dim smtp_str As String = ""
        Dim from_str As String = ""
        Dim to_str As String = ""
        Dim cc_str As String = ""
        Dim bcc_str As String = ""
        Dim title_str As String = ""
        Dim body_str As String = ""
        Dim attach_str As String = ""
        Dim htm_bool As Boolean = False
        Dim stc_str As String = ""
        Dim stc_str_wk As String

        Dim stc_str_int As Integer = 0


        ' Code page 932 is only the starting value; it is used for names and text only when a
        ' nonzero code page from the stc line replaces it.
        Dim character_code As System.Text.Encoding = System.Text.Encoding.GetEncoding(932)

        ' True means the ISO-2022-JP path: the subject is hand-encoded, the body uses iso-2022-jp,
        ' and attachment names get iso-2022-jp or euc-jp.
        Dim kb_com_flg As Boolean = True

        ' Any fourth argument other than "0" selects a UTF-16 reader; "0" or no fourth argument
        ' selects Shift-JIS.
        If (arg_strcd_str <> "0") Then
            m_strcd = System.Text.Encoding.GetEncoding("utf-16")
        Else
            m_strcd = System.Text.Encoding.GetEncoding("Shift-jis")

        End If


        Dim file_reader As New System.IO.StreamReader(mail_folder & "\" & mail_file, m_strcd)

        Dim attach_array(1000) As String
        Dim j As Integer
        Dim row_max As Integer
        row_max = 100
        Dim row_line As String
        ' Reads at most 100 lines. Blank lines, and Nothing at end of file, give Len 0 and are
        ' skipped. If no "dat" line appears, the header pass starts wherever reading stopped.
        For j = 1 To row_max

            row_line = file_reader.ReadLine()
            If Len(row_line) > 0 Then

                Select Case Mid(row_line, 1, 3).ToLower()
                    Case "smt"
                        smtp_str = row_line.Substring(5)
                    Case "fro"
                        from_str = row_line.Substring(5)
                    Case "to:"
                        to_str = row_line.Substring(3)
                    Case "cc:"
                        cc_str = row_line.Substring(3)
                    Case "bcc"
                        bcc_str = row_line.Substring(4)
                    Case "att"
                        attach_str = row_line.Substring(7)
                    Case "htm"
                        ' Only the text after the ninth character, equal to TRUE in any case,
                        ' turns on HTML. Any other text leaves plain text.
                        If row_line.Substring(9).ToUpper = "TRUE" Then
                            htm_bool = True
                        End If
                    Case "stc"
                        stc_str = row_line.Substring(5)
                    Case "dat"
                        Exit For
                End Select

            End If
        Next


        If Len(smtp_str) <= 0 Then
            Call err_set("SMTPサーバー 指定なしエラー", "SMTPサーバー 指定なしエラー")
            Exit Sub
        End If

        If Len(from_str) <= 0 Then
            Call err_set("from 指定なしエラー", "from 指定なしエラー")
            Exit Sub
        End If

        If Len(to_str) <= 0 Then
            Call err_set("to 指定なしエラー", "to 指定なしエラー")
            Exit Sub
        End If

        ' The stc value must contain "$". The number after the first "$" selects a code page; "0"
        ' or an empty value keeps the ISO-2022-JP path.
        If Len(stc_str) > 0 Then
            If InStr(stc_str, "$") <= 0 Then
                Call err_set("文字コード指定エラー", "$なしエラー" & stc_str)
                Exit Sub
            End If
            ' Split on "$" keeps only the second piece. For example "$65001" gives "65001", and
            ' "a$932$x" gives "932".
            stc_str_wk = stc_str.Split("$"c).GetValue(1)
            If Len(stc_str_wk) <= 0 Then
                stc_str_wk = "0"
            End If
            If IsNumeric(stc_str_wk) Then
                stc_str_int = CLng(stc_str_wk)
            Else
                Call err_set("文字コード指定エラー", "$の後に数値なしエラー" & stc_str)
                Exit Sub
            End If

            ' A code page that GetEncoding rejects stops the run with an error rather than falling
            ' back to the default.
            If stc_str_int = 0 Then
                kb_com_flg = True
            Else
                Try
                    character_code = System.Text.Encoding.GetEncoding(stc_str_int)
                    kb_com_flg = False
                Catch ex As System.Exception
                    Call err_set("文字コード指定エラー", "文字コード該当なしエラー" & stc_str)
                    Exit Sub

                End Try
            End If

        Else
            kb_com_flg = True
        End If

        row_line = ""
        Dim i As Integer
        i = 1
        Dim smtp_i As Long
        Dim wk_head As String = ""
        Dim nv As System.Collections.Specialized.NameValueCollection = _
            New System.Collections.Specialized.NameValueCollection

        ' Lines starting with "head" are gathered as custom headers. The first line that does not
        ' start with "head" ends the loop and stays in row_line for the title check.
        For i = 1 To 100
            row_line = file_reader.ReadLine()
            wk_head = Mid(row_line, 1, 4)
            Select Case wk_head
                Case "head:".Substring(0, 4)
                    Dim str_head_key As String
                    Dim str_head_value As String
                    str_head_key = ""
                    str_head_value = ""
                    ' For example "head:X-Priority$$$1" adds key "X-Priority" and value "1". A
                    ' line without "$$$" adds an empty key and an empty value.
                    Call str_head_bunkatsu(row_line, str_head_key, str_head_value)
                    nv.Add(str_head_key, str_head_value)
                Case "title:".Substring(0, 4)
                    Exit For
                Case Else
                    Exit For
            End Select

        Next
        ' The title must follow the header lines directly. Its text is everything after "title:",
        ' and an empty title is allowed.
        If row_line IsNot Nothing AndAlso row_line.StartsWith("title:") = True Then
            title_str = row_line.Substring(6)
        Else
            Call err_set("タイトル 指定エラー", row_line)
            Exit Sub
        End If
        row_line = file_reader.ReadLine()
        ' Only the marker is checked here; any text after "body:" on this line is dropped, and the
        ' body starts on the next line.
        If row_line IsNot Nothing AndAlso row_line.StartsWith("body:") = True Then
        Else
            Call err_set("メール内容 指定エラー", row_line)
            Exit Sub
        End If

        ' Every remaining line up to end of file is joined with CRLF, so the body always ends with
        ' CRLF when any line follows the marker.
        While True
            row_line = file_reader.ReadLine()
            If row_line Is Nothing Then
                Exit While
            End If
            body_str = body_str & row_line & vbCrLf
        End While
        file_reader.Close()

        ' This callback is process-wide, so it applies to every TLS connection made afterwards,
        ' including the SMTP one when SSL is on.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf OnRemoteCertificateValidationCallback)
        rw_string = "6"
        Call s99_registry_write(rw_string)
        Dim smtp_sosin As New System.Net.Mail.SmtpClient()

        If 1 Then

            Try
                smtp_sosin.EnableSsl = False
                Dim smtp_kubiri_str As String
                Dim smtp_sosin_port As String = ""
                Dim smtp_sosin_uid As String = ""
                Dim smtp_sosin_pass As String = ""
                Dim smtp_sosin_ssl As String = ""

                ' The smtp value is a host followed by space-separated KEY:value options. For
                ' example "mx1 PORT:587 USER:u PASS:p SSL:1" gives host mx1, port 587, credentials
                ' u/p and SSL on.
                If smtp_str.Split(" "c).Length > 1 Then
                    For smtp_i = 1 To smtp_str.Split(" "c).Length - 1
                        smtp_kubiri_str = smtp_str.Split(" "c).GetValue(smtp_i)
                        ' An option is used only when it has exactly one colon. So a bare "SSL",
                        ' or a password containing ":", is ignored without any error.
                        If smtp_kubiri_str.Split(":"c).Length = 2 Then
                            Select Case smtp_kubiri_str.ToUpper.Split(":"c).GetValue(0)
                                Case "PORT"
                                    smtp_sosin_port = smtp_kubiri_str.Split(":"c).GetValue(1)
                                Case "USER"
                                    smtp_sosin_uid = smtp_kubiri_str.Split(":"c).GetValue(1)
                                Case "PASS"
                                    smtp_sosin_pass = smtp_kubiri_str.Split(":"c).GetValue(1)
                                Case "SSL"
                                    smtp_sosin_ssl = "SSL"
                            End Select

                        End If
                    Next

                    smtp_sosin.Host = smtp_str.Split(" "c).GetValue(0)

                    If Len(smtp_sosin_port) > 0 Then
                        ' The port string is converted to an Integer on assignment; a non-numeric
                        ' value throws and ends up in the catch below as an SMTP setup error.
                        smtp_sosin.Port = smtp_sosin_port
                    End If

                    If Len(smtp_sosin_uid) + Len(smtp_sosin_pass) > 0 Then
                        smtp_sosin.Credentials = New System.Net.NetworkCredential( _
                                                      smtp_sosin_uid, _
                                                      smtp_sosin_pass)

                    End If

                    If smtp_sosin_ssl = "SSL" Then
                        smtp_sosin.EnableSsl = True
                    End If


                Else
                    smtp_sosin.Host = smtp_str
                End If
                ' Timeout is in milliseconds, so sending may wait up to 1000 seconds.
                smtp_sosin.Timeout = 1000000


            Catch ex As System.Exception
                Dim err_str As String
                Dim sstr As String
                sstr = ex.Message


                Dim myInnerException As New System.Exception
                myInnerException = ex.InnerException
                Dim sstr2 As String
                Dim sstr3 As String
                sstr2 = ""
                sstr3 = ""
                If myInnerException Is Nothing Then
                Else
                    sstr2 = myInnerException.Message
                    Dim mystr3InnerException As New System.Exception
                    mystr3InnerException = myInnerException.InnerException
                    If mystr3InnerException Is Nothing Then
                    Else
                        sstr3 = mystr3InnerException.Message
                    End If
                End If
                ' The full exception text is followed by the messages of the exception and up to
                ' two levels of inner exception; a missing level leaves an empty "*:" line.
                err_str = "err:" & ex.ToString & vbCrLf _
                                        & "*:" & sstr & vbCrLf _
                                        & "*:" & sstr2 & vbCrLf _
                                        & "*:" & sstr3

                Call err_set("smtpセットエラー", err_str)
                Exit Sub

            End Try

        End If
        Dim msg As New System.Net.Mail.MailMessage()
        With msg
            Try
                'メールの本文の文字コード
                If kb_com_flg = False Then
                    ' With an explicit code page, the subject and body are encoded by the
                    ' framework using that code page, and the title is assigned unchanged below.
                    .SubjectEncoding = character_code
                    .BodyEncoding = character_code
                End If
                '送信者
                .From = New System.Net.Mail.MailAddress(from_str)
                '宛先
                .To.Add(to_str)
                'CC
                If Len(cc_str) > 0 Then
                    ' MailAddressCollection.Add parses a comma-separated list, so the cc, bcc and
                    ' to values may each hold several addresses; a malformed one throws into the
                    ' outer catch.
                    .CC.Add(cc_str)
                End If
                'BCC
                If Len(bcc_str) > 0 Then
                    .Bcc.Add(bcc_str)
                End If
                If Len(title_str) > 0 Then
                    '件名を設定（ISO-2022-JPで利用できない外字→丸数字（1）など）

                    If kb_com_flg = True Then
                        Dim encoding = System.Text.Encoding.GetEncoding("iso-2022-jp")
                        Dim binary As Byte() = encoding.GetBytes(title_str)

                        ' The title is encoded by hand as a MIME encoded-word: the iso-2022-jp
                        ' bytes, Base64, wrapped in "=?iso-2022-jp?B?" and "?=".
                        Dim subject As String = "=?iso-2022-jp?B?" + Convert.ToBase64String(binary) + "?="
                        .Subject = subject
                    Else

                        .Subject = title_str
                    End If

                End If
                If Len(body_str) > 0 Then
                    'メール本文を設定
                    If kb_com_flg = True Then
                        ' Set here because the earlier encoding block runs only for an explicit
                        ' code page.
                        .BodyEncoding = System.Text.Encoding.GetEncoding("iso-2022-jp")
                    End If
                    .Body = body_str
                End If

                If htm_bool = True Then
                    .IsBodyHtml = True
                End If

                ' Header values from the head lines are applied in key order. An empty value
                ' removes that header from the message instead of adding it.
                If nv.Count > 0 Then
                    Dim n As Integer
                    Dim key_str As String
                    Dim value_str As String
                    For n = 1 To nv.Count
                        key_str = nv.Keys.Item(n - 1)
                        ' NameValueCollection merges repeated keys, so for a key given twice only
                        ' its first value is used.
                        value_str = nv.GetValues(n - 1)(0)
                        If Len(value_str) > 0 Then
                            .Headers.Add(key_str, value_str)
                        Else
                            .Headers.Remove(key_str)
                        End If
                    Next

                End If
                rw_string = "7"
                Call s99_registry_write(rw_string)
                If Len(attach_str) > 0 Then
                    Dim ii As Integer
                    ii = 0
                    ' The attachment list is split on commas with no quoting or trimming, so
                    ' spaces around names are kept, and an empty entry such as a trailing comma
                    ' makes Attachment throw.
                    Call s99_1_line_change_csv_to_out_array(attach_str, attach_array, ii)
                    Dim jj As Integer
                    For jj = 1 To ii
                        Dim attach_str_kobetu As String = ""
                        ' Attachments(jj - 1) below points at the attachment just added, because
                        ' attachments are added here in list order to an empty collection.
                        attach_str_kobetu = attach_array(jj - 1)
                        Try
                            .Attachments.Add(New System.Net.Mail.Attachment(attach_str_kobetu))
                            Dim fi As New System.IO.FileInfo(attach_str_kobetu)
                            'ファイル名を取得
                            Dim fileName As String
                            fileName = fi.Name
                            If kb_com_flg = True Then

                                Dim kari_val As Integer
                                kari_val = 0


                                ' Each InStr adds the position of one of the sixteen listed
                                ' characters, or 0; the sum is above zero exactly when the file
                                ' name contains at least one of them.
                                kari_val = kari_val + InStr(fileName, "―")
                                kari_val = kari_val + InStr(fileName, "ソ")
                                kari_val = kari_val + InStr(fileName, "噂")
                                kari_val = kari_val + InStr(fileName, "欺")
                                kari_val = kari_val + InStr(fileName, "圭")
                                kari_val = kari_val + InStr(fileName, "構")
                                kari_val = kari_val + InStr(fileName, "蚕")
                                kari_val = kari_val + InStr(fileName, "十")
                                kari_val = kari_val + InStr(fileName, "申")
                                kari_val = kari_val + InStr(fileName, "貼")
                                kari_val = kari_val + InStr(fileName, "能")
                                kari_val = kari_val + InStr(fileName, "表")
                                kari_val = kari_val + InStr(fileName, "暴")
                                kari_val = kari_val + InStr(fileName, "予")
                                kari_val = kari_val + InStr(fileName, "禄")
                                kari_val = kari_val + InStr(fileName, "兔")
                                ' File names containing a listed character get euc-jp for their
                                ' name encoding; all others get iso-2022-jp.
                                If kari_val > 0 Then
                                    .Attachments(jj - 1).NameEncoding = System.Text.Encoding.GetEncoding("euc-jp")
                                Else
                                    .Attachments(jj - 1).NameEncoding = System.Text.Encoding.GetEncoding("iso-2022-jp")
                                End If


                            Else
                                ' With an explicit code page from the stc line, attachment names
                                ' use that same code page.
                                .Attachments(jj - 1).NameEncoding = character_code
                            End If
                        Catch ex As System.Exception
                            Call err_set("添付ファイルセットエラー", "err:" & attach_str_kobetu & vbCrLf _
                                                & ex.ToString)
                            Exit Sub
                        End Try

                    Next
                End If
            Catch ex As System.Exception
                Dim err_str As String
                Dim sstr As String
                sstr = ex.Message

                Dim myInnerException As New System.Exception
                myInnerException = ex.InnerException
                Dim sstr2 As String
                Dim sstr3 As String
                sstr2 = ""
                sstr3 = ""
                If myInnerException Is Nothing Then
                Else
                    sstr2 = myInnerException.Message
                    Dim mystr3InnerException As New System.Exception
                    mystr3InnerException = myInnerException.InnerException
                    If mystr3InnerException Is Nothing Then
                    Else
                        sstr3 = mystr3InnerException.Message
                    End If
                End If
                err_str = "err:" & ex.ToString & vbCrLf _
                                        & "*:" & sstr & vbCrLf _
                                        & "*:" & sstr2 & vbCrLf _
                                        & "*:" & sstr3

                Call err_set("メール項目セットエラー", err_str)
                Exit Sub

            End Try
        End With

        rw_string = "8"
        Call s99_registry_write(rw_string)

        Dim temp_err_str As String
        temp_err_str = ""


        Try

            ' Status 0 is written only after Send returns without an exception; status 8 stays if
            ' the process ends during sending.
            smtp_sosin.Send(msg)
            rw_string = "0"
            Call s99_registry_write(rw_string)

        Catch ex As System.Exception
            Dim myInnerException As New System.Exception
            myInnerException = ex.InnerException
            Dim sstr As String
            Dim sstr2 As String
            Dim sstr3 As String
            sstr = ex.Message
            sstr2 = ""
            sstr3 = ""
            If myInnerException Is Nothing Then
            Else
                sstr2 = myInnerException.Message
                Dim mystr3InnerException As New System.Exception
                mystr3InnerException = myInnerException.InnerException
                If mystr3InnerException Is Nothing Then
                Else
                    sstr3 = mystr3InnerException.Message

                End If
            End If

            ' The messages are listed innermost first. Only the first space-separated token of the
            ' smtp value, the host, is included, so the USER and PASS options stay out of the
            ' error file.
            temp_err_str = "err:" & sstr3 & vbCrLf _
                                & "*:" & sstr2 & vbCrLf _
                                & "*:" & sstr & vbCrLf _
                                & "*SMTP_str:" & smtp_str.Split(" "c)(0) & vbCrLf _
                                & "*:" & ex.ToString
            Call err_set("メイン送信エラー", temp_err_str)
            Exit Sub


        End Try
        msg = Nothing


    End Sub

    ''' <summary>
    ''' Accepts a server certificate only when the framework reported no policy errors; any name,
    ''' chain or availability error rejects the connection.
    ''' </summary>
    Private Function OnRemoteCertificateValidationCallback( _
            ByVal sender As Object, _
            ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, _
            ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
            ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) _
            As Boolean
        ' サーバー証明書に問題がない場合のみ受け入れる
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Ends an error path: writes the error file and sets status 9 only if that write succeeded.
    ''' Otherwise the 97 or 98 written by the file writer stays as the final status.
    ''' </summary>
    Sub err_set(ByVal err_title As String, _
                      ByVal err_msg As String)
        Dim write_err_flg As Boolean
        write_err_flg = False
        Call s99_objStreamWriter_write(err_title, _
                      err_msg, _
                      write_err_flg)
        If write_err_flg = False Then
            rw_string = "9"
            Call s99_registry_write(rw_string)
        End If


    End Sub

    ''' <summary>
    ''' write_err_flg starts True and becomes False only after the file is written and closed, so
    ''' callers read False as success.
    ''' </summary>
    Public Sub s99_objStreamWriter_write(ByVal err_title As String, _
                      ByVal err_msg As String, _
                      ByRef write_err_flg As Boolean)
        write_err_flg = True
        If Len(mail_folder) > 0 Then

            Try

                ' One file per registry value name, overwritten on each error, so only the latest
                ' error for that name is kept; text uses the system default ANSI encoding.
                Dim filename As String = "err_msg_" & reg_val & ".txt"
                Dim objStreamWriter As System.IO.StreamWriter _
                    = New System.IO.StreamWriter(mail_folder & "\" & filename, False, System.Text.Encoding.Default)

                objStreamWriter.Write(err_title & ":exe:" & ver_str & ":" & vbCrLf & err_msg)

                '閉じる
                objStreamWriter.Close()
                write_err_flg = False
            Catch ex As System.Exception
                rw_string = "97"
                Call s99_registry_write(rw_string)

            End Try
        Else
            ' With no mail folder there is nowhere to put the file, so only status 98 is recorded.
            rw_string = "98"
            Call s99_registry_write(rw_string)

        End If


    End Sub

    ''' <summary>
    ''' Splits on every comma with no quote handling, and returns the field count in max_i. For
    ''' example "a.pdf,b.xls" fills slots 0 and 1 and sets max_i to 2. The array must have at least
    ''' one more slot than there are commas.
    ''' </summary>
    Private Sub s99_1_line_change_csv_to_out_array(ByRef csv_1_line As String, _
                                       ByRef out_array_1_line() As String, _
                                       ByRef max_i As Integer)

        Dim ii As Integer
        Dim x As Char
        Dim temp_str As String
        ii = 0
        temp_str = ""

        For i As Integer = 1 To csv_1_line.Length
            x = csv_1_line.Substring(i - 1, 1)
            Select Case x
                Case ","
                    out_array_1_line(ii) = temp_str
                    ii = ii + 1
                    temp_str = ""
                Case Else
                    temp_str = temp_str & x

            End Select

        Next
        ' The text after the last comma is always stored, so a string without commas yields one
        ' entry and a trailing comma yields a final empty entry.
        out_array_1_line(ii) = temp_str
        max_i = ii + 1

    End Sub
    ''' <summary>
    ''' Drops the first five characters ("head:") and splits the rest at the first "$$$" into key
    ''' and value.
    ''' </summary>
    Sub str_head_bunkatsu(ByVal csv_1_line As String, _
                    ByRef str_head_key As String, _
                    ByRef str_head_value As String)
        Dim headr_start_int As Integer
        str_head_key = ""
        str_head_value = ""

        If Len(csv_1_line) <= 5 Then
            Exit Sub
        End If

        Dim temp_line As String
        temp_line = csv_1_line.Substring(5)

        headr_start_int = temp_line.IndexOf("$$$")
        ' Index 0, an empty key, is treated the same as no "$$$" at all: both outputs stay empty
        ' strings.
        If headr_start_int <= 0 Then
            Exit Sub
        End If


        str_head_key = temp_line.Substring(0, headr_start_int)
        str_head_value = temp_line.Substring(headr_start_int + 3)


    End Sub


    ''' <summary>
    ''' Reads the status string stored for reg_val. If the subkey is missing, OpenSubKey returns
    ''' Nothing and the exception is swallowed, leaving "". A missing value gives Nothing.
    ''' </summary>
    Public Sub s99_registry_read(ByRef read_string As String)
        Dim key As Microsoft.Win32.RegistryKey

        'subkeyを開く
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(m_reg_subkey)


        read_string = ""

        Try
            read_string = key.GetValue(reg_val)


            key.Close()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' CreateSubKey opens the key or creates it, then stores the status as a string value named
    ''' reg_val. Registry errors are not caught here, so they surface in the caller.
    ''' </summary>
    Public Sub s99_registry_write(ByRef write_string As String)
        Dim key As Microsoft.Win32.RegistryKey = _
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(m_reg_subkey)

        key.SetValue(reg_val, write_string)


        key.Close()
    End Sub


    ''' <summary>
    ''' Tries every code page number from 1 to 65535 and appends one "number , WebName ,
    ''' EncodingName" line for each number GetEncoding accepts; rejected numbers are skipped
    ''' silently.
    ''' </summary>
    Sub test_GET_ENCODE_LIST(ByRef now_code_list As String)

        Dim i As Integer = 1
        now_code_list = ""
        Do
            Try
                Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(i)
                now_code_list = now_code_list & i & " , " & enc.WebName & " , " & enc.EncodingName & vbNewLine


            Catch
            End Try

            i = i + 1
        Loop Until i > 65535


    End Sub

End Module
