''' <summary>
''' E-mail through the service: settings stored by UpdateEmailSettings, SendEmailReport to an SMTP receiver on loopback.
''' </summary>
Public Class EmailTests

    ''' <summary>
    ''' Points the service at the loopback receiver with an empty user name and password. The port
    ''' goes in as text, and the four trailing zeros are passed as they stand. Each test calls it
    ''' before sending, using the port its own receiver reports.
    ''' </summary>
    Private Shared Sub SetSmtp(xpr As XPressReports.XPressReports, iPort As Integer)
        xpr.UpdateEmailSettings("127.0.0.1", "", "", iPort.ToString(), "reports@example.test", "admin@example.test", 0, 0, 0, 0)
    End Sub

    <Fact>
    Public Sub SettingsAreStoredAndASynchronousSendArrivesWithItsAttachment()
        Using dbs As New TestDatabases(), smtp As New SmtpReceiver()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            SetSmtp(xpr, smtp.Port)
            Dim sErr As String = ""
            Dim dt As DataTable = xpr.GetDataTableBySQL("SELECT name, value FROM xpr_settings", Nothing, Nothing, sErr)
            ' ToDictionary throws on a repeated name, so this also requires each setting name to
            ' occur once. Convert.ToString turns a DBNull value into an empty string instead of
            ' failing.
            Dim settings As Dictionary(Of String, String) = dt.Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("name")), Function(r) Convert.ToString(r("value")))
            Assert.Equal("127.0.0.1", settings("smtp_server"))
            Assert.Equal(smtp.Port.ToString(), settings("smtp_port"))
            Assert.Equal("reports@example.test", settings("smtp_from"))
            Assert.Equal("admin@example.test", settings("smtp_admin_email_address"))

            Dim sFile As String = Path.Combine(dbs.Folder, "sales.csv")
            File.WriteAllText(sFile, "id,amount" & vbCrLf & "1,10" & vbCrLf)
            ' With True the send finishes before the call returns, so the message can be read from
            ' the receiver at once, without the wait the asynchronous test needs.
            Assert.True(xpr.SendEmailReport("a@example.test;b@example.test", "Daily sales", "See attached", sFile, True, sErr), sErr)
            Dim msg As SmtpReceiver.Message = Assert.Single(smtp.Messages)
            Assert.Contains("reports@example.test", msg.From)
            ' Each semicolon-separated address becomes its own recipient, in list order.
            Assert.Equal({"a@example.test", "b@example.test"}, msg.Recipients.ToArray())
            Assert.Contains("Subject: Daily sales", msg.Data)
            ' The attachment is checked only by its file name appearing in the raw message text.
            Assert.Contains("sales.csv", msg.Data)
            xpr.ShutdownXPressReports()

            ' The settings are read back from the reports database by a new service.
            Dim xprAgain As XPressReports.XPressReports = dbs.NewService()
            ' An empty body and an empty attachment path are both accepted. The count of 2 below
            ' holds because the receiver still keeps the first message.
            Assert.True(xprAgain.SendEmailReport("c@example.test", "Again", "", "", True, sErr), sErr)
            Assert.Equal(2, smtp.Messages.Count)
            xprAgain.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub AnAsynchronousSendReturnsAtOnceAndArrivesLater()
        Using dbs As New TestDatabases(), smtp As New SmtpReceiver()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            SetSmtp(xpr, smtp.Port)
            Dim sErr As String = ""
            ' With False the call returns before delivery, so the receiver is polled with
            ' WaitForMessages rather than read directly.
            Assert.True(xpr.SendEmailReport("a@example.test", "Later", "Body text", "", False, sErr), sErr)
            Dim msg As SmtpReceiver.Message = Assert.Single(smtp.WaitForMessages(1))
            Assert.Contains("Subject: Later", msg.Data)
            Assert.Contains("Body text", msg.Data)
            xpr.ShutdownXPressReports()
        End Using
    End Sub

    <Fact>
    Public Sub AnEmptyAddressListAndARefusingServerFailWithTheirMessages()
        Using dbs As New TestDatabases(), smtp As New SmtpReceiver()
            Dim xpr As XPressReports.XPressReports = dbs.NewService()
            SetSmtp(xpr, smtp.Port)
            Dim sErr As String = ""
            Assert.False(xpr.SendEmailReport("", "Nobody", "", "", True, sErr))
            ' A blank list is rejected with this exact text.
            Assert.Equal("Email Address List Blank", sErr)

            ' Refuse makes the receiver answer with this reply, and the service passes the reply
            ' text on in sErr.
            smtp.Refuse = "550 5.7.1 Relaying denied here"
            sErr = ""
            Assert.False(xpr.SendEmailReport("ghost@example.test", "Refused", "", "", True, sErr))
            Assert.Contains("Relaying denied here", sErr)
            ' Neither failed send left a message on the receiver.
            Assert.Empty(smtp.Messages)
            xpr.ShutdownXPressReports()
        End Using
    End Sub

End Class
