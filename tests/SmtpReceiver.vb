''' <summary>
''' A small SMTP server on loopback for the tests: accepts messages and records them, or, with
''' Refuse set, answers every MAIL FROM with that reply (e.g. "550 5.7.1 Relaying denied").
''' </summary>
Public Class SmtpReceiver
    Implements IDisposable

    ''' <summary>
    ''' One Message is built per MAIL FROM and recorded at the end of DATA; From keeps any angle
    ''' brackets as sent, while Recipients have them trimmed.
    ''' </summary>
    Public Class Message
        Public From As String = ""
        Public Recipients As New List(Of String)
        Public Data As String = ""
    End Class

    ''' <summary>
    ''' Bound to loopback on port 0, so the system picks a free port, which tests read through Port.
    ''' </summary>
    Private ReadOnly m_Listener As System.Net.Sockets.TcpListener
    ''' <summary>
    ''' Filled by the per-connection threads, so every access goes through SyncLock on this list.
    ''' </summary>
    Private ReadOnly m_Messages As New List(Of Message)
    ''' <summary>
    ''' Read at each MAIL FROM, so changing it affects only later transactions; RCPT and DATA are
    ''' still answered 250 after a refusal.
    ''' </summary>
    Public Refuse As String = ""

    Public Sub New()
        m_Listener = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        m_Listener.Start()
        Dim t As New System.Threading.Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_Listener.LocalEndpoint, System.Net.IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property Messages As List(Of Message)
        Get
            SyncLock m_Messages
                ' Returns a copy so callers can count or iterate without holding the lock; the
                ' Message objects themselves are shared.
                Return m_Messages.ToList()
            End SyncLock
        End Get
    End Property

    ''' <summary>Waits until at least iCount messages have arrived or the timeout passes.</summary>
    Public Function WaitForMessages(iCount As Integer, Optional iTimeoutMs As Integer = 10000) As List(Of Message)
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        ' Polls every 50 ms; on timeout it returns whatever has arrived, so callers must check the
        ' count themselves.
        While Messages.Count < iCount AndAlso sw.ElapsedMilliseconds < iTimeoutMs
            System.Threading.Thread.Sleep(50)
        End While
        Return Messages
    End Function

    Private Sub AcceptLoop()
        Try
            While True
                ' Blocks until a client connects; once Dispose stops the listener this throws,
                ' which ends the loop.
                Dim client As System.Net.Sockets.TcpClient = m_Listener.AcceptTcpClient()
                ' One background thread per connection lets several clients be served at once.
                Dim t As New System.Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
                t.Start()
            End While
        Catch ex As Exception
            ' Listener stopped.
        End Try
    End Sub

    Private Sub Serve(client As System.Net.Sockets.TcpClient)
        Try
            Using client
                Dim stream As System.Net.Sockets.NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, System.Text.Encoding.ASCII)
                Dim writer As New StreamWriter(stream, System.Text.Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                writer.WriteLine("220 localhost test SMTP")
                Dim msg As New Message
                Do
                    Dim sLine As String = reader.ReadLine()
                    If sLine Is Nothing Then Exit Do
                    Dim sCmd As String = sLine.ToUpperInvariant()
                    If sCmd.StartsWith("EHLO") OrElse sCmd.StartsWith("HELO") Then
                        writer.WriteLine("250 localhost")
                    ElseIf sCmd.StartsWith("MAIL FROM:") Then
                        ' Substring(10) skips "MAIL FROM:", e.g. "MAIL FROM:<a@b>" gives "<a@b>";
                        ' a fresh Message drops recipients of the previous transaction.
                        msg = New Message With {.From = sLine.Substring(10).Trim()}
                        writer.WriteLine(If(Refuse <> "", Refuse, "250 OK"))
                    ElseIf sCmd.StartsWith("RCPT TO:") Then
                        ' "RCPT TO:<x@y>" becomes "<x@y>" after Substring(8), then "x@y" after
                        ' trimming brackets.
                        msg.Recipients.Add(sLine.Substring(8).Trim().Trim("<"c, ">"c))
                        writer.WriteLine("250 OK")
                    ElseIf sCmd = "DATA" Then
                        writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim sb As New System.Text.StringBuilder
                        Do
                            Dim sData As String = reader.ReadLine()
                            ' A lone dot ends the data; a closed connection also ends it, and the
                            ' partial text is still recorded.
                            If sData Is Nothing OrElse sData = "." Then Exit Do
                            ' Undoes dot-stuffing: "..sig" is stored as ".sig".
                            sb.AppendLine(If(sData.StartsWith(".."), sData.Substring(1), sData))
                        Loop
                        msg.Data = sb.ToString()
                        SyncLock m_Messages
                            m_Messages.Add(msg)
                        End SyncLock
                        writer.WriteLine("250 OK queued")
                    ElseIf sCmd = "QUIT" Then
                        writer.WriteLine("221 Bye")
                        Exit Do
                    Else
                        ' Any other command, such as RSET or NOOP, gets 250 and changes nothing.
                        writer.WriteLine("250 OK")
                    End If
                Loop
            End Using
        Catch ex As Exception
            ' Client went away.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ends AcceptLoop; connections already open keep being served until their clients leave.
        m_Listener.Stop()
    End Sub
End Class
