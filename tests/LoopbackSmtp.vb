Imports System.IO
Imports System.Collections.Generic
Imports System.Linq

' A loopback SMTP server that asks for a login: it keeps each message and the login lines.
Friend Class LoopbackSmtp
    Implements IDisposable
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Logins As New List(Of String)
    ''' <summary>
    ''' Port 0 lets the system choose a free port, which Port reads back after Start.
    ''' </summary>
    Private ReadOnly mListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)

    Public Sub New()
        mListener.Start()
        ' Serve runs on a background thread and takes one client at a time.
        Dim t As New Threading.Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(mListener.LocalEndpoint, Net.IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property Subjects As String()
        Get
            ' Each message's first line beginning "Subject: " loses those 9 characters. A message
            ' without such a line makes this throw.
            Return Messages.Select(Function(m) m.Split({vbCrLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("Subject: ")).Substring(9)).ToArray
        End Get
    End Property

    Private Sub Serve()
        ' Stopping the listener makes AcceptTcpClient throw, which ends the loop here without a
        ' message.
        Try
            Do
                Using c As Net.Sockets.TcpClient = mListener.AcceptTcpClient(), r As New StreamReader(c.GetStream()), w As New StreamWriter(c.GetStream())
                    w.NewLine = vbCrLf : w.AutoFlush = True
                    w.WriteLine("220 loopback")
                    Dim iLogin As Integer = 0
                    Dim sLine As String = r.ReadLine()
                    Do Until sLine Is Nothing OrElse sLine.ToUpper = "QUIT"
                        ' iLogin counts the credential lines still expected. Each one is kept in
                        ' Logins, with a further prompt while lines remain and 235 after the last.
                        If iLogin > 0 Then
                            Logins.Add(sLine)
                            iLogin -= 1
                            w.WriteLine(If(iLogin > 0, "334 UGFzc3dvcmQ6", "235 ok"))
                        ElseIf sLine.ToUpper.StartsWith("AUTH LOGIN") Then
                            ' An AUTH LOGIN line longer than 10 characters already carries the
                            ' user name, so only one more line follows. The bare command waits for
                            ' two.
                            iLogin = If(sLine.Length > 10, 1, 2)
                            w.WriteLine(If(iLogin > 1, "334 VXNlcm5hbWU6", "334 UGFzc3dvcmQ6"))
                        ElseIf sLine.ToUpper.StartsWith("EHLO") Then
                            ' The EHLO reply advertises AUTH LOGIN, so the client logs in before
                            ' sending.
                            w.WriteLine("250-loopback") : w.WriteLine("250 AUTH LOGIN")
                        ElseIf sLine.ToUpper = "DATA" Then
                            w.WriteLine("354 go on")
                            Dim sb As New Text.StringBuilder
                            sLine = r.ReadLine()
                            ' The body is kept up to the lone "." line, which is not stored.
                            Do Until sLine Is Nothing OrElse sLine = "."
                                sb.Append(sLine & vbCrLf)
                                sLine = r.ReadLine()
                            Loop
                            ' Messages is filled on the server thread while the tests read it.
                            SyncLock Messages
                                Messages.Add(sb.ToString)
                            End SyncLock
                            w.WriteLine("250 ok")
                        Else
                            w.WriteLine("250 ok")
                        End If
                        sLine = r.ReadLine()
                    Loop
                    w.WriteLine("221 bye")
                End Using
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener ends Serve.
        mListener.Stop()
    End Sub
End Class
