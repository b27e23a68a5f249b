' Keeps process-wide state for the payment service: the database connection string, the error
' reporter, practice and retry settings, currency precision and the current SKU. InitErrorSender
' has to run before anything that may report through ErrorSender, which includes InitSkuFromDb's
' failure path, the unhandled-exception handler and InitUdp. InitialiseSldb fills
' conSLDBConnectionString, which GetCurrencyDecimalPlaces needs. The UDP region subscribes to the
' shared events service and turns ProcessCardPayments events into an immediate check for work on
' the stored service.
Imports System.Reflection
Imports Udp.SlEventsService
Imports Udp

Public Module modLocalSettings
    Public ForceDebugMode As Boolean = False
    Public conSLDBConnectionString As String
    Public DatabaseIP As String
    Public DatabaseUN As String
    Public DatabasePW As String
    Public DatabaseName As String
    Public CurrentUserID As Guid
    Public CurrentGroupID As Guid
    Public ErrorSender As ErrorReporter.ErrorReporter

    Public PracticeName As String
    Public PracticeAddress As String
    Public PracticeEmail As String
    Public PracticeWebAddress As String
    Public PracticeTelephone As String
    Public PracticeFax As String

    Public daBankAccounts As New SqlClient.SqlDataAdapter
    Public checkingDate As Date = #1/1/2001#

    Public ZTMaximumAttempts As Integer
    Public ZTRetryInverval As Integer
    Public ZTTransFrequency As Integer
    Public ZTCCExpiryNotification As Integer

    ''' <summary>
    ''' Keeps 99 until GetCurrencyDecimalPlaces replaces it with the database value.
    ''' </summary>
    Public CurrencyDecimalPlaces As Integer = 99
    Public currentDomain As AppDomain = AppDomain.CurrentDomain
    Public sqlErrorCount As Integer = 0
    Public CurrentIxmenexSku As DAL.Models.SlClient.IxmenexSku

    Public Function IsDebugMode() As Boolean
        Dim debugMachines As New List(Of String) From {"dev-pc-01.example", "demo-pc-01.example"}
        ' The machine name must exactly match a listed name; on any other machine the result is
        ' just ForceDebugMode.
        Return If(debugMachines.Any(Function(dm) dm = System.Environment.MachineName), True, ForceDebugMode)
    End Function

    Public Sub GetCurrencyDecimalPlaces()
        ' Depends on InitialiseSldb having set the connection string first.
        Using cn As New SqlClient.SqlConnection(conSLDBConnectionString)
            Dim cmd As New SqlClient.SqlCommand("Select CurrencyDecimalPlaces from SystemSettings", cn)
            cn.Open()
            CurrencyDecimalPlaces = CleanNumber(cmd.ExecuteScalar)
            cn.Close()
        End Using
    End Sub

    Public Sub InitSkuFromDb()
        Try
            Dim ss = DAL.Models.SystemSettings.GetCachedSystemSettings(10)
            CurrentIxmenexSku = DAL.Models.SlClient.SkuFromEncrypted(ss.SLModule)
        Catch ex As Exception
            ' A failure is reported, and the SKU then falls back to a fixed value, so the service
            ' keeps running.
            ErrorSender.SendError("ZeroTouch Service - SetSKU", ex)
            CurrentIxmenexSku = DAL.Models.SlClient.IxmenexSku.Ideal 'if we get here the db is wrong so they will be in trouble
        End Try
    End Sub

    Public Function InitialiseSldb() As Boolean
        Try
            ' A failure is written to the event and file logs and returned as False, so the caller
            ' decides whether to carry on.
            DAL.Connection.InitializeUserConnection(DAL.SqlUsers.SlApps.ZeroTouchPaymentService, False)
            conSLDBConnectionString = DAL.Connection.UserConnectionString
            Return True
        Catch ex As Exception
            WriteToEventAndFileLogs("Initialise database connection", ex)
            Return False
        End Try
    End Function

    Public Sub InitExceptionHandling()
        ' Only reports the exception; it does not stop the process from terminating.
        AddHandler currentDomain.UnhandledException, AddressOf MYExceptionHandler
    End Sub

    Private Sub MYExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ErrorHandler(DirectCast(e.ExceptionObject, Exception))
    End Sub

    Private Sub ErrorHandler(ByVal ex As Exception)
        ErrorSender.SendError("Unhandled Exception", ex)
    End Sub

    Public Sub InitErrorSender()
        Dim ztVersion = GetZtVersion()
        ' Tags every report with the version of the running assembly.
        ErrorSender = New ErrorReporter.ErrorReporter("ZeroTouchService", ztVersion.ToString)
    End Sub

    Public Function GetZtVersion() As Version
        Dim zta As AssemblyName = GetZtAssemblyName()
        Return zta.Version
    End Function

    Public Function GetZtAssemblyName() As AssemblyName
        Dim currAlc As Assembly = Assembly.GetExecutingAssembly()
        Return currAlc.GetName()
    End Function

#Region " UDP "
    Private _service As ZTPService

    Friend Sub InitUdp(service As ZTPService)
        ' Stored before subscribing, so that ProcessReceivedSlEvent can reach the service once
        ' events start arriving.
        _service = service
        If SharedSlEventsService Is Nothing Then
            ' Without the shared service, no events will be received; this is reported but not
            ' raised as an error.
            ErrorSender.SendMessage("modLocalSettings - InitUdp", "SharedSlEventsService missing :(")
        Else
            AddHandler SharedSlEventsService.SlEventReceived, AddressOf ProcessReceivedSlEvent
        End If
    End Sub

    Friend Sub CloseUdp()
        If SharedSlEventsService Is Nothing Then Exit Sub
        ' Unsubscribes before closing, so no event reaches the handler during shutdown.
        RemoveHandler SharedSlEventsService.SlEventReceived, AddressOf ProcessReceivedSlEvent
        SharedSlEventsService.Close()
    End Sub

    Private Sub ProcessReceivedSlEvent(command As SlEventArgs)
        ' Errors are caught and reported here, so a failing check never escapes the event
        ' callback.
        Try
            Select Case command.Command
                Case SlEventTypes.ProcessCardPayments
                    _service.CheckForItemsToProcess(Nothing)
                Case Else
                    'do nothing
            End Select
        Catch ex As Exception
            ErrorSender.SendError("ProcessReceivedSlEvent", ex)
        End Try
    End Sub

    Friend Sub SendUdp(udpSendCommand As SlEventTypes, Optional udpSendId As Guid = Nothing, Optional udpParameters As Specialized.NameValueCollection = Nothing)
        ' Sending does nothing when the shared service is missing.
        If SharedSlEventsService Is Nothing Then Exit Sub
        SharedSlEventsService.Send(udpSendCommand, udpSendId, udpParameters)
    End Sub
#End Region

End Module
