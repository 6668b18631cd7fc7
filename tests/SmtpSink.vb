Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading

''' <summary>An SMTP server on 127.0.0.1 that records each message, after its RCPT lines, and the login it was given.</summary>
Public Class SmtpSink
    Implements IDisposable

    Private ReadOnly m_listener As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Logins As New List(Of String)

    Public Sub New()
        m_listener.Start()
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Serve()
        Try
            Do
                Using client = m_listener.AcceptTcpClient(), stream = client.GetStream(),
                      reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Converse(reader, writer)
                End Using
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    Private Sub Converse(reader As StreamReader, writer As StreamWriter)
        writer.WriteLine("220 sink ready")
        Dim text As New Text.StringBuilder
        Do
            Dim line As String = reader.ReadLine()
            If line Is Nothing Then Return
            Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
            Select Case verb
                Case "EHLO"
                    writer.WriteLine("250-sink" & vbCrLf & "250 AUTH LOGIN PLAIN")
                Case "AUTH"
                    Dim words As String() = line.Split(" "c)
                    If words(1).ToUpperInvariant() = "PLAIN" Then
                        Dim parts As String() = Decode(If(words.Length > 2, words(2), Ask(reader, writer, ""))).Split(ChrW(0))
                        Logins.Add(parts(1) & ":" & parts(2))
                    Else
                        Dim user As String = Decode(If(words.Length > 2, words(2), Ask(reader, writer, "VXNlcm5hbWU6")))
                        Logins.Add(user & ":" & Decode(Ask(reader, writer, "UGFzc3dvcmQ6")))
                    End If
                    writer.WriteLine("235 ok")
                Case "RCPT"
                    text.AppendLine(line)
                    writer.WriteLine("250 ok")
                Case "DATA"
                    writer.WriteLine("354 go on")
                    Do
                        line = reader.ReadLine()
                        If line = "." Then Exit Do
                        text.AppendLine(If(line.StartsWith(".."), line.Substring(1), line))
                    Loop
                    SyncLock Messages
                        Messages.Add(text.ToString())
                    End SyncLock
                    text.Clear()
                    writer.WriteLine("250 queued")
                Case "QUIT"
                    writer.WriteLine("221 bye")
                    Return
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
