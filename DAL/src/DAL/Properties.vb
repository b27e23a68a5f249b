Namespace DAL
    ''' <summary>
    ''' The database connection of the running program. The connection string is the "Sldb" entry of
    ''' the program's configuration.
    ''' </summary>
    Public Class Properties
        Public Shared Property NormevoConnectionString As String = ConfigurationManager.ConnectionStrings("Sldb")?.ConnectionString
        Public Shared Property CurrentUserId As Guid
    End Class

    Public Class SqlUsers
        Public Enum SlApps
            ZeroTouchPaymentService
        End Enum
    End Class

    Public Class Connection
        Public Shared Property UserConnectionString As String

        ''' <summary>
        ''' Builds the connection string of the given program from the configuration and opens it
        ''' once, so an unreachable database throws here.
        ''' </summary>
        Public Shared Sub InitializeUserConnection(app As SqlUsers.SlApps, pooling As Boolean)
            Dim builder As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("Sldb").ConnectionString) With {
                .ApplicationName = app.ToString(),
                .Pooling = pooling
            }
            Using cn As New SqlConnection(builder.ConnectionString)
                cn.Open()
            End Using
            UserConnectionString = builder.ConnectionString
            Properties.NormevoConnectionString = UserConnectionString
        End Sub
    End Class
End Namespace
