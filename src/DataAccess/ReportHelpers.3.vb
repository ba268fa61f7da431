
Namespace DataAccess
    Partial Module ReportHelpers

        ''' <summary>
        ''' Builds an unopened connection and leaves disposal to the caller. It must be opened
        ''' before GetPrimaryKeyColumn, because ExecuteScalar needs an open connection.
        ''' </summary>
        Friend Function CreateConnection(ByVal server As Object, ByVal applicationName As Object, ByVal database As String, ByVal userName As String, ByVal password As String, ByVal connectTimeout As Integer, ByVal maxPoolSize As Integer, ByVal extra As String) As System.Data.SqlClient.SqlConnection
            ' The builder starts from the extra connection-string keys, so keys such as Encrypt
            ' survive. The settings below overwrite any server, database, credentials, timeout or
            ' pool size given in extra. An extra text that cannot be parsed throws
            ' ArgumentException here.
            Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder(extra)
            builder.DataSource = CStr(server)
            builder.ApplicationName = CStr(applicationName)
            builder.InitialCatalog = database
            builder.UserID = userName
            builder.Password = password
            builder.ConnectTimeout = connectTimeout
            builder.MaxPoolSize = maxPoolSize
            Return New System.Data.SqlClient.SqlConnection(builder.ConnectionString)
        End Function

        ''' <summary>
        ''' The primary key column of the table, or "" when it has none.
        ''' </summary>
        Friend Function GetPrimaryKeyColumn(ByVal connection As System.Data.SqlClient.SqlConnection, ByVal tableName As Object) As String
            ' The join returns one row per key column. ExecuteScalar keeps only the first row, so
            ' a composite key yields a single column name, and which one is not fixed because
            ' there is no ORDER BY.
            Using command As New System.Data.SqlClient.SqlCommand("SELECT k.COLUMN_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS t JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE k ON k.CONSTRAINT_NAME = t.CONSTRAINT_NAME AND k.TABLE_NAME = t.TABLE_NAME WHERE t.CONSTRAINT_TYPE = 'PRIMARY KEY' AND t.TABLE_NAME = @table", connection)
                command.Parameters.AddWithValue("@table", CStr(tableName))
                ' A table without a primary key gives no row, so ExecuteScalar returns Nothing,
                ' which ToSafeString turns into "".
                Return ListView4Act.General.ToSafeString(command.ExecuteScalar())
            End Using
        End Function

    End Module
End Namespace
