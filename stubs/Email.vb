' Stand-in for the maker's Ralvaria.Email library: builds the SMTP settings from the stored values
' and sends one message (with an optional attachment) through System.Net.Mail.SmtpClient.
Imports MailBee.SmtpMail

Namespace Ralvaria.Email

    Public Class SmtpDefaultInfo

        ''' <summary>
        ''' Creates smtpServer when it is Nothing and fills it. A port of 0 or less becomes 25, a
        ''' timeout of 0 or less keeps the default.
        ''' </summary>
        Public Shared Sub SmtpBuildDefaultServer(ByRef smtpServer As SmtpServer, ByVal sServer As String, ByVal iPort As Integer, ByVal sAccountName As String, ByVal sPassword As String, ByVal iAuthMethod As Integer, ByVal iAuthOption As Integer, ByVal iSslStartupMode As Integer, ByVal iSecurityProtocol As Integer, ByVal sHelloDomain As String, ByVal iTimeout As Integer)
            If smtpServer Is Nothing Then
                smtpServer = New SmtpServer
            End If
            smtpServer.Name = If(sServer, "").Trim
            smtpServer.Port = If(iPort > 0, iPort, 25)
            smtpServer.AccountName = If(sAccountName, "")
            smtpServer.Password = If(sPassword, "")
            smtpServer.AuthMethods = iAuthMethod
            smtpServer.AuthOptions = iAuthOption
            smtpServer.SslMode = iSslStartupMode
            smtpServer.SslProtocol = iSecurityProtocol
            smtpServer.HelloDomain = If(sHelloDomain, "")
            If iTimeout > 0 Then
                smtpServer.Timeout = iTimeout
            End If
        End Sub
    End Class

    ''' <summary>
    ''' One message. SendMail(True) sends on the caller's thread; SendMail(False) starts a
    ''' background thread and returns at once (Succeeded/ErrorString are set when it ends, and
    ''' the completion callback, if any, is called then).
    ''' </summary>
    Public Class cSendMailThreaded
        Private m_Server As SmtpServer
        Private m_sFrom As String
        Private m_sTo As String
        Private m_sSubject As String
        Private m_sBody As String
        Private m_iPriority As Integer
        Private m_OnCompleted As Action(Of cSendMailThreaded)
        Private m_bIsHtml As Boolean
        Private m_sAttachment As String
        Private m_Thread As Thread = Nothing

        Public Succeeded As Boolean = False
        Public ErrorString As String = ""

        ''' <param name="sTo">One or more addresses separated by ; or ,</param>
        ''' <param name="iPriority">0 low, 2 high, anything else (e.g. -1) normal.</param>
        ''' <param name="onCompleted">Called after the send ends, on the sending thread; may be Nothing.</param>
        ''' <param name="sAttachmentFile">File to attach; empty for none. A named file that does not exist fails the send.</param>
        Public Sub New(ByVal server As SmtpServer, ByVal sFrom As String, ByVal sTo As String, ByVal sSubject As String, ByVal sBody As String, ByVal iPriority As Integer, ByVal onCompleted As Action(Of cSendMailThreaded), ByVal bIsHtml As Boolean, Optional ByVal sAttachmentFile As String = "")
            m_Server = server
            m_sFrom = If(sFrom, "")
            m_sTo = If(sTo, "")
            m_sSubject = If(sSubject, "")
            m_sBody = If(sBody, "")
            m_iPriority = iPriority
            m_OnCompleted = onCompleted
            m_bIsHtml = bIsHtml
            m_sAttachment = If(sAttachmentFile, "")
        End Sub

        Public Sub SendMail(ByVal bSynchronous As Boolean)
            If bSynchronous Then
                DoSend()
            Else
                m_Thread = New Thread(AddressOf DoSend)
                m_Thread.IsBackground = True
                m_Thread.Start()
            End If
        End Sub

        Private Sub DoSend()
            Succeeded = False
            ErrorString = ""
            Try
                If m_Server Is Nothing OrElse m_Server.Name = "" Then
                    Throw New InvalidOperationException("No SMTP server set")
                End If
                Using msg As New System.Net.Mail.MailMessage()
                    msg.From = New System.Net.Mail.MailAddress(m_sFrom)
                    For Each sAddr As String In m_sTo.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                        If sAddr.Trim <> "" Then
                            msg.To.Add(sAddr.Trim)
                        End If
                    Next
                    If msg.To.Count = 0 Then
                        Throw New InvalidOperationException("No recipient address")
                    End If
                    msg.Subject = m_sSubject
                    msg.Body = m_sBody
                    msg.IsBodyHtml = m_bIsHtml
                    Select Case m_iPriority
                        Case 0 : msg.Priority = System.Net.Mail.MailPriority.Low
                        Case 2 : msg.Priority = System.Net.Mail.MailPriority.High
                        Case Else : msg.Priority = System.Net.Mail.MailPriority.Normal
                    End Select
                    If m_sAttachment <> "" Then
                        If Not File.Exists(m_sAttachment) Then
                            Throw New FileNotFoundException("Attachment not found: " & m_sAttachment, m_sAttachment)
                        End If
                        msg.Attachments.Add(New System.Net.Mail.Attachment(m_sAttachment))
                    End If
                    Using client As New System.Net.Mail.SmtpClient(m_Server.Name, m_Server.Port)
                        client.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
                        client.Timeout = m_Server.Timeout
                        client.EnableSsl = (m_Server.SslMode <> 0)
                        If client.EnableSsl AndAlso m_Server.SslProtocol > 0 Then
                            System.Net.ServicePointManager.SecurityProtocol = CType(m_Server.SslProtocol, System.Net.SecurityProtocolType)
                        End If
                        If m_Server.AccountName <> "" Then
                            client.UseDefaultCredentials = False
                            client.Credentials = New System.Net.NetworkCredential(m_Server.AccountName, m_Server.Password)
                        End If
                        client.Send(msg)
                    End Using
                End Using
                Succeeded = True
            Catch ex As Exception
                ErrorString = ex.Message
                If ex.InnerException IsNot Nothing Then
                    ErrorString &= " " & ex.InnerException.Message
                End If
            End Try
            If m_OnCompleted IsNot Nothing Then
                Try
                    m_OnCompleted(Me)
                Catch
                End Try
            End If
        End Sub
    End Class

End Namespace
