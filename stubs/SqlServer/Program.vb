' Stand-in for SQL Server: a minimal TDS 7.4 server that hands statements on to PostgreSQL. Not the real product.
' Program.vb: builds the petc database from a SQL Server schema file, then listens for TDS clients.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Npgsql

Module Program
    Public PgConnString As String

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: dotnet SqlServer.dll <schema.sql>")
            Return 2
        End If
        Dim baseCs As String = Environment.GetEnvironmentVariable("PETC_PG")
        If String.IsNullOrEmpty(baseCs) Then baseCs = "Host=127.0.0.1;Username=postgres;Password=postgres"

        Dim admin As New NpgsqlConnectionStringBuilder(baseCs)
        admin.Database = "postgres"
        admin.Pooling = False
        Using c As New NpgsqlConnection(admin.ConnectionString)
            c.Open()
            ' Each start drops and recreates petc, so no data outlives a restart, unlike a SQL
            ' Server database.
            Exec(c, "DROP DATABASE IF EXISTS petc WITH (FORCE)")
            Exec(c, "CREATE DATABASE petc")
        End Using

        Dim b As New NpgsqlConnectionStringBuilder(baseCs)
        b.Database = "petc"
        PgConnString = b.ConnectionString
        Using c As New NpgsqlConnection(PgConnString)
            c.Open()
            Exec(c, "SET DateStyle = 'ISO, MDY'")
            For Each stmt As String In Translate.Prepare(File.ReadAllText(args(0)), Nothing, True)
                If Translate.IsIgnorable(stmt, True) Then Continue For
                Try
                    Exec(c, stmt)
                Catch ex As Exception
                    Console.Error.WriteLine("schema error: " & ex.Message & " in: " & stmt)
                End Try
            Next
        End Using

        Dim port As Integer = 1433
        Dim p As String = Environment.GetEnvironmentVariable("PETC_TDS_PORT")
        If Not String.IsNullOrEmpty(p) Then port = CInt(p)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening")
        Console.Out.Flush()
        Dim spid As Integer = 51
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client, spid)
            spid += 1
            If spid > 30000 Then spid = 51
            Dim t As New Thread(AddressOf session.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Function

    Sub Exec(c As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, c)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
