' Stand-in for the commercial MailBee.NET mail library: only its SMTP server settings type is used
' by the code (filled by Ralvaria.Email.SmtpDefaultInfo, read by cSendMailThreaded). A plain holder.
Namespace MailBee.SmtpMail

    ''' <summary>
    ''' SMTP server settings. SslMode 0 means a plain connection, any other value STARTTLS (the only
    ''' TLS mode System.Net.Mail has). SslProtocol 0 leaves the system default, otherwise it is a
    ''' System.Net.SecurityProtocolType value. Timeout is in milliseconds.
    ''' </summary>
    Public Class SmtpServer
        Public Name As String = ""
        Public Port As Integer = 25
        Public AccountName As String = ""
        Public Password As String = ""
        Public AuthMethods As Integer = 0
        Public AuthOptions As Integer = 0
        Public SslMode As Integer = 0
        Public SslProtocol As Integer = 0
        Public HelloDomain As String = ""
        Public Timeout As Integer = 100000
    End Class

End Namespace
