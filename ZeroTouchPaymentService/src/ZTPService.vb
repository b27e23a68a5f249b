<Assembly: Runtime.CompilerServices.InternalsVisibleTo("VbTests")>

''' <summary>
''' The ZeroTouch service: takes the practice's scheduled card payments every ZTTransFrequency minutes
''' and whenever the ProcessCardPayments event arrives over UDP.
''' </summary>
Public Class ZTPService
    Inherits ServiceProcess.ServiceBase

    ''' <summary>Held while a payment pass runs; a call that can't take it returns at once.</summary>
    Friend Shared ReadOnly PassLock As New Object
    Private _passTimer As Threading.Timer
    Private _stripeMonitor As StripeResponseMonitor
    Private _updater As Updater

    Public Sub New()
        ServiceName = "ZeroTouchService"
    End Sub

    Public Shared Sub Main()
        ServiceProcess.ServiceBase.Run(New ZTPService)
    End Sub

    Protected Overrides Sub OnStart(args() As String)
        InitErrorSender()
        InitExceptionHandling()
        ' The failure is already logged; the exception stops the start.
        If Not InitialiseSldb() Then Throw New Exception("ZeroTouch Service: the database can't be reached")
        GetCurrencyDecimalPlaces()
        InitSkuFromDb()
        LoadSystemSettings()
        ApplyDbUpdates()
        createPaymentTable()
        createLedgerPaymentJunctionTable()
        createLedgerTable()
        NeedsToPayTableForApprovedDeclined()
        NeedsToPayTableForErroredRejected()
        createNeedsToPayTable()
        InitUdp(Me)
        _stripeMonitor = New StripeResponseMonitor()
        StartTimeUpdater()
        _updater = New Updater()
        AddHandler _updater.ShutDownZt, AddressOf UpdateAndStop
        Dim every = TimeSpan.FromMinutes(ZTTransFrequency)
        _passTimer = New Threading.Timer(AddressOf CheckForItemsToProcess, Nothing, every, every)
        WriteToFileLog("ZTPService - OnStart", {$"Started; a payment pass every {ZTTransFrequency} minutes"})
    End Sub

    Private Sub LoadSystemSettings()
        Dim ss = DAL.Models.SystemSettings.GetCachedSystemSettings(10)
        PracticeName = ss.PracticeName
        PracticeAddress = ss.PracticeAddress
        PracticeEmail = ss.PracticeEmail
        PracticeWebAddress = ss.PracticeWebAddress
        PracticeTelephone = ss.PracticeTelephone
        PracticeFax = ss.PracticeFax
        ZTMaximumAttempts = ss.ZTMaximumAttempts
        ZTRetryInverval = ss.ZTRetryInverval
        ZTTransFrequency = ss.ZTTransFrequency
        ZTCCExpiryNotification = ss.ZTCCExpiryNotification
    End Sub

    ''' <summary>A newer version is downloaded: start the updater program (it reinstalls the service) and stop.</summary>
    Private Sub UpdateAndStop()
        _updater.StartUpdater()
        [Stop]()
    End Sub

    Protected Overrides Sub OnStop()
        CloseUdp()
        PubnubSl.StopAll()
        _passTimer?.Dispose()
        _passTimer = Nothing
        WriteToFileLog("ZTPService - OnStop", {"Stopped"})
    End Sub

    Public Sub CheckForItemsToProcess(state As Object)
        If Not Threading.Monitor.TryEnter(PassLock) Then Return
        Try
            ProcessDuePayments()
        Catch ex As Exception
            LogAndReportException("ZTPService - CheckForItemsToProcess", ex, Nothing)
        Finally
            Threading.Monitor.Exit(PassLock)
        End Try
    End Sub
End Class
