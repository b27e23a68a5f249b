Namespace ErrorReporter

    ''' <summary>
    ''' Reports errors and messages of a program to its log: the trace output and a log file named after the program,
    ''' in the folder of appSettings "ErrorLogFolder" (default the program's folder, else the temp folder).
    ''' </summary>
    Public Class ErrorReporter

        ''' <summary>
        ''' Appears in each log header and names the log file.
        ''' </summary>
        Private ReadOnly _appName As String
        ''' <summary>
        ''' Printed in each header line after the program name.
        ''' </summary>
        Private ReadOnly _version As String
        ''' <summary>
        ''' Shared by all instances, so reporters for different programs in one process also append
        ''' one at a time.
        ''' </summary>
        Private Shared ReadOnly _lock As New Object

        Public Sub New(appName As String, version As String)
            _appName = appName
            _version = version
        End Sub

        ''' <summary>Full path of the log file this reporter writes.</summary>
        Public ReadOnly Property LogFile As String
            Get
                Dim folder As String = ConfigurationManager.AppSettings("ErrorLogFolder")
                If String.IsNullOrEmpty(folder) Then folder = AppDomain.CurrentDomain.BaseDirectory
                ' For example, the program name "Accounts" gives Accounts.log in that folder.
                Return IO.Path.Combine(folder, _appName & ".log")
            End Get
        End Property

        Public Sub SendError(source As String, ex As Exception, Optional additionalInfo As String() = Nothing)
            ' A Nothing exception logs an empty text line. Otherwise ToString writes the type,
            ' message, stack trace and inner exceptions.
            Write("ERROR", source, If(ex Is Nothing, "", ex.ToString), additionalInfo)
        End Sub

        Public Sub SendMessage(source As String, message As String, Optional additionalInfo As String() = Nothing)
            Write("MESSAGE", source, message, additionalInfo)
        End Sub

        Private Sub Write(kind As String, source As String, text As String, additionalInfo As String())
            Dim sb As New Text.StringBuilder
            ' The header line holds the timestamp, ERROR or MESSAGE, the program name and version,
            ' then " - " and the source.
            sb.AppendLine(String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2} {3} - {4}", Now, kind, _appName, _version, source))
            sb.AppendLine(text)
            If additionalInfo IsNot Nothing Then
                For Each line As String In additionalInfo
                    sb.AppendLine(line)
                Next
            End If
            ' Trace output is written before the file, so the entry still reaches it when both
            ' file writes fail.
            Trace.WriteLine(sb.ToString)
            ' The lock orders appends only within this process.
            SyncLock _lock
                Try
                    IO.File.AppendAllText(LogFile, sb.ToString)
                Catch
                    IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath, _appName & ".log"), sb.ToString)
                End Try
            End SyncLock
        End Sub

        ''' <summary>The row's columns as "name: value" pairs (a deleted row shows its original values).</summary>
        Public Shared Function DataRowToString(row As DataRow) As String
            If row Is Nothing Then Return ""
            ' Reading the current values of a deleted row throws, so such a row is read at its
            ' Original version.
            Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
            Dim parts As New List(Of String)
            For Each col As DataColumn In row.Table.Columns
                ' A DBNull value prints as an empty string.
                parts.Add(col.ColumnName & ": " & row(col, version).ToString)
            Next
            Return String.Join(", ", parts)
        End Function

        ''' <summary>The parameters as "name = value" pairs.</summary>
        Public Shared Function ParamsListToString(parameters As SqlParameterCollection) As String
            Dim parts As New List(Of String)
            For Each p As SqlParameter In parameters
                ' An unset Value prints "Nothing", while DBNull prints as an empty string.
                parts.Add(p.ParameterName & " = " & If(p.Value Is Nothing, "Nothing", p.Value.ToString))
            Next
            Return String.Join(", ", parts)
        End Function

        ''' <summary>A command's text followed by its parameter values.</summary>
        Public Shared Function GetFullStringForDeleteCommand(cmd As SqlCommand) As String
            If cmd Is Nothing Then Return ""
            ' The command text and its parameter list are joined by " ; ".
            Return cmd.CommandText & " ; " & ParamsListToString(cmd.Parameters)
        End Function

        Public Shared Function DataRowViewToString(rowView As DataRowView) As String
            If rowView Is Nothing Then Return ""
            Dim parts As New List(Of String)
            For Each col As DataColumn In rowView.DataView.Table.Columns
                ' Values are read through the view row by column name, so they come from the
                ' version the view exposes rather than one chosen here as in DataRowToString.
                parts.Add(col.ColumnName & ": " & rowView(col.ColumnName).ToString)
            Next
            Return String.Join(", ", parts)
        End Function

    End Class

End Namespace
