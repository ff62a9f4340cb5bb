' Stand-in for SQL Server: starts the TDS server that hands the SQL on to SQLite.

''' <summary>
''' Arguments: port, SQLite database file, the login and password that clients must give, then SQL
''' files run into the file before listening when it is new (schema first, then data). Listens on
''' 127.0.0.1 and serves each client connection on its own thread until the client closes it.
''' </summary>
Module Program

    ''' <summary>Statements run one at a time, whatever connection sends them.</summary>
    Public ReadOnly DbLock As New Object

    Function Main(ByVal args As String()) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("usage: SqlServer.exe PORT DATABASE_FILE LOGIN PASSWORD [SQL_FILE ...]")
            Return 2
        End If
        Dim connectionString As String = "Data Source=" & args(1)

        If Not File.Exists(args(1)) Then
            Using db As New SqliteConnection(connectionString)
                db.Open()
                For i As Integer = 4 To args.Length - 1
                    Using cmd As New SqliteCommand(File.ReadAllText(args(i)), db)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End If

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client, connectionString, args(2), args(3)))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function

    Private Sub Serve(ByVal client As TcpClient, ByVal connectionString As String, ByVal login As String, ByVal password As String)
        Try
            Using client
                Using db As New SqliteConnection(connectionString)
                    db.Open()
                    Call New TdsSession(client.GetStream(), db, login, password).Run()
                End Using
            End Using
        Catch ex As IOException
            ' the client went away
        End Try
    End Sub

End Module
