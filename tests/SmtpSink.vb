Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

''' <summary>
''' An SMTP server on 127.0.0.1 that records each message, after its RCPT lines, and the login it
''' was given, marked " (TLS)" when it came after STARTTLS. Its certificate is self-signed, made
''' with the openssl command, and the test process trusts it alone.
''' </summary>
Public Class SmtpSink
    Implements IDisposable

    ''' <summary>
    ''' Made once per process, on first use of the class, so every sink shares one certificate.
    ''' </summary>
    Private Shared ReadOnly Certificate As X509Certificate2 = MakeCertificate()
    ''' <summary>
    ''' Port 0 lets the system choose a free port, which Port reads back once Start has bound the
    ''' listener.
    ''' </summary>
    Private ReadOnly m_listener As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Logins As New List(Of String)

    Private Shared Function MakeCertificate() As X509Certificate2
        Dim folder As String = Path.Combine(Path.GetTempPath(), "smtp-sink")
        Directory.CreateDirectory(folder)
        For Each arguments In {"req -x509 -newkey rsa:2048 -nodes -subj /CN=127.0.0.1 -days 1 -keyout key.pem -out cert.pem",
                               "pkcs12 -export -inkey key.pem -in cert.pem -passout pass: -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -out sink.pfx"}
            Using openssl As Process = Process.Start(New ProcessStartInfo("openssl", arguments) With {.WorkingDirectory = folder, .UseShellExecute = False})
                openssl.WaitForExit()
            End Using
        Next
        ' This callback is process-wide and accepts a server certificate only when its hash equals
        ' the sink's. It reads the Certificate field when it is called, which is after this
        ' function has returned and the field is set.
        ServicePointManager.ServerCertificateValidationCallback =
            Function(sender, certificate, chain, errors) certificate.GetCertHashString() = SmtpSink.Certificate.GetCertHashString()
        Return New X509Certificate2(Path.Combine(folder, "sink.pfx"), "")
    End Function

    Public Sub New()
        m_listener.Start()
        ' A background thread does not keep the process alive at exit.
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Clients are served one at a time. The loop ends when Dispose stops the listener and
    ''' AcceptTcpClient throws.
    ''' </summary>
    Private Sub Serve()
        Try
            Do
                Using client = m_listener.AcceptTcpClient()
                    Converse(client.GetStream())
                End Using
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    Private Sub Converse(stream As Stream)
        Dim reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
        ' The greeting goes out only on the plain connection. After STARTTLS, the client speaks
        ' first with a new EHLO.
        If TypeOf stream Is NetworkStream Then writer.WriteLine("220 sink ready")
        Dim text As New Text.StringBuilder
        Do
            Dim line As String = reader.ReadLine()
            ' Nothing means the client closed the connection.
            If line Is Nothing Then Return
            Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
            Select Case verb
                Case "EHLO"
                    writer.WriteLine("250-sink" & vbCrLf & "250-STARTTLS" & vbCrLf & "250 AUTH LOGIN PLAIN")
                Case "STARTTLS"
                    writer.WriteLine("220 go ahead")
                    ' The rest of the session runs in a nested call over the TLS stream, so this
                    ' call returns once that call ends.
                    Dim secure As New SslStream(stream)
                    secure.AuthenticateAsServer(Certificate)
                    Converse(secure)
                    Return
                Case "AUTH"
                    Dim words As String() = line.Split(" "c)
                    Dim transport As String = If(TypeOf stream Is SslStream, " (TLS)", "")
                    If words(1).ToUpperInvariant() = "PLAIN" Then
                        ' The PLAIN response comes inline or after an empty 334 prompt. It decodes
                        ' to three NUL-separated parts: identity, user and password. For example,
                        ' "\0ann\0pw" is recorded as "ann:pw".
                        Dim parts As String() = Decode(If(words.Length > 2, words(2), Ask(reader, writer, ""))).Split(ChrW(0))
                        Logins.Add(parts(1) & ":" & parts(2) & transport)
                    Else
                        ' LOGIN takes the user inline or after a first 334 prompt, and the
                        ' password after a second. Each is base64.
                        Dim user As String = Decode(If(words.Length > 2, words(2), Ask(reader, writer, "VXNlcm5hbWU6")))
                        Logins.Add(user & ":" & Decode(Ask(reader, writer, "UGFzc3dvcmQ6")) & transport)
                    End If
                    writer.WriteLine("235 ok")
                Case "RCPT"
                    ' RCPT lines are kept ahead of the message text, so tests can check the
                    ' envelope recipients.
                    text.AppendLine(line)
                    writer.WriteLine("250 ok")
                Case "DATA"
                    writer.WriteLine("354 go on")
                    Do
                        line = reader.ReadLine()
                        ' A lone dot ends the data. A line starting with two dots loses one, which
                        ' undoes dot-stuffing.
                        If line = "." Then Exit Do
                        text.AppendLine(If(line.StartsWith(".."), line.Substring(1), line))
                    Loop
                    ' Messages are added on the serving thread.
                    SyncLock Messages
                        Messages.Add(text.ToString())
                    End SyncLock
                    ' Cleared so that a second message in the same session starts empty.
                    text.Clear()
                    writer.WriteLine("250 queued")
                Case "QUIT"
                    writer.WriteLine("221 bye")
                    Return
                ' Any other verb, such as MAIL or RSET, is simply accepted.
                Case Else
                    writer.WriteLine("250 ok")
            End Select
        Loop
    End Sub

    Private Shared Function Ask(reader As StreamReader, writer As StreamWriter, prompt As String) As String
        writer.WriteLine("334 " & prompt)
        Return reader.ReadLine()
    End Function

    Private Shared Function Decode(base64 As String) As String
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(base64))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_listener.Stop()
    End Sub
End Class
