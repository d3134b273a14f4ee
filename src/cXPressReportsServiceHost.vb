' Hosts this XPressReports object itself as a WCF service. The service behavior makes one instance
' serve all calls, running them concurrently without a synchronization context. StartServiceHost
' replaces any existing host and sets up authorization, throttling, optional custom user-name
' validation, an optional certificate, and a single IXPressReports endpoint on localhost. It then
' opens the host, returning it on success or Nothing on failure. StopServiceHost closes only a
' host that is open, and WriteLog maps event log entry types onto the logger's two levels.
Imports System.ServiceModel
Imports System.IdentityModel.Selectors
Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Utilities.Logging
''' <summary>
''' InstanceContextMode.Single is required because the ServiceHost is constructed with this
''' instance; ConcurrencyMode.Multiple means any state the members share must tolerate parallel
''' calls.
''' </summary>
<System.ServiceModel.ServiceBehaviorAttribute(InstanceContextMode:=InstanceContextMode.Single, IncludeExceptionDetailInFaults:=True, UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
<DesignerCategory("code")>
Public Class cXPressReportsServiceHost
    Inherits XPressReports

    ' Fields
    Private m_userNamePasswordValidator As UserNamePasswordValidator = Nothing
    Private XPressReportsServiceHost As ServiceHost = Nothing

    ''' <summary>
    ''' Leaves both the logger and the validator as Nothing, so WriteLog is silent and no custom
    ''' credentials are added.
    ''' </summary>
    Sub New()
        MyBase.New
    End Sub

    Sub New(ByVal Logger As WriteLogDelegate, ByVal validator As UserNamePasswordValidator)
        MyBase.New
        MyBase.m_Logger = Logger
        Me.m_userNamePasswordValidator = validator
    End Sub

    ''' <summary>
    ''' A host in any state other than Opened, such as Faulted, is left in place; the next
    ''' StartServiceHost aborts it.
    ''' </summary>
    Public Sub StopServiceHost()
        If (Me.XPressReportsServiceHost IsNot Nothing) AndAlso (Me.XPressReportsServiceHost.State = CommunicationState.Opened) Then
            Me.XPressReportsServiceHost.Close()
            Me.XPressReportsServiceHost = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only Information maps to debug level; every other entry type is logged at error level.
    ''' </summary>
    Public Sub WriteLog(ByVal sMsg As String, Optional ByVal eType As EventLogEntryType = EventLogEntryType.Information)
        If MyBase.m_Logger IsNot Nothing Then
            If (eType = EventLogEntryType.Information) Then
                MyBase.m_Logger(sMsg, LOG_TYPE.DEBUG_INFO, LOG_SOURCE.XPRESS_REPORTS)
            Else
                MyBase.m_Logger(sMsg, LOG_TYPE.ERROR_LOG, LOG_SOURCE.XPRESS_REPORTS)
            End If
        End If
    End Sub

    Public Function StartServiceHost(ByVal iSSLPort As Integer, ByVal cert As X509Certificate2, Optional ByVal bUseWindowsAuth As Boolean = False) As System.ServiceModel.ServiceHost
        ' An open host is closed before being replaced, one in any other state is aborted.
        If (Me.XPressReportsServiceHost IsNot Nothing) AndAlso (Me.XPressReportsServiceHost.State = CommunicationState.Opened) Then
            Me.XPressReportsServiceHost.Close()
        ElseIf Me.XPressReportsServiceHost IsNot Nothing Then
            Me.XPressReportsServiceHost.Abort()
        End If

        ' Built over this instance, which the Single instance mode above requires.
        Me.XPressReportsServiceHost = New System.ServiceModel.ServiceHost(Me)

        Dim behavior As System.ServiceModel.Description.ServiceAuthorizationBehavior = Nothing
        Dim behaviorCreated As Boolean = False
        ' Added only when the description lacks one, because the Behaviors collection is keyed by
        ' type and rejects a second behavior of the same type.
        behavior = Me.XPressReportsServiceHost.Description.Behaviors.Find(Of System.ServiceModel.Description.ServiceAuthorizationBehavior)()
        If (behavior Is Nothing) Then
            behavior = New System.ServiceModel.Description.ServiceAuthorizationBehavior
            behaviorCreated = True
        End If

        If behaviorCreated = True Then
            Me.XPressReportsServiceHost.Description.Behaviors.Add(behavior)
        End If

        Dim serviceThrottle As System.ServiceModel.Description.ServiceThrottlingBehavior = Me.XPressReportsServiceHost.Description.Behaviors.Find(Of System.ServiceModel.Description.ServiceThrottlingBehavior)
        If (serviceThrottle Is Nothing) Then
            serviceThrottle = New System.ServiceModel.Description.ServiceThrottlingBehavior
            Me.XPressReportsServiceHost.Description.Behaviors.Add(serviceThrottle)
        End If
        ' Caps the host at 150 calls in progress at once, whether the throttle is newly added or
        ' already present.
        serviceThrottle.MaxConcurrentCalls = 150
        serviceThrottle.MaxConcurrentInstances = 2000
        serviceThrottle.MaxConcurrentSessions = 2000

        If (Me.m_userNamePasswordValidator IsNot Nothing) Then
            Dim credentials As New System.ServiceModel.Description.ServiceCredentials

            ' Custom mode routes every user-name credential through the supplied validator.
            credentials.UserNameAuthentication.UserNamePasswordValidationMode = System.ServiceModel.Security.UserNamePasswordValidationMode.Custom
            credentials.UserNameAuthentication.CustomUserNamePasswordValidator = Me.m_userNamePasswordValidator
            Me.XPressReportsServiceHost.Description.Behaviors.Add(credentials)

        End If
        If cert IsNot Nothing Then
            XPressReportsServiceHost.Credentials.ServiceCertificate.Certificate = cert
            WriteLog("Certificate for XPressReports Service set to Issuer: " & cert.Issuer & " Subject: " & cert.Subject & " Thumb: " & cert.Thumbprint)
        End If
        ' The only endpoint, for the IXPressReports contract on localhost at iSSLPort; the binding
        ' depends on bUseWindowsAuth.
        XPressReportsServiceHost.AddServiceEndpoint(GetType(IXPressReports), BuildBinding(bUseWindowsAuth), BuildEndpointURL("localhost", iSSLPort))


        ' Attached before Open so that a fault during opening also reaches the handler.
        AddHandler XPressReportsServiceHost.Faulted, AddressOf XPressEntryServiceHost_Faulted
        Try
            XPressReportsServiceHost.Open()
            Dim StrEndpoints As String = ""
            For Each ep As System.ServiceModel.Description.ServiceEndpoint In XPressReportsServiceHost.Description.Endpoints
                StrEndpoints &= String.Format("{0} ({1})", ep.Address.ToString, ep.Binding.Name) & vbCrLf
            Next
            WriteLog("The XPressReports API service is running and is listening on:" & vbCrLf & StrEndpoints)
            Return XPressReportsServiceHost
        Catch e As Exception
            ' On failure the host is aborted but still held in the field, and the method falls
            ' through to return Nothing.
            WriteLog("ERROR:" & vbCrLf & e.Message & "Press any key to stop the service.", EventLogEntryType.Error)
            XPressReportsServiceHost.Abort()
        End Try


        Return Nothing
    End Function

    Private Sub XPressEntryServiceHost_Faulted(ByVal sender As Object, ByVal e As EventArgs)
        ' Writes only when a debugger is attached, so the message is silent in normal runs.
        If System.Diagnostics.Debugger.IsAttached Then
            System.Console.WriteLine("The XPressEntryService host has faulted when starting up.")
        End If
    End Sub




End Class
