' Tests of Updater and TimeUpdater, against stubs/Downloads (8407, serving $RUN/downloads), stubs/ZTUpdater1
' and stubs/TimeServer (8406, 120 s ahead of this clock), as scripts/services.sh starts them.
<Collection("ZeroTouch")>
Public Class UpdaterTests
    Implements IDisposable
    ''' <summary>
    ''' The folder the downloads server serves from: the RUN environment variable, or "run" when
    ''' that is unset.
    ''' </summary>
    Private Shared ReadOnly Run As String = If(Environment.GetEnvironmentVariable("RUN"), "run")
    ''' <summary>
    ''' A separate install folder in the temp directory for each test; Dispose deletes it with all
    ''' its contents.
    ''' </summary>
    Private ReadOnly _install As String = IO.Path.Combine(IO.Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _updater As New ZeroTouchPaymentService.Updater()
    ''' <summary>
    ''' Set by the ShutDownZt event, so a test can wait for a shutdown with a timeout.
    ''' </summary>
    Private ReadOnly _shutDown As New Threading.ManualResetEventSlim()

    Public Sub New()
        IO.Directory.CreateDirectory(_install)
        IO.Directory.CreateDirectory(IO.Path.Combine(Run, "downloads"))
        ' Points the updater's private install path at the temp folder, so downloaded and copied
        ' files land there.
        SetField("_slInstallPath", _install)
        AddHandler _updater.ShutDownZt, Sub() _shutDown.Set()
        ZeroTouchPaymentService.modLocalSettings.InitErrorSender()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(_install, True)
    End Sub

    Private Sub SetField(name As String, value As Object)
        GetType(ZeroTouchPaymentService.Updater).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(_updater, value)
    End Sub

    ''' <summary>
    ''' Writes the version text and the installer that the downloads server will offer.
    ''' </summary>
    Private Sub Serve(version As String, msi As Byte())
        IO.File.WriteAllText(IO.Path.Combine(Run, "downloads", "ZTVersion.txt"), version)
        IO.File.WriteAllBytes(IO.Path.Combine(Run, "downloads", "ZTSetup.msi"), msi)
    End Sub

    <Fact>
    Public Sub NewerVersionOnlineIsDownloadedAndShutsDownZt()
        Dim msi = Guid.NewGuid().ToByteArray()
        Dim v = ZeroTouchPaymentService.modLocalSettings.GetZtVersion()
        ' A major version one above the running one counts as newer, whatever the minor parts are.
        Serve(New Version(v.Major + 1, 0, 0, 0).ToString(), msi)
        _updater.CheckForUpdate()
        ' Allows up to 15 seconds for the download and the shutdown request. The saved
        ' ZTSetup-New.msi must then match the served bytes exactly.
        Assert.True(_shutDown.Wait(15000))
        Assert.Equal(msi, IO.File.ReadAllBytes(IO.Path.Combine(_install, "ZTSetup-New.msi")))
    End Sub

    <Fact>
    Public Sub SameVersionOnlineDoesNothing()
        Serve(ZeroTouchPaymentService.modLocalSettings.GetZtVersion().ToString(), {1})
        _updater.CheckForUpdate()
        ' No shutdown within 3 seconds is taken as showing that a matching version starts nothing.
        Assert.False(_shutDown.Wait(3000))
        Assert.False(IO.File.Exists(IO.Path.Combine(_install, "ZTSetup-New.msi")))
    End Sub

    <Fact>
    Public Sub UnreachableDownloadServerIsReported()
        ' Port 1 on the loopback address cannot be reached. The GUID in the path makes the URI
        ' unique, so the log search finds only this test's entry.
        Dim uri = $"http://127.0.0.1:1/{Guid.NewGuid():N}/ZTVersion.txt"
        SetField("_ztVersionUri", New Uri(uri))
        _updater.CheckForUpdate()
        Dim log = ZeroTouchPaymentService.modLocalSettings.ErrorSender.LogFile
        Dim deadline = Now.AddSeconds(15)
        ' Polls for up to 15 seconds, because the failure is only logged once the download attempt
        ' finishes.
        Do Until (IO.File.Exists(log) AndAlso IO.File.ReadAllText(log).Contains(uri)) OrElse Now > deadline
            Threading.Thread.Sleep(100)
        Loop
        Assert.Contains("Updater - VersionCheck_DownloadStringCompleted", IO.File.ReadAllText(log))
        Assert.Contains(uri, IO.File.ReadAllText(log))
        Assert.False(_shutDown.IsSet)
    End Sub

    <Fact>
    Public Sub StartUpdaterCopiesAndStartsTheUpdaterWithBothInstallers()
        Dim master = IO.Path.Combine(_install, "ZeroTouch Service")
        IO.Directory.CreateDirectory(master)
        ' The relative path climbs from the test's output folder to the built updater. The copy
        ' goes into "ZeroTouch Service" under the install folder.
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/ZTUpdater1/bin/Debug/ZTUpdater1.exe"), IO.Path.Combine(master, "ZTUpdater1.exe"))
        _updater.StartUpdater()
        Dim record = IO.Path.Combine(_install, "ZTUpdater1.txt")
        Dim deadline = Now.AddSeconds(15)
        ' The record counts as complete once it ends with two line feeds; waiting for them avoids
        ' reading a file that is only half written.
        Do Until IO.File.Exists(record) AndAlso IO.File.ReadAllText(record).EndsWith(vbLf & vbLf) OrElse Now > deadline
            Threading.Thread.Sleep(100)
        Loop
        Assert.True(IO.File.Exists(IO.Path.Combine(_install, "ZTUpdater1.exe")))
        ' Splitting on line feeds gives the current installer path, the new installer path, and
        ' two empty strings from the trailing line feeds.
        Assert.Equal({IO.Path.Combine(_install, "ZTSetup.msi"), IO.Path.Combine(_install, "ZTSetup-New.msi"), "", ""}, IO.File.ReadAllText(record).Split({vbLf}, StringSplitOptions.None))
    End Sub

    ''' <summary>
    ''' Counts the lines in the time service's log, waiting until the count stays the same across
    ''' 500 ms before returning it.
    ''' </summary>
    Private Shared Function Resyncs() As Integer
        Dim log = IO.Path.Combine(Run, "timeservice.log")
        Dim count = Function() If(IO.File.Exists(log), IO.File.ReadAllLines(log).Length, 0)
        ' A service that another test started checks the clock at once in the background: let that finish.
        Dim n = count()
        Do
            Threading.Thread.Sleep(500)
            Dim m = count()
            If m = n Then Return n
            n = m
        Loop
    End Function

    <Fact>
    Public Sub ClockWithinAcceptableDiffAsksForNothing()
        ' A failed exchange with the time server is reported, not thrown: nothing may reach the error log.
        Dim before = Resyncs(), log = ZeroTouchPaymentService.ErrorSender.LogFile, length = Function() If(IO.File.Exists(log), New IO.FileInfo(log).Length, 0)
        Dim logged = length()
        ' The server is 120 seconds ahead and 5 minutes are allowed, so no resync should be asked
        ' for and nothing should be logged.
        TimeCheck.BackgroundCheck.CheckAndFix(TimeSpan.FromMinutes(5))
        Assert.Equal(before, Resyncs())
        Assert.Equal(logged, length())
    End Sub

    <Fact>
    Public Sub ClockBeyondAcceptableDiffAsksForOneResync()
        Dim before = Resyncs()
        ' The 120 seconds of difference exceed the 30 allowed, so exactly one resync should be
        ' asked for.
        TimeCheck.BackgroundCheck.CheckAndFix(TimeSpan.FromSeconds(30))
        Assert.Equal(before + 1, Resyncs())
    End Sub
End Class
