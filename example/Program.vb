' A caller's part: point at the API, sign in, write two rows with parameters and read them back.
' Run: mono example/bin/Debug/net48/Example.exe http://127.0.0.1:5080/
Module Program
    Sub Main(args As String())
        UDBWeb.SetConnectionString(args(0))
        If Not UDBWeb.Connected() Then Return
        UDBWeb.Execute("DROP TABLE IF EXISTS example_pupil")
        UDBWeb.Execute("CREATE TABLE example_pupil (id INT PRIMARY KEY, name VARCHAR(50))")
        UDBWeb.Execute("INSERT INTO example_pupil VALUES (@id, @name)", {New SqlParameter("@id", 1), New SqlParameter("@name", "An")})
        UDBWeb.Execute("INSERT INTO example_pupil VALUES (@id, @name)", {New SqlParameter("@id", 2), New SqlParameter("@name", "Bình")})
        For Each row As DataRow In UDBWeb.SelectTable("SELECT id, name FROM example_pupil ORDER BY id").Rows
            Console.WriteLine(row("id") & " " & row("name"))
        Next
        Console.WriteLine("count: " & UDBWeb.ExecuteScalar("SELECT COUNT(*) FROM example_pupil"))
    End Sub
End Module
