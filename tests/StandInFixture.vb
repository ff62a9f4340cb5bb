''' <summary>
''' Starts the SQL Server stand-in from stubs/ on a port of its own and a fresh database made from
''' the schema and data.sql, and puts the host's config where the library looks for it.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    ''' <summary>
    ''' Dispose deletes this file, so a config that existed here beforehand does not survive a
    ''' fixture's lifetime.
    ''' </summary>
    Public Shared ReadOnly ConfigFile As String = Path.Combine(Application.StartupPath, "privivo.exe.config")
    Public ReadOnly Port As Integer = FreePort()
    Public Const Login As String = "scheduler", Password As String = "test-password"
    ''' <summary>
    ''' Each fixture gets its own uniquely named database file, so data written by one fixture is
    ''' never seen by another.
    ''' </summary>
    Public ReadOnly Database As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
    Private ReadOnly _server As Process

    Public Sub New()
        Dim folder As String = Path.GetDirectoryName(New Uri(GetType(StandInFixture).Assembly.CodeBase).LocalPath)
        ' The server receives, in this order, its executable path, port, database file, login,
        ' password, schema script and data script, with paths quoted.
        Dim args As String = String.Format("""{0}"" {1} ""{2}"" {3} {4} ""{5}"" ""{6}""", Path.Combine(folder, "SqlServer.exe"), _
                                           Port, Database, Login, Password, Path.Combine(folder, "schema.sql"), Path.Combine(folder, "data.sql"))
        ' Starting without the shell makes the Process refer to the launched program itself, which
        ' Dispose later kills.
        _server = Process.Start(New ProcessStartInfo("mono", args) With {.UseShellExecute = False})
        ' The loop polls up to 100 times, 100 ms apart, and stops at the first accepted
        ' connection.
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Exit For
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        WriteConfig(Port)
    End Sub

    Public Shared Sub WriteConfig(ByVal serverPort As Integer)
        ' The server address takes the form "host,port", and the credentials are the same
        ' constants passed to the server.
        File.WriteAllText(ConfigFile, "<configuration><appSettings><add key=""dbserver"" value=""127.0.0.1," & _
                          serverPort & """ /><add key=""dbuser"" value=""" & Login & """ /><add key=""dbpassword"" value=""" & _
                          Password & """ /></appSettings></configuration>")
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the operating system assign an unused port; the listener is stopped so the
        ' server can bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>One value read straight from the stand-in's SQLite file.</summary>
    Public Function Query(ByVal sql As String) As Object
        ' This reads the SQLite file directly rather than going through the server, returning the
        ' first column of the first row, or Nothing when there are no rows.
        Using db As New SqliteConnection("Data Source=" & Database), cmd As New SqliteCommand(sql, db)
            db.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before its database file is deleted.
        _server.Kill()
        File.Delete(Database)
        File.Delete(ConfigFile)
    End Sub

End Class
