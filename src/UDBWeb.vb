Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports Newtonsoft.Json
Imports System.Text

''' <summary>
''' Wraps every database operation the application needs as an HTTP POST to a remote web API,
''' instead of opening a database connection itself. The one-argument SetConnectionString sets the
''' base address, and Connected must run first because it fetches the token that every later request
''' sends as its Authorization header. Each query method serializes a payload object (a security
''' code, the SQL or procedure name, and an optional parameter dictionary) to JSON, posts it to
''' "/UDBW/&lt;action&gt;" and turns the response text into the return value. Table results arrive
''' as JSON text wrapped inside a JSON string, so they are unwrapped and then parsed into a
''' DataTable. The transaction methods post control actions only and track the acknowledged state in
''' a shared flag. On a caught error a method shows a message box and returns its type's default
''' value instead of throwing.
''' </summary>
Friend Class UDBWeb
    ''' <summary>
    ''' Set from an Integer by SetDBType: 0 means SQLServer and 1 means Oracle9i.
    ''' </summary>
    Private Shared DBType As DatabaseType
    ''' <summary>
    ''' Built only by the four-argument SetConnectionString; the HTTP methods build their URLs from
    ''' URL_API, not from this string.
    ''' </summary>
    Private Shared strConn As String
    Private Shared connSql As SqlConnection
    Private Shared transSql As SqlTransaction
    Private Shared cmdSql As SqlCommand
    Private Shared connOra As OracleConnection
    Private Shared transOra As OracleTransaction
    Private Shared cmdOra As OracleCommand
    ''' <summary>
    ''' Base address for all requests; each method appends "/UDBW/" plus an action name, and the
    ''' one-argument SetConnectionString replaces it.
    ''' </summary>
    Private Shared URL_API As String = "https://api.school-data.example/"
    ''' <summary>
    ''' Holds the raw response body of the login request; every method except Connected puts it
    ''' unchanged into the Authorization header, so Connected has to succeed before any of them.
    ''' </summary>
    Private Shared token As String = ""
    'End Variable
    Private Shared bTransaction As Boolean = False
    ''' <summary>
    ''' Stored in a Byte, so SetDBType can only map the Integers 0 to 255 onto it; a larger value
    ''' fails the conversion.
    ''' </summary>
    Enum DatabaseType As Byte
        SQLServer = 0
        Oracle9i
    End Enum
    ''' <summary>
    ''' Concatenates the four values into a semicolon-separated connection string with no quoting,
    ''' so a value that contains a semicolon splits into an extra key.
    ''' </summary>
    Public Shared Sub SetConnectionString(ByVal HostName As String, ByVal DataBaseName As String, ByVal UserName As String, ByVal Password As String)
        strConn = "Data Source=" & HostName & "; initial catalog=" & DataBaseName & "; User ID=" & UserName & ";PWD=" & Password
    End Sub
    ''' <summary>
    ''' This overload, unlike the four-argument one, sets the API base address and leaves strConn as
    ''' it is.
    ''' </summary>
    Public Shared Sub SetConnectionString(ByVal ConnectString As String)
        URL_API = ConnectString
    End Sub
    ''' <summary>
    ''' Converted implicitly to the Byte-based enum; 1 selects Oracle9i and any other value from 2
    ''' to 255 is stored even though no member names it.
    ''' </summary>
    Public Shared Sub SetDBType(ByVal Type As Integer)
        DBType = Type
    End Sub
    ''' <summary>
    ''' Returns True only when the login POST completes without an exception; the response content
    ''' itself is not checked before it is stored as the token.
    ''' </summary>
    Public Shared Function Connected() As Boolean
        Try 'Kiểm tra Servername, từ client gửi yêu cầu login và lấy ra chuỗi token
            Dim _client As New System.Net.WebClient
            ' Built inside the outer Try but outside the inner one, so a malformed base address
            ' returns False without showing any message.
            Dim postUrl As New Uri(URL_API + "/UDBW/LoginToken")
            Dim _sc As New EvreNiaData
            Try
                _client.Headers("content-type") = "application/json"
                _sc.code_security = "<code-security>"
                _sc.UserName = "<user-name>"
                _sc.UserPassword = "<password>"
                Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
                Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
                ' Decoded with the WebClient's default Encoding rather than UTF-8, and kept
                ' exactly as received, including any quotes or whitespace the server returns.
                token = _client.Encoding.GetString(exResp)
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The declared return type is Integer, so the response text is converted to a number as it is
    ''' returned; if the server sends text that cannot convert, the exception is raised inside the
    ''' Try and handled by the same Catch.
    ''' </summary>
    Public Shared Function Execute(ByVal strSQL As String) As Integer
        'Chỉ sử dụng cho dạng INSERT, UPDATE, DELETE...
        'Không phục vụ cho trả ra dataset
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/Execute")
        Dim _sc As New EvreNiaData
        Try
            _client.Headers("content-type") = "application/json"
            ' Headers.Add is called on a fresh WebClient for each request, so the token is never
            ' sent twice.
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = strSQL
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            ' When the Catch runs, execution falls through to End Function and the caller receives
            ' 0.
            Return _client.Encoding.GetString(exResp)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The param value is late-bound: any object that exposes ParameterName and Value works, for
    ''' example a SqlParameter.
    ''' </summary>
    Public Shared Function Execute(ByVal strSQL As String, ByVal param As Object) As Integer
        'Chỉ sử dụng cho dạng INSERT, UPDATE, DELETE... kèm tham số
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/Execute")
        Dim _sc As New EvreNiaData
        Dim _p As New Dictionary(Of String, Object)
        ' This runs before the Try, so passing Nothing raises a NullReferenceException to the
        ' caller instead of showing a message box.
        _p.Add(param.ParameterName, param.Value)
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = strSQL
            ' A single parameter goes into the payload's param field, while the array overloads
            ' fill paramlist, so the server receives exactly one of the two.
            _sc.param = _p
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            Return _client.Encoding.GetString(exResp)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Every array element must expose ParameterName and Value; an empty array sends an empty
    ''' paramlist.
    ''' </summary>
    Public Shared Function Execute(ByVal strSQL As String, ByVal param() As Object) As Integer
        'Chỉ sử dụng cho dạng INSERT, UPDATE, DELETE... kèm tham số
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/Execute")
        Dim _sc As New EvreNiaData
        Dim pl As New Dictionary(Of String, Object)
        ' Two elements with the same ParameterName make Dictionary.Add throw an ArgumentException
        ' here, outside the Try, so the exception reaches the caller. For example, @id and @ID are
        ' treated as different keys because the dictionary uses the default case-sensitive
        ' comparer.
        For i As Integer = 0 To param.Length - 1
            pl.Add(param(i).ParameterName, param(i).Value)
        Next
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = strSQL
            _sc.paramlist = pl
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            Return _client.Encoding.GetString(exResp)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing when any step fails, including a response that does not unwrap to table
    ''' JSON, so callers must check for Nothing before using Rows.
    ''' </summary>
    Public Shared Function SelectTable(ByVal strSQL As String) As DataTable
        'Chỉ sử dụng trả ra dạng bảng (datatable)
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/SelectTable")
        Dim _sc As New EvreNiaData
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = strSQL
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            ' Switches to UTF-8 before decoding so that non-ASCII text in the table data survives;
            ' the plain Execute methods skip this step.
            _client.Encoding = Encoding.UTF8
            Dim jsonResp As String = _client.Encoding.GetString(exResp)
            ' The response body is a JSON string literal whose content is itself JSON. For
            ' example, the body "[{\"A\":1}]" unwraps to [{"A":1}], which the next step turns into
            ' a table with column A and one row.
            Dim DataSql = JsonConvert.DeserializeObject(Of String)(jsonResp)
            Dim settings As New JsonSerializerSettings
            settings.NullValueHandling = NullValueHandling.Ignore
            ' With NullValueHandling.Ignore, null cells in the JSON are skipped rather than
            ' assigned, so those cells stay empty in the table.
            Dim tb As DataTable = JsonConvert.DeserializeObject(Of DataTable)(DataSql, settings)

            'neu Table tb co 1 row và row do la -100 thì không query table này
            If tb.Rows.Count = 1 Then
                ' A one-row result whose first cell reads -100 is a no-data marker: deleting the
                ' row and calling AcceptChanges returns an empty table that still has its columns,
                ' so callers can bind it without seeing the marker row.
                If tb.Rows(0).Item(0).ToString = "-100" Then
                    tb.Rows(0).Delete()
                    tb.AcceptChanges()
                End If
            End If
            Return tb
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Has the same request shape as the single-parameter Execute, but the response goes through
    ''' the table unwrapping and -100 marker handling.
    ''' </summary>
    Public Shared Function SelectTable(ByVal strSQL As String, ByVal param As Object) As DataTable
        'Chỉ sử dụng trả ra dạng bảng (datatable)
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/SelectTable")
        Dim _sc As New EvreNiaData
        Dim _p As New Dictionary(Of String, Object)
        ' A failure here, such as a null param or an object without ParameterName, is raised to
        ' the caller because the Try starts on the next line.
        _p.Add(param.ParameterName, param.Value)
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = strSQL
            _sc.param = _p
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            _client.Encoding = Encoding.UTF8
            Dim jsonResp As String = _client.Encoding.GetString(exResp)
            Dim DataSql = JsonConvert.DeserializeObject(Of String)(jsonResp)
            Dim settings As New JsonSerializerSettings
            settings.NullValueHandling = NullValueHandling.Ignore
            Dim tb As DataTable = JsonConvert.DeserializeObject(Of DataTable)(DataSql, settings)

            'neu Table tb co 1 row và row do la -100 thì không query table này
            If tb.Rows.Count = 1 Then
                If tb.Rows(0).Item(0).ToString = "-100" Then
                    tb.Rows(0).Delete()
                    tb.AcceptChanges()
                End If
            End If
            Return tb
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The array elements become the paramlist field; as in the other array overloads, a duplicate
    ''' name or a null array is raised to the caller before any request is sent.
    ''' </summary>
    Public Shared Function SelectTable(ByVal strSQL As String, ByVal param() As Object) As DataTable
        'Chỉ sử dụng trả ra dạng bảng (datatable)
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/SelectTable")
        Dim _sc As New EvreNiaData
        Dim pl As New Dictionary(Of String, Object)
        ' Parameters are added in array order, but the server receives them as named keys of a
        ' JSON object.
        For i As Integer = 0 To param.Length - 1
            pl.Add(param(i).ParameterName, param(i).Value)
        Next
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = strSQL
            _sc.paramlist = pl
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            _client.Encoding = Encoding.UTF8
            Dim jsonResp As String = _client.Encoding.GetString(exResp)
            Dim DataSql = JsonConvert.DeserializeObject(Of String)(jsonResp)
            Dim settings As New JsonSerializerSettings
            settings.NullValueHandling = NullValueHandling.Ignore
            Dim tb As DataTable = JsonConvert.DeserializeObject(Of DataTable)(DataSql, settings)

            'neu Table tb co 1 row và row do la -100 thì không query table này
            If tb.Rows.Count = 1 Then
                If tb.Rows(0).Item(0).ToString = "-100" Then
                    tb.Rows(0).Delete()
                    tb.AcceptChanges()
                End If
            End If
            Return tb
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns the decoded response text as a String typed As Object, not a typed value, so callers
    ''' convert it themselves; a caught failure returns Nothing.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal strSQL As String) As Object
        'Chỉ sử dụng trả ra giá trị
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/ExecuteScalar")
        Dim _sc As New EvreNiaData
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = strSQL
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            ' Setting UTF-8 here gives the same decoding as SelectTable for any text value the
            ' server returns.
            _client.Encoding = Encoding.UTF8
            Return _client.Encoding.GetString(exResp)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sends one named parameter in the param field; the result is the raw response text, and it is
    ''' not unwrapped from JSON.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal strSQL As String, ByVal param As Object) As Object
        'Chỉ sử dụng trả ra giá trị
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/ExecuteScalar")
        Dim _sc As New EvreNiaData
        Dim _p As New Dictionary(Of String, Object)
        _p.Add(param.ParameterName, param.Value)
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = strSQL
            _sc.param = _p
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            _client.Encoding = Encoding.UTF8
            Return _client.Encoding.GetString(exResp)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' A multi-parameter scalar query; only an exception thrown inside the Try is turned into a
    ''' message box and a Nothing result.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal strSQL As String, ByVal param() As Object) As Object
        'Chỉ sử dụng trả ra giá trị
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/ExecuteScalar")
        Dim _sc As New EvreNiaData
        Dim pl As New Dictionary(Of String, Object)
        For i As Integer = 0 To param.Length - 1
            pl.Add(param(i).ParameterName, param(i).Value)
        Next
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = strSQL
            _sc.paramlist = pl
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            _client.Encoding = Encoding.UTF8
            Return _client.Encoding.GetString(exResp)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Posts to its own ExecuteNonQuery action but builds the same payload as Execute; it returns
    ''' the undecoded-to-number response text As Object instead of converting it to Integer.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal strSQL As String) As Object
        'Chỉ sử dụng trả ra giá trị
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/ExecuteNonQuery")
        Dim _sc As New EvreNiaData
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = strSQL
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            ' Decoded with the WebClient's default Encoding, unlike ExecuteScalar, which switches
            ' to UTF-8 first.
            Return _client.Encoding.GetString(exResp)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The procedure name travels in the same strSQL field used for SQL text; the action path is
    ''' the only thing that tells the two kinds of request apart.
    ''' </summary>
    Public Shared Function ExecuteSP(ByVal storedProcedure As String) As Integer
        'Chỉ sử dụng trả ra giá trị là số
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/ExecuteSP")
        Dim _sc As New EvreNiaData
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = storedProcedure
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            ' The text is converted to Integer on return, so a non-numeric response from the
            ' procedure call ends in the Catch and the method returns 0.
            Return _client.Encoding.GetString(exResp)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sends one named procedure parameter in the param field, with the same conversion and failure
    ''' behaviour as the parameterless overload.
    ''' </summary>
    Public Shared Function ExecuteSP(ByVal storedProcedure As String, ByVal param As Object) As Integer
        'Thực thi SP với tham số
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/ExecuteSP")
        Dim _sc As New EvreNiaData()
        Dim _p As New Dictionary(Of String, Object)
        _p.Add(param.ParameterName, param.Value)
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = storedProcedure
            _sc.param = _p
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            Return _client.Encoding.GetString(exResp)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The array elements go into paramlist; a duplicate ParameterName throws before the request,
    ''' outside the Try.
    ''' </summary>
    Public Shared Function ExecuteSP(ByVal storedProcedure As String, ByVal param() As Object) As Integer
        'Thực thi SP với tham số
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/ExecuteSP")
        Dim _sc As New EvreNiaData()
        Dim pl As New Dictionary(Of String, Object)
        For i As Integer = 0 To param.Length - 1
            pl.Add(param(i).ParameterName, param(i).Value)
        Next
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = storedProcedure
            _sc.paramlist = pl
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            Return _client.Encoding.GetString(exResp)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Unlike SelectTable, these settings are also applied while unwrapping the outer string, and
    ''' members or default values that do not match are ignored instead of failing the parse.
    ''' </summary>
    Public Shared Function SelectTableSP(ByVal storedProcedure As String) As DataTable
        'Chỉ sử dụng trả ra table
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/SelectTableSP")
        Dim _sc As New EvreNiaData()
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = storedProcedure
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            _client.Encoding = Encoding.UTF8
            Dim jsonResp As String = _client.Encoding.GetString(exResp)
            Dim settings As New JsonSerializerSettings
            settings.NullValueHandling = NullValueHandling.Ignore
            ' MissingMemberHandling.Ignore lets JSON properties without a matching target pass
            ' without an error.
            settings.MissingMemberHandling = MissingMemberHandling.Ignore
            settings.DefaultValueHandling = DefaultValueHandling.Ignore
            ' The same two-stage unwrap as SelectTable: first the string literal, then the table
            ' JSON it contains.
            Dim DataSql = JsonConvert.DeserializeObject(Of String)(jsonResp, settings)
            Dim tb As DataTable = JsonConvert.DeserializeObject(Of DataTable)(DataSql, settings)
            'neu Table tb co 1 row và row do la -100 thì không query table này
            If tb.Rows.Count = 1 Then
                If tb.Rows(0).Item(0).ToString = "-100" Then
                    tb.Rows(0).Delete()
                    tb.AcceptChanges()
                End If
            End If
            Return tb
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Empties the result by a different rule than the parameterless overload: the marker is a
    ''' column name, not the -100 value.
    ''' </summary>
    Public Shared Function SelectTableSP(ByVal storedProcedure As String, ByVal param As Object) As DataTable
        'Chỉ sử dụng trả ra table với trường hợp SP có tham số
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/SelectTableSP")
        Dim _sc As New EvreNiaData()
        Dim _p As New Dictionary(Of String, Object)
        _p.Add(param.ParameterName, param.Value)
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = storedProcedure
            _sc.param = _p
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            _client.Encoding = Encoding.UTF8
            Dim jsonResp As String = _client.Encoding.GetString(exResp)
            Dim settings As New JsonSerializerSettings
            settings.NullValueHandling = NullValueHandling.Ignore
            settings.MissingMemberHandling = MissingMemberHandling.Ignore
            settings.DefaultValueHandling = DefaultValueHandling.Ignore
            Dim DataSql = JsonConvert.DeserializeObject(Of String)(jsonResp, settings)
            Dim tb As DataTable = JsonConvert.DeserializeObject(Of DataTable)(DataSql, settings)
            'neu Table tb co 1 row và row do la xoadulieu thì khong query - Có thể do Json tự convert dữ liệu sai kiểu
            If tb.Rows.Count = 1 AndAlso tb.Columns.Contains("XoaDuLieu") Then
                tb.Rows(0).Delete()
                tb.AcceptChanges()
            End If
            Return tb
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same XoaDuLieu column rule as the single-parameter overload, with the parameters
    ''' taken from an array.
    ''' </summary>
    Public Shared Function SelectTableSP(ByVal storedProcedure As String, ByVal param() As Object) As DataTable
        'Chỉ sử dụng trả ra table với trường hợp SP có tham số
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/SelectTableSP")
        Dim _sc As New EvreNiaData()
        Dim pl As New Dictionary(Of String, Object)
        For i As Integer = 0 To param.Length - 1
            pl.Add(param(i).ParameterName, param(i).Value)
        Next
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            _sc.strSQL = storedProcedure
            _sc.paramlist = pl
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            Dim exResp() As Byte = _client.UploadData(postUrl, "post", data)
            _client.Encoding = Encoding.UTF8
            Dim jsonResp As String = _client.Encoding.GetString(exResp)
            Dim settings As New JsonSerializerSettings
            settings.NullValueHandling = NullValueHandling.Ignore
            settings.MissingMemberHandling = MissingMemberHandling.Ignore
            settings.DefaultValueHandling = DefaultValueHandling.Ignore
            Dim DataSql = JsonConvert.DeserializeObject(Of String)(jsonResp, settings)
            Dim tb As DataTable = JsonConvert.DeserializeObject(Of DataTable)(DataSql, settings)
            'neu Table tb co 1 row và row do la xoadulieu thì khong query - Có thể do Json tự convert dữ liệu sai kiểu
            If tb.Rows.Count = 1 AndAlso tb.Columns.Contains("XoaDuLieu") Then
                ' Delete followed by AcceptChanges removes the row for good, so Rows.Count becomes
                ' 0 and the table holds no row in the Deleted state.
                tb.Rows(0).Delete()
                tb.AcceptChanges()
            End If
            Return tb
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The flag changes only when the server accepts the request; if the POST fails, InTransaction
    ''' keeps its previous value.
    ''' </summary>
    Public Shared Sub BeginTransaction()
        If PostTransaction("BeginTransaction") Then bTransaction = True
    End Sub
    ''' <summary>
    ''' Clears the flag only after an acknowledged commit, so a failed commit still reports an open
    ''' transaction.
    ''' </summary>
    Public Shared Sub Commit()
        If PostTransaction("Commit") Then bTransaction = False
    End Sub
    ''' <summary>
    ''' Like Commit, clears the flag only when the POST succeeds.
    ''' </summary>
    Public Shared Sub RollBack()
        If PostTransaction("RollBack") Then bTransaction = False
    End Sub
    ''' <summary>
    ''' The name becomes the last segment of the path, so only BeginTransaction, Commit and RollBack
    ''' are passed in by the methods above.
    ''' </summary>
    Private Shared Function PostTransaction(ByVal name As String) As Boolean
        'Gửi BeginTransaction, Commit hoặc RollBack kèm token; True khi API nhận
        Dim _client As New System.Net.WebClient
        Dim postUrl As New Uri(URL_API + "/UDBW/" + name)
        Dim _sc As New EvreNiaData
        Try
            _client.Headers("content-type") = "application/json"
            _client.Headers.Add("Authorization", token)
            _sc.code_security = "<code-security>"
            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(_sc, Newtonsoft.Json.Formatting.Indented))
            ' The response body is discarded, so success means only that UploadData returned
            ' without throwing; WebClient raises a WebException for an error status.
            _client.UploadData(postUrl, "post", data)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Reached only after the Catch has shown its message, so callers get False and keep their
        ' current transaction flag.
        Return False
    End Function
    ''' <summary>
    ''' Reports the last state the server acknowledged, as tracked by BeginTransaction, Commit and
    ''' RollBack; it does not query the server.
    ''' </summary>
    Public Shared ReadOnly Property InTransaction() As Boolean
        Get
            Return bTransaction
        End Get

    End Property
End Class
