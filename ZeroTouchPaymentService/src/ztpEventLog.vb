''' <summary>
''' The service's own log: a file in the folder of appSettings "LogFolder" (the program's folder when
''' unset), echoed to the console, and the Windows event log where there is one.
''' </summary>
Public Module ztpEventLog
    Private ReadOnly FileLock As New Object

    Public Sub LogAndReportException(source As String, ex As Exception, additionalInfo() As String)
        WriteToFileLog(source, ex, additionalInfo)
        ErrorSender?.SendError(source, ex, additionalInfo)
    End Sub

    Public Sub WriteToFileLog(source As String, ex As Exception, Optional additionalInfo() As String = Nothing)
        WriteToFileLog(source, {ex.ToString()}.Concat(If(additionalInfo, {})).ToArray())
    End Sub

    Public Sub WriteToFileLog(source As String, lines() As String)
        Dim text = $"{Now:yyyy-MM-dd HH:mm:ss} {source}{vbCrLf}{String.Join(vbCrLf, If(lines, {}))}{vbCrLf}"
        Console.Write(text)
        SyncLock FileLock
            IO.File.AppendAllText(LogFile(), text)
        End SyncLock
    End Sub

    Public Sub WriteToEventAndFileLogs(source As String, ex As Exception)
        WriteToFileLog(source, ex)
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            EventLog.WriteEntry("ZeroTouchService", $"{source}: {ex}", EventLogEntryType.Error)
        End If
    End Sub

    Public Function LogFile() As String
        Dim folder = If(ConfigurationManager.AppSettings("LogFolder"), AppDomain.CurrentDomain.BaseDirectory)
        IO.Directory.CreateDirectory(folder)
        Return IO.Path.Combine(folder, "ZTPService.log")
    End Function
End Module
