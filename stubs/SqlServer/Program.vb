' Stand-in for SQL Server (which cannot run here): speaks just enough TDS for System.Data.SqlClient under Mono and hands each statement to SQLite loaded with src/MyriadDatabaseCore6/MyriadDatabaseSchema.sql.
' This file starts the server and runs statements on SQLite; TdsSession.vb speaks TDS to one client.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    ''' <summary>The one in-memory SQLite database that every client shares. All use of it is under SyncLock Db.</summary>
    Friend Db As SqliteConnection

    ''' <summary>Arguments: PORT SCHEMA-FILE. Listens on 127.0.0.1:PORT until killed.</summary>
    Function Main(args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: dotnet SqlServer.dll PORT path/to/MyriadDatabaseSchema.sql")
            Return 2
        End If
        Db = New SqliteConnection("Data Source=:memory:")
        Db.Open()
        Using cmd = Db.CreateCommand()
            cmd.CommandText = File.ReadAllText(args(1))
            cmd.ExecuteNonQuery()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0), CultureInfo.InvariantCulture))
        listener.Start()
        Console.WriteLine($"SqlServer stand-in listening on 127.0.0.1:{args(0)}")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New TdsSession(client)
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ''' <summary>How a result column is sent: by the SQLite declared type (or, for expressions, the first value's type).</summary>
    Friend Enum ColKind
        Int
        DateTime
        Text
    End Enum

    Friend Function KindOf(declared As String) As ColKind
        Dim d = declared.ToLowerInvariant()
        If d.Contains("int") Then Return ColKind.Int
        If d.Contains("date") Then Return ColKind.DateTime
        Return ColKind.Text
    End Function

    ''' <summary>datetime values are kept in SQLite as this text, so that they compare correctly as text.</summary>
    Friend Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    ''' <summary>
    ''' Runs sql (one or more statements) with the parameters bound by name, and writes the result tokens
    ''' to w: per row-returning statement COLMETADATA, ROWs and a DONE (DONEINPROC for RPC) with MORE set.
    ''' Returns the rows affected (-1 if nothing was changed). Any exception is passed on to the caller,
    ''' which discards what was written and sends an ERROR token instead.
    ''' </summary>
    Friend Function Execute(w As TokenWriter, sql As String, params As List(Of KeyValuePair(Of String, Object)), rpc As Boolean) As Integer
        SyncLock Db
            Using cmd = Db.CreateCommand()
                cmd.CommandText = sql
                For Each p In params
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
                Using rdr = cmd.ExecuteReader()
                    Do
                        If rdr.FieldCount > 0 Then
                            Dim kinds(rdr.FieldCount - 1) As ColKind
                            For i = 0 To kinds.Length - 1
                                kinds(i) = KindOf(rdr.GetDataTypeName(i))
                            Next
                            w.ColMetadata(kinds, Enumerable.Range(0, kinds.Length).Select(Function(i) rdr.GetName(i)).ToArray())
                            Dim count As Long = 0
                            While rdr.Read()
                                w.Row(kinds, Enumerable.Range(0, kinds.Length).Select(Function(i) rdr.GetValue(i)).ToArray())
                                count += 1
                            End While
                            w.Done(If(rpc, TokenWriter.DoneInProc, TokenWriter.DoneToken), TokenWriter.DoneMore Or TokenWriter.DoneCount, &HC1, count)
                        End If
                    Loop While rdr.NextResult()
                    Return rdr.RecordsAffected
                End Using
            End Using
        End SyncLock
    End Function
End Module
