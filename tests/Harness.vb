' Shared test harness, linked into every part's test project: paths, the stand-ins' addresses, databases and runs.

Public Module Harness

    ''' <summary>The repository root (the folder that holds BackEnd.sln).</summary>
    Public Function Root() As String
        Dim d As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until IO.File.Exists(IO.Path.Combine(d.FullName, "BackEnd.sln"))
            d = d.Parent
        Loop
        Return d.FullName
    End Function

    ''' <summary>Where the stand-ins keep what they were sent (.run/mail, .run/services, ...).</summary>
    Public Function RunDir(name As String) As String
        Return IO.Path.Combine(Root(), ".run", name)
    End Function

    ''' <summary>The built program of a part, e.g. Exe("001_RentaFen", "RentaFen").</summary>
    Public Function Exe(part As String, name As String) As String
        Return IO.Path.Combine(Root(), part, "src", "bin", "Debug", "net48", name & ".exe")
    End Function

    ''' <summary>A database name not used before: the SQL stand-in creates it from db/schema.sql on first use.</summary>
    Public Function NewDb(prefix As String) As String
        Return prefix & "_" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Public Function ConnStr(db As String) As String
        Return "Server=127.0.0.1,14330;DataBase=" & db & ";User ID=sa;Password=x"
    End Function

    Public Sub Exec(db As String, sql As String)
        Using cn As New SqlClient.SqlConnection(ConnStr(db))
            cn.Open()
            Using cmd As New SqlClient.SqlCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Table(db As String, sql As String) As DataTable
        Dim dt As New DataTable
        Using da As New SqlClient.SqlDataAdapter(sql, ConnStr(db))
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Function Scalar(db As String, sql As String) As Object
        Dim dt = Table(db, sql)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>The mails the SMTP stand-in kept whose text holds the given string (each test marks its own).</summary>
    Public Function Mails(containing As String) As List(Of String)
        Dim dir = RunDir("mail")
        If Not IO.Directory.Exists(dir) Then Return New List(Of String)
        Return IO.Directory.GetFiles(dir, "*.eml").Select(Function(f) IO.File.ReadAllText(f)).Where(Function(t) t.Contains(containing)).ToList()
    End Function

    ''' <summary>Starts a system tray (Debian's trayer) on the tests' display, as the users' desktops have one; the caller stops it.</summary>
    Public Function Tray() As Process
        Dim p = Process.Start(New ProcessStartInfo("trayer") With {.UseShellExecute = False})
        Threading.Thread.Sleep(2000)
        Return p
    End Function

    ''' <summary>Runs a program under Mono as start.sh does and returns its exit code; a run past the limit is killed and fails.</summary>
    Public Function Run(exePath As String, args As String, Optional timeoutMs As Integer = 120000) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & exePath & """ " & args)
        psi.UseShellExecute = False
        psi.WorkingDirectory = IO.Path.GetDirectoryName(exePath)
        Using p = Process.Start(psi)
            If Not p.WaitForExit(timeoutMs) Then
                p.Kill()
                Throw New TimeoutException(IO.Path.GetFileName(exePath) & " " & args & " did not end")
            End If
            Return p.ExitCode
        End Using
    End Function

End Module
