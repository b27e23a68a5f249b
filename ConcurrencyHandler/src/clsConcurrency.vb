Imports System.Text
Imports System.Data
Imports ErrorReporter.ErrorReporter
Imports ConcurrencyHandler.ModLocalSettings
Imports System.Data.SqlClient


''' <summary>
''' Resolves the conflicts reported through SqlDataAdapter RowUpdated events. The row, command and
''' count fields below are fields rather than locals so that every error report in the class can
''' include them, and Init does not clear them between calls.
''' </summary>
Public Class clsConcurrency
    ''' <summary>
    ''' -1 in a report means no fix command ran on this instance.
    ''' </summary>
    Private rowsAffected As Integer = -1

    Private DBrowString As String = ""
    Private originalrowString As String = ""
    Private commandString As String = ""
    Private memoryrowString As String = ""

    Private _conSldbString As String
    Private _conSldb As SqlClient.SqlConnection
    Private _eSender As ErrorReporter.ErrorReporter
    Private _dtDataTable As DataTable
    ''' <summary>
    ''' Every public entry point calls this first, so a new connection is created from the string
    ''' passed on each call.
    ''' </summary>
    Public Sub Init(conSldbString As String)
        _conSldbString = conSldbString
        _conSldb = New SqlClient.SqlConnection(conSldbString)
        _eSender = New ErrorReporter.ErrorReporter("ConcurrencyHandler", "")
    End Sub

    ''' <summary>
    ''' This handles the concurrency error that occurs when the row that you are trying to update 
    ''' has been updated since you fetched the original copy of the row in question.  
    ''' The current row in the database is compared with the original row in memory:
    '''     * Columns that were changed in the database but not by this update are taken over from the database.
    '''     * The update is then written on top of the row in the database.
    ''' If the row is missing from the database, it is re-inserted, except for the Patients and Arrivals tables.
    ''' </summary>
    Public Sub ConcurrencyUpdate(conSldbString As String,
                                 ByRef e As Data.SqlClient.SqlRowUpdatedEventArgs,
                                 VBForm As String,
                                 ds As DataSet,
                                 TableName As String,
                                 IDColumn As String,
                                 Optional IDColumn2 As String = "")

        Dim CommandText As String = ""
        Dim ParameterList As String = ""
        Dim cmdDbRow As String = "" 'For debugging

        Try
            Init(conSldbString)

            ' Captured before the merge loop below changes e.Row, so reports show the row exactly
            ' as it was submitted.
            memoryrowString = ErrorReporter.ErrorReporter.DataRowToString(e.Row)

            'Get the original row in memory for comparison purposes if needed
            Dim vieworiginal As New DataView(ds.Tables(TableName), String.Format("{0} = '{1}'", IDColumn, e.Row.Item(IDColumn)), "", DataViewRowState.ModifiedOriginal)
            ' ModifiedOriginal only yields the original version of rows in the Modified state, and
            ' the ID is compared as a quoted string literal.
            If vieworiginal.Count = 0 Then
                e.Status = UpdateStatus.Continue
                _eSender.SendMessage("ConcurrencyHandler - clsConcurrency - ConcurrencyUpdate 2", "The original row in the data set no longer exists for some reason, should not be possible.",
                           {"Row Attempted to submit : " & memoryrowString,
                            "Original row in memory : " & originalrowString,
                            "Database row : " & DBrowString,
                            "Command Issued to database to fix : " & CommandText,
                            "Parameters: " & ParameterList,
                            "Rows Affected by update command : " & rowsAffected.ToString})
            End If

            ' Takes the first match, so IDColumn is expected to be unique within the table.
            Dim dwOriginalrow As DataRowView = vieworiginal(0)
            originalrowString = ErrorReporter.ErrorReporter.DataRowViewToString(dwOriginalrow)

            'Get the current row in the database to compare the two rows to see if a full rollback is required
            'Build the select string based on the rows that HAVE changed (for rollback purposes) 
            'instead of the ones that haven't, since the select string above puts the values that have NOT changed from the original DB
            Dim selectstring As String = SelectCommandStringBuilder(e, TableName, True)

            'Add in the second unique key if we have one here
            Dim addedBit As String = ""
            ' The second key only narrows the select; it is not part of the update or insert built
            ' later.
            If IDColumn2.Length > 0 Then addedBit = String.Format(" AND {0}=@IDColumn2Value", IDColumn2)
            ' With nulls included, the select lists every column present in the database schema,
            ' including those that are null in memory.
            cmdDbRow = String.Format("SELECT {0} FROM {1} WHERE {2}=@IDColumnValue {3}", selectstring, TableName, IDColumn, addedBit)
            Dim da As New SqlDataAdapter(cmdDbRow, _conSldb)
            da.SelectCommand.Parameters.AddWithValue("@IDColumnValue", e.Row.Item(IDColumn))
            If IDColumn2.Length > 0 Then da.SelectCommand.Parameters.AddWithValue("@IDColumn2Value", e.Row.Item(IDColumn2))
            Dim dResponseTable As New DataTable
            ' Fill opens and closes the connection itself when it is closed.
            da.Fill(dResponseTable)

            ' Zero rows means no database row matches the key or keys, so the row was deleted in
            ' the database.
            If dResponseTable.Rows.Count > 0 Then
                Try
                    'assume the row is variable and roll them back
                    Dim dbRow As DataRow = dResponseTable.Rows(0)
                    Dim column As String

                    'Will create a string for debugging purposes
                    DBrowString = ErrorReporter.ErrorReporter.DataRowToString(dbRow)

                    'rollback the columns with data different from the database
                    For Each column In selectstring.Split(",") 'column name
                        ' SelectCommandStringBuilder puts a space before each name, so " A, B"
                        ' splits into " A" and " B".
                        column = column.Trim()
                        'Database doesn't have the same value as the memoryrow, leave it be
                        If dbRow(column).ToString <> dwOriginalrow(column).ToString Then
                            'A field change occurred in the database AND the update command does not match their value, therefore reject it
                            If dwOriginalrow(column).ToString = e.Row(column).ToString Then
                                'Force the new row value in memory (originally proposed command) to the value that existed before
                                e.Row(column) = dbRow(column)
                            Else
                            End If
                        End If
                    Next

                    ' The ID value is passed to a Guid parameter, so a non-Guid ID fails here and
                    ' is reported by the Catch below. Merge rule of the loop above: a database
                    ' change is adopted only when memory still holds the original value. For
                    ' example, with original 5 and database 7, memory 5 becomes 7, but memory 9
                    ' stays 9. Values are compared through ToString.
                    Dim objUpdateCommand As SqlCommand = UpdateCommandStringBuilder(e, TableName, IDColumn, e.Row(IDColumn))
                    objUpdateCommand.Connection = _conSldb

                    'logging tricks
                    RemoveNothingFromVarCharParameters(objUpdateCommand)
                    ' Saved before execution so that the Catch report shows the command that
                    ' failed.
                    CommandText = objUpdateCommand.CommandText
                    ParameterList = ParamsListToString(objUpdateCommand.Parameters)

                    ' Fill and FillSchema leave the connection closed, so it is opened here.
                    If _conSldb.State = ConnectionState.Closed Then _conSldb.Open()
                    rowsAffected = objUpdateCommand.ExecuteNonQuery()
                    ' Every path in this method sets Continue.
                    e.Status = UpdateStatus.Continue
                    If _conSldb.State = ConnectionState.Open Then _conSldb.Close()
                Catch ex As Exception
                    _eSender.SendError("ConcurrencyHandler - clsConcurrency - ConcurrencyUpdate 4", ex, {String.Format("VBForm: {0}", VBForm),
                                               String.Format("TableName: {0}", TableName),
                                               String.Format("IDColumn: {0}", IDColumn),
                                               String.Format("cmdDbRow: {0}", cmdDbRow),
                                               "Row Attempted to submit : " & memoryrowString,
                                               "Original row in memory : " & originalrowString,
                                               "Database row : " & DBrowString,
                                               "Command Issued to database to fix : " & CommandText,
                                               "Parameters: " & ParameterList,
                                               "Rows Affected by update command : " & rowsAffected.ToString,
                                               "Stack trace: " & Environment.StackTrace,
                                               "RowUpdatedEvent Error: " & SqlRowUpdatedEventArgsToString(e)})
                    e.Status = UpdateStatus.Continue
                End Try

            Else
                'The row to be updated is missing from the database.  In this case, we have a Delete command colliding with an Update command.
                'be sure that the row is not visiting Patients or Arrivals tables

                Try
                    'We only want to add new rows.  If the row is missing from the DB for some reason (probably a concurrency 
                    'delete command tried executing before this row showed up), either reject it or skip it
                    If TableName <> "Patients" And TableName <> "Arrivals" Then
                        'we've not visited this table, so there are no related rows.  We can safely reinsert this row or skip the update.
                        Dim cmd As New SqlCommand(commandString, _conSldb)
                        ' cmd starts with an empty text; the builder adds the @ParamN parameters
                        ' and sets CommandText.
                        Dim objInsertcommand As SqlCommand = InsertCommandStringBuilder(e, cmd, TableName)

                        'logging tricks
                        RemoveNothingFromVarCharParameters(objInsertcommand)
                        CommandText = objInsertcommand.CommandText
                        ParameterList = ParamsListToString(objInsertcommand.Parameters)

                        If _conSldb.State = ConnectionState.Closed Then _conSldb.Open()
                        rowsAffected = objInsertcommand.ExecuteNonQuery()
                        e.Status = UpdateStatus.Continue
                        ' Drops any table named DBRow from the caller's DataSet after a successful
                        ' re-insert.
                        If Not IsNothing(ds.Tables("DBRow")) Then ds.Tables.Remove("DBRow")

                        ' The next public call creates a new connection through Init.
                        _conSldb.Dispose()
                        _conSldb = Nothing
                    Else
                        ' Missing rows in these two tables are only reported, never re-inserted.
                        e.Status = UpdateStatus.Continue
                        _eSender.SendMessage("ConcurrencyHandler - clsConcurrency - ConcurrencyUpdate 0", "The original row in " & TableName & " no longer exists. Don't want to be re-inserting rows into this table.",
                                             {"Row Attempted to submit : " & memoryrowString,
                                              "Original row in memory : " & originalrowString,
                                              "Database row : " & DBrowString,
                                              "Command Issued to database to fix : " & CommandText,
                                              "Parameters: " & ParameterList,
                                              "Rows Affected by update command : " & rowsAffected.ToString})
                    End If

                Catch ex As Exception
                    'Big error since we've removed the original row therefore the row that is trying to be updated.  Ensure we don't proceed forward.
                    e.Status = UpdateStatus.Continue
                    _eSender.SendMessage("ConcurrencyHandler - clsConcurrency - ConcurrencyUpdate 1", "The original row in " & TableName & " no longer exists. Re-inserting the row has failed.",
                                         {"Row Attempted to submit : " & memoryrowString,
                                          "Original row in memory : " & originalrowString,
                                          "Database row : " & DBrowString,
                                          "Command Issued to database to fix : " & CommandText,
                                          "Parameters: " & ParameterList,
                                          "Rows Affected by update command : " & rowsAffected.ToString})
                End Try

            End If

        Catch ex As Exception
            _eSender.SendError("ConcurrencyHandler - clsConcurrency - ConcurrencyUpdate 3", ex, {String.Format("VBForm: {0}", VBForm),
                                             String.Format("TableName: {0}", TableName),
                                             String.Format("IDColumn: {0}", IDColumn),
                                             "Row Attempted to submit : " & memoryrowString,
                                             "Original row in memory : " & originalrowString,
                                             "Database row : " & DBrowString,
                                             "Command Issued to database to fix : " & CommandText,
                                             "Parameters: " & ParameterList,
                                             "Rows Affected by update command : " & rowsAffected.ToString})
            e.Status = UpdateStatus.Continue
        Finally
            If _conSldb IsNot Nothing AndAlso _conSldb.State = ConnectionState.Open Then _conSldb.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Reads e.Errors.Message, so e.Errors must be set.
    ''' </summary>
    Private Function SqlRowUpdatedEventArgsToString(e As SqlClient.SqlRowUpdatedEventArgs) As String

        Dim builder As New System.Text.StringBuilder()
        builder.AppendLine(String.Format("RowUpdatedEvent Error: {0}", e.Errors.Message))
        builder.AppendLine(String.Format("RowUpdatedEvent Records affected: {0}", e.RecordsAffected))

        Return builder.ToString()

    End Function

    ''' <summary>
    ''' SET lists only columns that are non-null in memory and exist in the database schema,
    ''' excluding Fingerprint, DocID and the ID column. Columns that are null in memory keep their
    ''' database value rather than being set to NULL.
    ''' </summary>
    Private Function UpdateCommandStringBuilder(e As Data.SqlClient.SqlRowUpdatedEventArgs,
                                                TableName As String,
                                                IDColumn As String,
                                                IDColumnContents As Guid) As SqlClient.SqlCommand
        Dim sb As New System.Text.StringBuilder
        Dim cmd As New SqlClient.SqlCommand

        InitColumnExists(TableName)

        sb.AppendFormat("UPDATE {0} SET", TableName)
        For i As Integer = 0 To e.Row.Table.Columns.Count - 1
            Dim name As String = e.Row.Table.Columns(i).ColumnName
            If (Not IsDBNull(e.Row(i)) And ColumnExists(name)) And
                    name <> "Fingerprint" And name <> "DocID" And name <> IDColumn Then

                Dim paramatername As String = "@" & name
                sb.AppendFormat(" {0}={1},", name, paramatername)

                'Add the value of the parameter
                Dim mytype As Type = e.Row.Item(i).GetType()
                If mytype Is GetType(Guid) Then
                    cmd.Parameters.Add(paramatername, SqlDbType.UniqueIdentifier).Value = e.Row(i)
                ElseIf mytype Is GetType(Decimal) Then
                    ' Decimal is sent as Float here, while the insert builder sends it as Decimal.
                    cmd.Parameters.Add(paramatername, SqlDbType.Float).Value = e.Row(i)
                ElseIf mytype Is GetType(Double) Then
                    ' SQL Server float cannot store NaN, so NaN is written as 0.
                    cmd.Parameters.Add(paramatername, SqlDbType.Float).Value = IIf(Double.IsNaN(e.Row(i)), 0, e.Row(i))
                ElseIf mytype Is GetType(Single) Then
                    cmd.Parameters.Add(paramatername, SqlDbType.Real).Value = IIf(Single.IsNaN(e.Row(i)), 0, e.Row(i))
                ElseIf mytype Is GetType(Integer) Then
                    cmd.Parameters.Add(paramatername, SqlDbType.Int).Value = e.Row(i)
                ElseIf mytype Is GetType(Boolean) Then
                    cmd.Parameters.Add(paramatername, SqlDbType.Bit).Value = e.Row(i)
                ElseIf mytype Is GetType(Date) Then
                    cmd.Parameters.Add(paramatername, SqlDbType.DateTime).Value = e.Row(i)
                Else
                    cmd.Parameters.AddWithValue(paramatername, e.Row(i))
                End If
            End If
        Next
        'Get rid of the last comma
        sb.Remove(sb.Length - 1, 1)

        ' Guid.ToString yields only hex digits and dashes, so the quoted literal is well-formed.
        ' For example: WHERE T.ID='1b4e28ba-2fa1-11d2-883f-0016d3cca427'.
        sb.AppendFormat(" WHERE {0}.{1}='{2}'", TableName, IDColumn, IDColumnContents)

        cmd.CommandText = sb.ToString()
        Return cmd
    End Function

    Private Function InsertCommandStringBuilder(e As Data.SqlClient.SqlRowUpdatedEventArgs,
                                                ByVal sqlcommand As SqlClient.SqlCommand,
                                                TableName As String) As SqlClient.SqlCommand
        Dim tmpStr As String = ""

        ' The schema is loaded here by the DataTable's own name, but SelectCommandStringBuilder
        ' reloads it by TableName. Both must give the same columns, or the column list and value
        ' list stop matching.
        InitColumnExists(e.Row.Table.TableName)

        'set the parameter part of the INSERT statement, constructing the string carefully so that we addition commas and
        'spaces where appropriate
        For i As Integer = 0 To e.Row.Table.Columns.Count - 1
            If Not IsDBNull(e.Row(i)) And ColumnExists(e.Row.Table.Columns(i).ColumnName) Then

                tmpStr = tmpStr.Insert(tmpStr.Length, " ")
                tmpStr = tmpStr.Insert(tmpStr.Length, "@Param" & CStr(i))
                tmpStr = tmpStr.Insert(tmpStr.Length, ",")

                'add the value of the parameter
                If e.Row(i).GetType Is GetType(Guid) Then
                    sqlcommand.Parameters.Add("@Param" & CStr(i), SqlDbType.UniqueIdentifier).Value = e.Row.Item(i)
                ElseIf e.Row(i).GetType Is GetType(Decimal) Then
                    sqlcommand.Parameters.Add("@Param" & CStr(i), SqlDbType.Decimal).Value = e.Row.Item(i)
                ElseIf e.Row(i).GetType Is GetType(Double) Then
                    sqlcommand.Parameters.Add("@Param" & CStr(i), SqlDbType.Float).Value = IIf(Double.IsNaN(e.Row.Item(i)), 0, e.Row.Item(i))
                ElseIf e.Row(i).GetType Is GetType(Integer) Then
                    sqlcommand.Parameters.Add("@Param" & CStr(i), SqlDbType.Int).Value = e.Row.Item(i)
                ElseIf e.Row(i).GetType Is GetType(Boolean) Then
                    sqlcommand.Parameters.Add("@Param" & CStr(i), SqlDbType.Bit).Value = e.Row.Item(i)
                ElseIf e.Row(i).GetType Is GetType(Date) Then
                    sqlcommand.Parameters.Add("@Param" & CStr(i), SqlDbType.DateTime).Value = e.Row.Item(i)
                ElseIf e.Row(i).GetType Is GetType(Single) Then
                    If Single.IsNaN(e.Row.Item(i)) Then
                        sqlcommand.Parameters.Add("@Param" & CStr(i), SqlDbType.Real).Value = 0
                    Else
                        sqlcommand.Parameters.Add("@Param" & CStr(i), SqlDbType.Real).Value = e.Row.Item(i)
                    End If
                Else
                    sqlcommand.Parameters.AddWithValue("@Param" & CStr(i), e.Row.Item(i))
                End If
            End If
        Next

        ' Must use includeNulls False so the column list matches the parameter filter above.
        Dim cmdColumns As String = SelectCommandStringBuilder(e, TableName)

        'get rid of extra comma after last value
        tmpStr = tmpStr.Substring(0, tmpStr.Length - 1)

        'generate the INSERT query
        tmpStr = "INSERT INTO " & TableName & " (" & cmdColumns & ") VALUES (" & tmpStr & ")"

        'set the static command string so that the error routine has a command string to print if there is an error
        sqlcommand.CommandText = tmpStr

        'return the insert command
        Return sqlcommand

    End Function

    ''' <summary>
    ''' Returns names as " A, B", each with a leading space. If no column qualifies, Remove on the
    ''' empty builder throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Function SelectCommandStringBuilder(e As Data.SqlClient.SqlRowUpdatedEventArgs, tableName As String, Optional includeNulls As Boolean = False) As String
        Dim row As System.Data.DataRow = e.Row
        Dim Table As System.Data.DataTable = e.Row.Table

        'This function creates the column list of a command string for the row

        Dim cmdColumns As New StringBuilder

        'get the column information
        InitColumnExists(tableName)

        'iterate through the columns
        For i As Integer = 0 To Table.Columns.Count - 1
            'we only will include columns where the current value is not null (DBNULL), unless nulls are requested
            If (Not IsDBNull(row(i)) Or IsDBNull(row(i)) And includeNulls) And ColumnExists(Table.Columns(i).ColumnName) Then
                'add each column name to the column list, seperated by commas
                cmdColumns.AppendFormat(" {0},", e.Row.Table.Columns(i).ColumnName)
            End If
        Next

        'remove the last comma and return value
        cmdColumns = cmdColumns.Remove(cmdColumns.Length - 1, 1)

        Return cmdColumns.ToString()
    End Function

    ''' <summary>
    ''' FillSchema with SchemaType.Source reads column metadata only, with no rows. It runs a
    ''' database query on every builder call and replaces the previous schema.
    ''' </summary>
    Private Sub InitColumnExists(tableName As String)
        'create the data table to hold the column info
        _dtDataTable = New DataTable

        'create the adapter - build the query to retrieve the schema
        Dim daSchema As New SqlClient.SqlDataAdapter("Select * from " & tableName, _conSldb)

        'fill the schema
        daSchema.FillSchema(_dtDataTable, SchemaType.Source)
    End Sub

    ''' <summary>
    ''' Reflects the schema from the most recent InitColumnExists call.
    ''' </summary>
    Private Function ColumnExists(colName As String) As Boolean
        Return _dtDataTable.Columns.Contains(colName)
    End Function

    ''' <summary>
    ''' Only parameters explicitly typed VarChar are touched; a Nothing value becomes an empty
    ''' string.
    ''' </summary>
    Public Sub RemoveNothingFromVarCharParameters(ByRef cmd As SqlCommand)
        'Remove any remaining 'Nothing' from SqlParaments of VarChar type
        Dim parameter As SqlClient.SqlParameter
        For Each parameter In cmd.Parameters
            If parameter.SqlDbType = SqlDbType.VarChar Then
                If parameter.Value Is Nothing Then parameter.Value = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fired if a delete command collides with a change made to the row in the database.  
    ''' If the row still exists in the database, it is deleted by its ID column(s).
    ''' Otherwise the update simply continues.
    ''' </summary>
    ''' <remarks>Intentionally handle all sql delete commands colliding missing row here regardless of database type</remarks>
    Public Sub ConcurrencyDelete(conSldbString As String,
                                 e As Data.SqlClient.SqlRowUpdatedEventArgs,
                                 VBForm As String,
                                 TableName As String,
                                 IDColumn As String,
                                 Optional IDColumn2 As String = "")

        Dim dbRow As SqlDataReader = Nothing 'Database table row that will be queried
        Dim builder As String = ""
        Dim cmdDelete As SqlCommand
        Dim cmdSelect As SqlCommand

        ' Called outside the Try, so a failure here goes back to the caller unreported.
        Init(conSldbString)

        'Assuming that the backend table will always have a primary key to identify the specific incoming row

        If IDColumn2.Length > 0 Then builder = " AND " & IDColumn2 & " = @p2"

        ' Expects e.Command's first parameter to be the IDColumn value and its second to be the
        ' IDColumn2 value, both Guids.
        cmdDelete = New SqlCommand("DELETE FROM " & TableName & " WHERE " & IDColumn & " = @p1" & builder, _conSldb)
        cmdSelect = New SqlCommand("SELECT * FROM " & TableName & " WHERE " & IDColumn & " = @p1" & builder, _conSldb)

        Dim cmdString As String = GetFullStringForDeleteCommand(e.Command)

        Try
            cmdDelete.Parameters.Add("@p1", SqlDbType.UniqueIdentifier).Value = e.Command.Parameters(0).Value
            cmdSelect.Parameters.Add("@p1", SqlDbType.UniqueIdentifier).Value = e.Command.Parameters(0).Value

            If IDColumn2.Length > 0 Then
                cmdDelete.Parameters.Add("@p2", SqlDbType.UniqueIdentifier).Value = e.Command.Parameters(1).Value
                cmdSelect.Parameters.Add("@p2", SqlDbType.UniqueIdentifier).Value = e.Command.Parameters(1).Value
            End If

            If _conSldb.State = ConnectionState.Closed Then _conSldb.Open()
            RemoveNothingFromVarCharParameters(cmdSelect)
            ' The reader must be closed before cmdDelete runs on the same connection, because a
            ' connection without MARS allows only one open reader.
            dbRow = cmdSelect.ExecuteReader()

            ' No row means the database already deleted it, so there is nothing left to remove.
            If dbRow.HasRows Then
                'Get the data from the first row into the datareader
                dbRow.Read()

                'Will create a string for debugging purposes
                Dim DBRowColumnsString As String = ""
                Dim DBRowValuesString As String = ""
                For columncount As Integer = 0 To dbRow.FieldCount - 1
                    DBRowColumnsString &= dbRow.GetName(columncount) & ";"
                    If dbRow.IsDBNull(columncount) Then
                        DBRowValuesString &= " ;"
                    Else
                        DBRowValuesString &= dbRow.GetValue(columncount).ToString & ";"
                    End If
                Next
                ' Column names on one line, then values on the next, with nulls shown as a space.
                ' For example: "A;B" then "1; ;".
                DBrowString = DBRowColumnsString.Remove(DBRowColumnsString.Length - 1, 1) & vbCrLf & DBRowValuesString

                dbRow.Close()

                RemoveNothingFromVarCharParameters(cmdDelete)

                ' Don't re-insert the row in this case.
                rowsAffected = cmdDelete.ExecuteNonQuery()
                e.Status = UpdateStatus.Continue

                If _conSldb.State = ConnectionState.Open Then _conSldb.Close()
            Else
                e.Status = UpdateStatus.Continue
            End If

        Catch ex As Exception
            ' On failure e.Status is left as the adapter set it.
            _eSender.SendError("ConcurrencyHandler - clsConcurrency - ConcurrencyDelete", ex,
                         {"Original concurrency delete command  : " & cmdString,
                          "Database row : " & DBrowString,
                          "Command Issued to database to fix : " & cmdDelete.CommandText,
                          "Rows Affected by update command : " & rowsAffected.ToString})
        Finally
            'ENG-1446
            'Close the datareader explicitly; with 'using' the reader/cmdselect kept
            'awaiting a response from the SQL database
            If dbRow IsNot Nothing Then
                ' Closed here as well, because an exception can leave the reader open.
                If Not dbRow.IsClosed Then dbRow.Close()
            End If

            ' The commands are disposed and the connection closed; the connection object stays on the field.
            cmdDelete.Dispose()
            cmdSelect.Dispose()
            If _conSldb.State = ConnectionState.Open Then _conSldb.Close()
        End Try

    End Sub

    ''' <summary>
    ''' If the concurrency type is not handled within any code, this fires to report the issue
    ''' </summary>
    Public Sub Unhandled(conSldbString As String,
                         e As Data.SqlClient.SqlRowUpdatedEventArgs,
                         VBForm As String,
                         ConcurrencyType As String,
                         ds As DataSet,
                         TableName As String,
                         IDColumn As String)

        Dim builder As New StringBuilder

        Try
            Init(conSldbString)

            ' This local hides the field, so the field keeps its earlier value.
            Dim memoryrowString As String = ""
            memoryrowString = ErrorReporter.ErrorReporter.DataRowToString(e.Row)

            'Get the original row in memory for comparison purposes if needed
            Dim vieworiginal As New DataView(ds.Tables(TableName), IDColumn & " = '" & e.Row.Item(IDColumn).ToString & "'", IDColumn, DataViewRowState.ModifiedOriginal)

            'create a data row so as we scan though the data view, we can show what is different
            Dim dropdwOriginalrow() As DataRowView = vieworiginal.FindRows(e.Row.Item(IDColumn))
            ' With no match, originalrowString keeps whatever an earlier call left in the field.
            If dropdwOriginalrow.Length > 0 Then
                Dim dwOriginalrow As DataRowView = dropdwOriginalrow(0)
                originalrowString = ErrorReporter.ErrorReporter.DataRowViewToString(dwOriginalrow)
            End If

            builder.AppendLine(String.Format("Source form: {0}", VBForm))
            builder.AppendLine(String.Format("Concurrency Type: {0}", ConcurrencyType))
            builder.AppendLine(String.Format("SQL Table: {0}", TableName))
            builder.AppendLine(String.Format("Row Attempted to submit: {0}", memoryrowString))
            builder.AppendLine(String.Format("Original row in memory: {0}", originalrowString))

            ' A null e.Errors throws here, and the failure is then reported by the Catch.
            _eSender.SendMessage("ConcurrencyHandler - Unhandled 1", e.Errors.Message, {builder.ToString})

        Catch ex As Exception
            _eSender.SendError("ConcurrencyHandler - Unhandled 2", ex, {builder.ToString})
        End Try

    End Sub

End Class
