''' <summary>
''' Module-level shared settings: a debug flag, an error reporter and a connection string.
''' </summary>
Module ModLocalSettings
    Public Debug As Boolean = False               'Debug mode
    Public ErrorSender As ErrorReporter.ErrorReporter
    Public conSLDBConnectionString As String

End Module
