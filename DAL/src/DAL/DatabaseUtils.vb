Namespace DAL
    ''' <summary>
    ''' Thin wrappers over SqlClient. Each overload that takes no connection opens its own from
    ''' Properties.NormevoConnectionString and disposes it before returning.
    ''' </summary>
    Public Class DatabaseUtils
        ''' <summary>
        ''' Builds a command from sql, runs work on it, and commits only when work returns normally.
        ''' If work throws, Commit is never reached, and closing the connection rolls the open
        ''' transaction back.
        ''' </summary>
        Private Shared Function Run(Of TResult)(work As Func(Of SqlCommand, TResult), sql As String, timeout As Integer, useTransaction As Boolean) As TResult
            Using cn As New SqlConnection(Properties.NormevoConnectionString)
                cn.Open()
                Dim tran = If(useTransaction, cn.BeginTransaction(), Nothing)
                Using cmd As New SqlCommand(sql, cn, tran) With {.CommandTimeout = timeout}
                    Dim result = work(cmd)
                    ' When useTransaction is False, tran is Nothing and Commit is skipped.
                    tran?.Commit()
                    Return result
                End Using
            End Using
        End Function

        Public Shared Function ExecuteNonQuery(sql As String, timeout As Integer, useTransaction As Boolean) As Integer
            Return Run(Function(cmd) cmd.ExecuteNonQuery(), sql, timeout, useTransaction)
        End Function

        ''' <summary>
        ''' Runs on the caller's open connection and transaction. Nothing is committed or closed
        ''' here, so the caller owns both.
        ''' </summary>
        Public Shared Function ExecuteNonQuery(sql As String, connection As SqlConnection, tran As SqlTransaction, timeout As Integer) As Integer
            Using cmd As New SqlCommand(sql, connection, tran) With {.CommandTimeout = timeout}
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Shared Function GetDataTable(sql As String, connection As SqlConnection, tran As SqlTransaction, ParamArray parameters() As SqlParameter) As DataTable
            Using cmd As New SqlCommand(sql, connection, tran)
                cmd.Parameters.AddRange(parameters)
                Dim dt As New DataTable
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
                Return dt
            End Using
        End Function

        Public Shared Function GetDataTable(sql As String, ParamArray parameters() As SqlParameter) As DataTable
            Using cn As New SqlConnection(Properties.NormevoConnectionString)
                ' cn is passed unopened. SqlDataAdapter.Fill opens a closed connection for the
                ' fill and closes it again.
                Return GetDataTable(sql, cn, Nothing, parameters)
            End Using
        End Function

        Public Shared Function GetListOfGuid(sql As String, columnName As String) As List(Of Guid)
            ' A value that isn't a Guid becomes Guid.Empty, so the list always has one entry per
            ' row.
            Return GetDataTable(sql).Rows.Cast(Of DataRow).Select(Function(dr) Clean.CleanGuid(dr(columnName))).ToList()
        End Function

        Public Shared Function ExecuteScalarAsGuid(sql As String) As Guid
            ' ExecuteScalar gives Nothing when there are no rows, and a NULL column gives DBNull.
            ' Both come back as Guid.Empty.
            Return Clean.CleanGuid(Run(Function(cmd) cmd.ExecuteScalar(), sql, 30, False))
        End Function

        ''' <summary>
        ''' "Column IN ('id1','id2')", or "Column NOT IN (..)" when notIn is set. An empty list
        ''' matches no row for IN and every row for NOT IN.
        ''' </summary>
        Public Shared Function CreateWhereInClause(columnName As String, ids As IEnumerable(Of Guid), notIn As Boolean) As String
            ' An empty list can't be written as "IN ()", which SQL Server rejects, so a constant
            ' condition is returned instead.
            If Not ids.Any() Then Return If(notIn, "1 = 1", "1 = 0")
            ' Ids are written into the SQL text as quoted literals. For example, two ids give
            ' "PaymentID IN ('id1','id2')", one literal per id.
            Return $"{columnName} {If(notIn, "NOT IN", "IN")} ({String.Join(",", ids.Select(Function(id) $"'{id}'"))})"
        End Function
    End Class
End Namespace
