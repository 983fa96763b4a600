Namespace POSMySQL.POSControl
    'Opens the connections of the page from the database settings of Web.config
    Public Class CDBUtil
        Public Function EstablishConnection() As MySqlConnection
            ' Server and database come from the DBServer and DBName settings; the overload reads
            ' port, user and password.
            Return EstablishConnection(WebConfigurationManager.AppSettings("DBServer"), WebConfigurationManager.AppSettings("DBName"))
        End Function

        Public Function EstablishConnection(ByVal ip As String, ByVal databaseName As String) As MySqlConnection
            Dim builder As New MySqlConnectionStringBuilder
            builder.Server = ip
            builder.Port = CUInt(WebConfigurationManager.AppSettings("DBPort"))
            builder.Database = databaseName
            builder.UserID = WebConfigurationManager.AppSettings("DBUser")
            builder.Password = WebConfigurationManager.AppSettings("DBPassword")
            ' utf8mb4 lets the connection carry any Unicode text, such as the Thai labels.
            builder.CharacterSet = "utf8mb4"
            Dim cnn As New MySqlConnection(builder.ConnectionString)
            ' The connection is returned open and nothing here closes it, so the caller must close
            ' or dispose it.
            cnn.Open()
            Return cnn
        End Function

        'Runs a query with its parameters (name, value, name, value ...) and returns its rows
        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray parameters() As Object) As DataTable
            Dim cmd As New MySqlCommand(sql, cnn)
            ' Steps over name, value pairs: ("@a", 1, "@b", 2) binds @a and @b. An odd trailing
            ' name is ignored, and no arguments bind nothing. Fill opens a closed connection and
            ' closes it again, and leaves an open one open.
            For i As Integer = 0 To parameters.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(parameters(i)), parameters(i + 1))
            Next
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function
    End Class
End Namespace
