Namespace DAL.Models
    ''' <summary>
    ''' Names the table a model class is kept in, and its key column (a uniqueidentifier).
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class DbTableAttribute
        Inherits Attribute
        Public ReadOnly Property Table As String
        Public ReadOnly Property Key As String
        Public Sub New(table As String, key As String)
            Me.Table = table
            Me.Key = key
        End Sub
    End Class

    ''' <summary>
    ''' The one shared way to read, save, delete and clone a model row. Each public property of T whose
    ''' name is a column of T's table stands for that column. Where-clauses and order-bys that callers
    ''' pass in are used as they are. Nothing, an empty Guid (other than the key) and an unset Date are
    ''' stored as NULL and read back as such.
    ''' </summary>
    Public MustInherit Class Model(Of T As {Model(Of T), New})
        Private Shared ReadOnly Info As DbTableAttribute = GetType(T).GetCustomAttributes(GetType(DbTableAttribute), True).Cast(Of DbTableAttribute)().First()
        Private Shared ReadOnly KeyProperty As Reflection.PropertyInfo = GetType(T).GetProperty(Info.Key)
        Private Shared _columns As List(Of Reflection.PropertyInfo)
        Private Shared ReadOnly Cache As New Dictionary(Of String, Tuple(Of T, Date))

        Private Shared ReadOnly Property Columns As List(Of Reflection.PropertyInfo)
            Get
                If _columns Is Nothing Then
                    Dim names = DatabaseUtils.GetDataTable($"SELECT * FROM {Info.Table} WHERE 1 = 0").Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName.ToLower()).ToList()
                    _columns = GetType(T).GetProperties().Where(Function(p) p.CanWrite AndAlso p.GetIndexParameters().Length = 0 AndAlso names.Contains(p.Name.ToLower())).ToList()
                End If
                Return _columns
            End Get
        End Property

        Public Shared Function GetList(where As String, orderBy As String, ParamArray parameters() As SqlParameter) As List(Of T)
            Dim sql = $"SELECT * FROM {Info.Table}" &
                If(String.IsNullOrWhiteSpace(where), "", $" WHERE {where}") &
                If(String.IsNullOrWhiteSpace(orderBy), "", $" ORDER BY {orderBy}")
            Return DatabaseUtils.GetDataTable(sql, parameters).Rows.Cast(Of DataRow)().Select(AddressOf FromRow).ToList()
        End Function

        Public Shared Function GetOne(where As String, orderBy As String, ParamArray parameters() As SqlParameter) As T
            Return GetList(where, orderBy, parameters).FirstOrDefault()
        End Function

        Public Shared Function GetOneById(id As Guid) As T
            Return GetOne($"[{Info.Key}] = @id", Nothing, New SqlParameter("@id", id))
        End Function

        ''' <summary>
        ''' The row kept from an earlier call when it is younger than the given minutes, else read anew.
        ''' </summary>
        Protected Shared Function GetCached(key As String, minutes As Integer, load As Func(Of T)) As T
            SyncLock Cache
                Dim hit As Tuple(Of T, Date) = Nothing
                If Cache.TryGetValue(key, hit) AndAlso hit.Item2 > Now Then Return hit.Item1
                Dim item = load()
                If item IsNot Nothing Then Cache(key) = Tuple.Create(item, Now.AddMinutes(minutes))
                Return item
            End SyncLock
        End Function

        Public Shared Function FromRow(dr As DataRow) As T
            Dim m As New T
            For Each p In Columns.Where(Function(c) dr.Table.Columns.Contains(c.Name))
                Dim value = dr(p.Name)
                If IsDBNull(value) Then Continue For
                Dim target = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                p.SetValue(m, If(target Is GetType(Guid), Clean.CleanGuid(value), Convert.ChangeType(value, target)))
            Next
            Return m
        End Function

        ''' <summary>
        ''' Fills this instance from the row with the given key; throws when there is none.
        ''' </summary>
        Protected Sub Load(id As Guid)
            Dim found = GetOneById(id)
            If found Is Nothing Then Throw New Exception($"{Info.Table}: no row with {Info.Key} {id}")
            Columns.ForEach(Sub(p) p.SetValue(Me, p.GetValue(found)))
        End Sub

        Private Function Parameter(p As Reflection.PropertyInfo) As SqlParameter
            Dim value = p.GetValue(Me)
            If value Is Nothing OrElse (p IsNot KeyProperty AndAlso value.Equals(Guid.Empty)) OrElse value.Equals(Date.MinValue) Then value = DBNull.Value
            Return New SqlParameter("@" & p.Name, value)
        End Function

        ''' <summary>
        ''' Inserts the row, or updates it when its key is already there. An empty key gets a new Guid.
        ''' With throwErrors False a failure is traced and False returned instead of thrown.
        ''' </summary>
        Public Function Save(Optional throwErrors As Boolean = True) As Boolean
            Try
                If KeyProperty.GetValue(Me).Equals(Guid.Empty) Then KeyProperty.SetValue(Me, Guid.NewGuid())
                Using cn As New SqlConnection(Properties.NormevoConnectionString)
                    cn.Open()
                    Dim check As New SqlCommand($"SELECT COUNT(*) FROM {Info.Table} WHERE [{Info.Key}] = @{Info.Key}", cn)
                    check.Parameters.Add(Parameter(KeyProperty))
                    Dim exists = CInt(check.ExecuteScalar()) > 0
                    Dim sql = If(exists,
                        $"UPDATE {Info.Table} SET {String.Join(", ", Columns.Where(Function(c) c IsNot KeyProperty).Select(Function(c) $"[{c.Name}] = @{c.Name}"))} WHERE [{Info.Key}] = @{Info.Key}",
                        $"INSERT INTO {Info.Table} ({String.Join(", ", Columns.Select(Function(c) $"[{c.Name}]"))}) VALUES ({String.Join(", ", Columns.Select(Function(c) "@" & c.Name))})")
                    Using cmd As New SqlCommand(sql, cn)
                        cmd.Parameters.AddRange(Columns.Select(AddressOf Parameter).ToArray())
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                Return True
            Catch ex As Exception When Not throwErrors
                Trace.TraceError($"{Info.Table}.Save: {ex}")
                Return False
            End Try
        End Function

        Public Sub Delete()
            Using cn As New SqlConnection(Properties.NormevoConnectionString)
                cn.Open()
                Using cmd As New SqlCommand($"DELETE FROM {Info.Table} WHERE [{Info.Key}] = @{Info.Key}", cn)
                    cmd.Parameters.Add(Parameter(KeyProperty))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Public Function Clone() As T
            Return DirectCast(MemberwiseClone(), T)
        End Function
    End Class
End Namespace
