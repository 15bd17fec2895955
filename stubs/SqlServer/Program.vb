' Stand-in for SQL Server (a TDS endpoint that hands the SQL to PostgreSQL), written for this
' project's tests and local runs. Not a product: it speaks just enough TDS 7.4 for Mono's
' System.Data.SqlClient and lets PostgreSQL run every statement.
'
' Usage: dotnet SqlServer.dll <tdsPort> <postgresConnectionString> <schema.sql> [data.sql ...]
' Drops and creates the database "voucher" on that PostgreSQL server, runs compat.sql (next to
' this program) and then each file, prints "ready" and serves 127.0.0.1:<tdsPort> until killed.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Npgsql

Module Program
    ''' <summary>Connection string of the "voucher" database, used by every client session.</summary>
    Public VoucherConnString As String
    ''' <summary>Identifier spellings of the loaded .sql files: lower-case -> first spelling seen.</summary>
    Public SchemaNames As New Dictionary(Of String, String)

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: dotnet SqlServer.dll <tdsPort> <postgresConnectionString> <schema.sql> [data.sql ...]")
            Return 2
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        Try
            listener.Start()
            Using admin As New NpgsqlConnection(args(1))
                admin.Open()
                RunSql(admin, "DROP DATABASE IF EXISTS voucher WITH (FORCE)")
                RunSql(admin, "CREATE DATABASE voucher TEMPLATE template0 ENCODING 'UTF8' LC_COLLATE 'C' LC_CTYPE 'C'")
            End Using
            Dim csb As New NpgsqlConnectionStringBuilder(args(1)) With {.Database = "voucher"}
            VoucherConnString = csb.ConnectionString
            Using db As New NpgsqlConnection(VoucherConnString)
                db.Open()
                RunSql(db, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "compat.sql")))
                For Each f In args.Skip(2)
                    Dim text = File.ReadAllText(f)
                    Try
                        RunSql(db, text)
                    Catch ex As PostgresException
                        Throw New Exception(f & ": " & ex.Message, ex)
                    End Try
                    SqlText.AddNames(text, SchemaNames)
                Next
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer stand-in: " & ex.Message)
            Return 1
        End Try

        Console.WriteLine("ready")
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim t As New Thread(Sub() Call New Session(client).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    Private Sub RunSql(conn As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, conn)
            cmd.CommandTimeout = 0
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
