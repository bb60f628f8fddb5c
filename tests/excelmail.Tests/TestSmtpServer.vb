Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A small SMTP server on 127.0.0.1 for the tests: it offers AUTH LOGIN, keeps each
''' mail's envelope, login and raw data, and takes one connection at a time.
''' </summary>
Public Class TestSmtpServer
    Implements IDisposable

    ''' <summary>
    ''' One accepted DATA transaction: the RCPT addresses, the connection's last login, and the
    ''' message bytes.
    ''' </summary>
    Public Class Mail
        Public Property Recipients As New List(Of String)
        Public Property Login As String = ""
        Public Property Data As Byte()
    End Class

    ''' <summary>
    ''' Port 0: the system picks a free loopback port, which Port reads back.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Latin-1 maps each byte to one character and back, so 8-bit message bytes pass the text
    ''' reader and GetBytes unchanged.
    ''' </summary>
    Private ReadOnly latin1 As Encoding = Encoding.GetEncoding(28591)
    Public ReadOnly Property Mails As New List(Of Mail)

    Public Sub New()
        listener.Start()
        ' A background thread, so it never keeps the test process alive.
        Dim thread As New Thread(AddressOf Serve) With {.IsBackground = True}
        thread.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Serve()
        ' Connections are served one after another; stopping the listener in Dispose makes the
        ' accept throw, and socket, disposal and I/O errors all end serving quietly.
        Try
            Do
                Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                    Converse(New StreamReader(stream, latin1), New StreamWriter(stream, latin1) With {.AutoFlush = True, .NewLine = vbCrLf})
                End Using
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is IOException
        End Try
    End Sub

    Private Function Decode(base64 As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(base64))
    End Function

    Private Sub Converse(reader As StreamReader, writer As StreamWriter)
        ' The login carries over MAIL and RSET within one connection; a new connection starts
        ' without one.
        Dim current As New Mail()
        writer.WriteLine("220 localhost test server")
        Do
            Dim line As String = reader.ReadLine()
            If line Is Nothing Then Exit Sub
            Dim words As String() = line.Split(" "c)
            ' Commands are matched on the first word, in any case.
            Select Case words(0).ToUpperInvariant()
                Case "EHLO"
                    writer.WriteLine("250-localhost")
                    ' Offers only AUTH LOGIN and no STARTTLS, so clients stay in plain text.
                    writer.WriteLine("250 AUTH LOGIN")
                Case "HELO", "NOOP"
                    writer.WriteLine("250 OK")
                Case "AUTH"
                    ' AUTH LOGIN may carry the username on the same line as a third word;
                    ' otherwise the server prompts and reads it from the next line.
                    If words.Length < 3 Then writer.WriteLine("334 VXNlcm5hbWU6")
                    Dim user As String = Decode(If(words.Length > 2, words(2), reader.ReadLine()))
                    writer.WriteLine("334 UGFzc3dvcmQ6")
                    ' Stored with both parts decoded, e.g. LOGIN mailuser mailpass.
                    current.Login = "LOGIN " & user & " " & Decode(reader.ReadLine())
                    writer.WriteLine("235 Authenticated")
                Case "MAIL", "RSET"
                    ' A new envelope keeps the login from the same connection.
                    current = New Mail() With {.Login = current.Login}
                    writer.WriteLine("250 OK")
                Case "RCPT"
                    current.Recipients.Add(line.Substring(line.IndexOf("<"c) + 1).TrimEnd(">"c))
                    writer.WriteLine("250 OK")
                Case "DATA"
                    writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                    Dim data As New StringBuilder()
                    Do
                        line = reader.ReadLine()
                        ' A lone dot ends the data; on other lines a leading dot is stuffing and
                        ' is removed.
                        If line = "." Then Exit Do
                        data.Append(If(line.StartsWith("."), line.Substring(1), line)).Append(vbCrLf)
                    Loop
                    current.Data = latin1.GetBytes(data.ToString())
                    ' Mails is also read by the test thread, so adds are locked.
                    SyncLock Mails
                        Mails.Add(current)
                    End SyncLock
                    writer.WriteLine("250 OK")
                Case "QUIT"
                    writer.WriteLine("221 Bye")
                    Exit Sub
                Case Else
                    writer.WriteLine("502 Not implemented")
            End Select
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops accepting; the serving thread then ends through the exception handler in Serve.
        listener.Stop()
    End Sub
End Class
