Imports Ralvaria.Utilities.Logging

''' <summary>
''' The hosting program's part: serves the reports over net.tcp until a line is entered or standard input
''' closes. With "client HOST PORT" it lists the reports of a running host instead.
''' </summary>
Module Program

    Private Sub WriteLog(sMsg As String, eType As LOG_TYPE, eSource As LOG_SOURCE)
        Console.WriteLine("[" & eType.ToString() & "] " & sMsg)
    End Sub

    Function Main(args() As String) As Integer
        If args.Length = 3 AndAlso args(0) = "client" Then Return RunClient(args(1), CInt(args(2)))
        If args.Length <> 5 Then
            Console.WriteLine("Usage: XPressReportsExample PORT REPORTS_CONNSTRING REPORTS_CONNTYPE APP_CONNSTRING APP_CONNTYPE")
            Console.WriteLine("       XPressReportsExample client HOST PORT")
            Return 2
        End If

        Dim host As New XPressReports.cXPressReportsServiceHost(AddressOf WriteLog, Nothing)
        Dim sErr As String = ""
        If Not host.InitializeXPressReports(args(1), args(2), args(3), args(4), True, False, "", "", "en-US", sErr) Then
            Console.WriteLine("Initialization failed: " & sErr)
            Return 1
        End If
        If host.StartServiceHost(CInt(args(0)), Nothing, True) Is Nothing Then
            host.ShutdownXPressReports()
            Return 1
        End If
        Console.WriteLine("Serving on port " & args(0) & "; enter a line or close standard input to stop.")
        Console.ReadLine()
        host.StopServiceHost()
        host.ShutdownXPressReports()
        Console.WriteLine("Stopped.")
        Return 0
    End Function

    Private Function RunClient(sHost As String, iPort As Integer) As Integer
        ' A user name is given: with none the constructor asks WindowsIdentity for one, which Mono lacks.
        Dim client As New XPressReports.XPressReports(sHost, iPort, Environment.UserName, "", "XPressReportsExample", False, "XPressReportsService", AddressOf WriteLog, bUseWindowsAuth:=True)
        Dim sErr As String = ""
        Dim lst As List(Of Ralvaria.Forms.ItemWithID) = client.GetReportsList(sErr)
        If lst Is Nothing Then
            Console.WriteLine("GetReportsList failed: " & sErr)
        Else
            Console.WriteLine(lst.Count & " report(s):")
            For Each item As Ralvaria.Forms.ItemWithID In lst
                Console.WriteLine(item.ID & vbTab & item.ToString())
            Next
        End If
        client.CloseChannel()
        Return If(lst Is Nothing, 1, 0)
    End Function

End Module
