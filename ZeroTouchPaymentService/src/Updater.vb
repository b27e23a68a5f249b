Option Explicit On
Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Polls a version text file, downloads a newer MSI beside the install, and raises ShutDownZt once
''' it is saved. StartUpdater runs a copied updater program with both MSI paths.
''' </summary>
Public Class Updater
  Public Event ShutDownZt()
  Private ReadOnly _slInstallPath As String = Path.Combine(My.Computer.FileSystem.SpecialDirectories.ProgramFiles, "Ixmenex")
  Private Const ZtLocalNameNew As String = "ZTSetup-New.msi"
  Private Const ZtLocalName As String = "ZTSetup.msi"
  Private Const ZtUpdaterName As String = "ZTUpdater1.exe"
  Private Const CheckIntervalHours As Single = 4.0F
  Private ReadOnly _ztVersionUri As New Uri(If(ConfigurationManager.AppSettings("ZTVersionURI"), "https://downloads.example/install/ZTVersion.txt"))
  Private ReadOnly _ztUpdateUri As New Uri(If(ConfigurationManager.AppSettings("ZTUpdateURI"), "https://downloads.example/install/ZTSetup.msi"))
  Private WithEvents DownloadWc As New WebClient()
  Private WithEvents VersionCheckWc As New WebClient()
  Private ReadOnly oTimer As Timer
  Private _downloading As Boolean = False

  Public Sub New()
    Dim tmrCallback As New TimerCallback(AddressOf CheckForUpdate)
    ' 4 hours is 4*60*60*1000 = 14,400,000 ms, used as both due time and period. Unless the public
    ' CheckForUpdate is called, the first check happens four hours after construction.
    oTimer = New Timer(tmrCallback, Nothing, CInt(CheckIntervalHours * 60 * 60 * 1000), CInt(CheckIntervalHours * 60 * 60 * 1000))
    Net.ServicePointManager.Expect100Continue = True
    ' These settings are process-wide and make both WebClients use TLS 1.2.
    Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
  End Sub

  Public Sub CheckForUpdate()
    CheckForUpdate(Nothing)
  End Sub

  Private Sub CheckForUpdate(state As Object)
    ' A WebClient cannot run two operations at once, so a check is skipped while either client is
    ' still working.
    If DownloadWc.IsBusy OrElse VersionCheckWc.IsBusy Then Return
    VersionCheckWc.DownloadStringAsync(_ztVersionUri)
  End Sub

  Private Sub VersionCheck_DownloadStringCompleted(sender As Object, e As DownloadStringCompletedEventArgs) Handles VersionCheckWc.DownloadStringCompleted
    If e.Cancelled Then Return
    If e.Error IsNot Nothing Then
      ' An unresolved host name, typically no network, is dropped silently. Any other error is
      ' reported together with the version URI.
      If e.Error.Message.Contains("The remote name could not be resolved") Then Return
      modLocalSettings.ErrorSender.SendError("Updater - VersionCheck_DownloadStringCompleted", e.Error, {$"ZTVersionURI: {_ztVersionUri}"})
      Return
    End If
    Try
      ' The downloaded text must parse as a Version. Malformed text throws and is reported below.
      Dim onlineVersion = New Version(e.Result)
      Dim ztVersion = GetZtVersion()
      ' The download starts only when the online version is greater than the installed one;
      ' otherwise nothing happens.
      If Not DAL.FileUtils.VersionGreater(onlineVersion, ztVersion) Then Return
      DownloadUpdate()
    Catch ex As Exception
      modLocalSettings.ErrorSender.SendError("Updater - VersionCheck_DownloadStringCompleted", ex, Nothing)
    End Try
  End Sub

  Private Sub DownloadUpdate()
    ' The flag is set before the async call and, on success, never cleared, so only one download
    ' happens per instance.
    If _downloading OrElse DownloadWc.IsBusy Then Return
    _downloading = True
    Try
      Dim ztNewPath = Path.Combine(_slInstallPath, ZtLocalNameNew)
      ' Any leftover file is deleted first so the download writes a fresh copy.
      If IO.File.Exists(ztNewPath) Then IO.File.Delete(ztNewPath)
      DownloadWc.DownloadFileAsync(_ztUpdateUri, ztNewPath)
    Catch ex As Exception
      modLocalSettings.ErrorSender.SendError("Updater - DownloadUpdate - DownloadFileAsync", ex, Nothing)
      ' Clearing the flag on failure lets a later timer check try again.
      _downloading = False
    End Try
  End Sub

  Private Sub DownloadWc_DownloadFileCompleted(sender As Object, e As ComponentModel.AsyncCompletedEventArgs) Handles DownloadWc.DownloadFileCompleted
    If e.Cancelled Then Return
    If e.Error IsNot Nothing Then
      modLocalSettings.ErrorSender.SendError("Updater - DownloadWc_DownloadFileCompleted", e.Error, Nothing)
      _downloading = False
      Return
    End If
    ' Subscribers are told the new MSI is in place.
    RaiseEvent ShutDownZt()
  End Sub

  Public Sub StartUpdater()
    ' The updater program is kept in the service subfolder and copied to the install root before
    ' it is run, replacing any earlier copy.
    Dim ztUpdaterMasterPath = Path.Combine(_slInstallPath, "ZeroTouch Service", ZtUpdaterName)
    Dim ztUpdaterPath = Path.Combine(_slInstallPath, ZtUpdaterName)
    Try
      If IO.File.Exists(ztUpdaterPath) Then IO.File.Delete(ztUpdaterPath)
      IO.File.Copy(ztUpdaterMasterPath, ztUpdaterPath)
      ' Both paths are wrapped in quotes so spaces under Program Files survive. The updater gets
      ' the old MSI path first and the new one second.
      Dim oldMsi = """" & Path.Combine(_slInstallPath, ZtLocalName) & """"
      Dim newMsi = """" & Path.Combine(_slInstallPath, ZtLocalNameNew) & """"
      Dim sb As New Text.StringBuilder
      sb.Append(oldMsi)
      sb.Append(" " & newMsi)
      Dim upd As New Process()
      With upd.StartInfo
        .FileName = ztUpdaterPath
        .CreateNoWindow = True
        .UseShellExecute = True
        .Arguments = sb.ToString
      End With
      upd.Start()
    Catch ex As Exception
      ' Failures are reported and not rethrown, so no updater starts and the service keeps
      ' running.
      modLocalSettings.ErrorSender.SendError("Updater - InstallUpdate", ex, Nothing)
    End Try
  End Sub
End Class
