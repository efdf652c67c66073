' Stand-in for the UDBW server, the web database API that src/UDBWeb.vb calls: outside code that is
' not here. It serves the UDBW endpoints and hands their SQL to a MariaDB. Its sign-in is not rebuilt:
' LoginToken gives a new token for any login it is sent, and later calls need one of those tokens.
' Settings: listening address (first argument or UDBW_URL) and MariaDB connection string (second
' argument or UDBW_DB), both on this machine by default.
Module Program
    Private ReadOnly Tokens As New HashSet(Of String)
    Private ReadOnly Transactions As New Dictionary(Of String, MySqlTransaction)
    Private ConnectionString As String

    Sub Main(args As String())
        Dim prefix = If(args.Length > 0, args(0), If(Environment.GetEnvironmentVariable("UDBW_URL"), "http://127.0.0.1:5080/"))
        ConnectionString = If(args.Length > 1, args(1), If(Environment.GetEnvironmentVariable("UDBW_DB"),
            "Server=127.0.0.1;Database=udbw;User ID=udbw;Password=udbw"))
        Dim listener As New HttpListener
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("UDBW stand-in listening on " & prefix)
        Do
            Dim context = listener.GetContext()
            Dim status = 200
            Dim answer As String
            Try
                answer = Serve(context.Request, status)
            Catch ex As Exception
                status = 500
                answer = ex.Message
                Console.WriteLine(context.Request.Url.AbsolutePath & ": " & ex.Message)
            End Try
            Dim bytes = Text.Encoding.UTF8.GetBytes(answer)
            context.Response.StatusCode = status
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    ' Answers one call: {URL}/UDBW/{name}, also as //UDBW/{name}.
    Private Function Serve(request As HttpListenerRequest, ByRef status As Integer) As String
        Dim path = request.Url.AbsolutePath
        Dim name = path.Substring(path.LastIndexOf("/"c) + 1)
        If path.TrimStart("/"c) <> "UDBW/" & name Then status = 404 : Return "not found"
        Dim body As JObject
        Using reader As New IO.StreamReader(request.InputStream, Text.Encoding.UTF8)
            body = JObject.Parse(reader.ReadToEnd())
        End Using
        If name = "LoginToken" Then
            Dim newToken = Guid.NewGuid().ToString("N")
            Tokens.Add(newToken)
            Return newToken
        End If
        Dim token = request.Headers("Authorization")
        If token Is Nothing OrElse Not Tokens.Contains(token) Then status = 401 : Return "unknown token"
        Dim transaction As MySqlTransaction = Nothing
        Transactions.TryGetValue(token, transaction)
        Select Case name
            Case "BeginTransaction"
                Dim opened As New MySqlConnection(ConnectionString)
                opened.Open()
                Transactions(token) = opened.BeginTransaction()
                Return ""
            Case "Commit", "RollBack"
                Transactions.Remove(token)
                Using transaction.Connection
                    If name = "Commit" Then transaction.Commit() Else transaction.Rollback()
                End Using
                Return ""
            Case "Execute", "ExecuteNonQuery", "ExecuteSP", "ExecuteScalar", "SelectTable", "SelectTableSP"
                Dim connection = If(transaction?.Connection, New MySqlConnection(ConnectionString))
                Try
                    If transaction Is Nothing Then connection.Open()
                    Return Run(name, body, New MySqlCommand(CStr(body("strSQL")), connection, transaction))
                Finally
                    If transaction Is Nothing Then connection.Dispose()
                End Try
        End Select
        status = 404
        Return "not found"
    End Function

    ' Runs strSQL, a stored procedure's name for the *SP calls, with every entry of param and paramlist.
    Private Function Run(name As String, body As JObject, command As MySqlCommand) As String
        If name.EndsWith("SP") Then command.CommandType = CommandType.StoredProcedure
        For Each key In {"param", "paramlist"}
            Dim values = TryCast(body(key), JObject)
            If values Is Nothing Then Continue For
            For Each p In values.Properties()
                command.Parameters.AddWithValue(p.Name, CType(p.Value, JValue).Value)
            Next
        Next
        Select Case name
            Case "ExecuteScalar"
                Return Convert.ToString(command.ExecuteScalar(), CultureInfo.InvariantCulture)
            Case "SelectTable", "SelectTableSP"
                Dim table As New DataTable
                Using reader = command.ExecuteReader()
                    table.Load(reader)
                End Using
                Return JsonConvert.SerializeObject(JsonConvert.SerializeObject(table))
        End Select
        Return command.ExecuteNonQuery().ToString(CultureInfo.InvariantCulture)
    End Function
End Module
