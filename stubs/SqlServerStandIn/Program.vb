' A stand-in for Microsoft SQL Server, for running the service where SQL Server can't be had.
' It speaks enough of the TDS protocol for System.Data.SqlClient and hands storing and querying to
' SQLite: one database file per database in a data folder. It runs only the T-SQL that the
' project's scripts and code use.
'
' Usage: SqlServerStandIn PORT DATA_FOLDER [DATABASE=SCRIPT ...]
' Each script is run (split on GO lines) in the named database, which is created when it is new.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Public DataFolder As String

    Function Main(args As String()) As Integer
        Dim port As Integer = Integer.Parse(args(0))
        DataFolder = Path.GetFullPath(args(1))
        Directory.CreateDirectory(DataFolder)
        For Each pair As String In args.Skip(2)
            Dim parts As String() = pair.Split("="c, 2)
            Dim loader As New Session(Nothing)
            Try
                loader.OpenDatabase(parts(0), True)
                loader.RunScript(File.ReadAllText(parts(1)))
                loader.CloseDatabase()
            Catch ex As Exception
                Console.Error.WriteLine("Loading " & parts(1) & " into " & parts(0) & " failed: " & ex.Message)
                Return 1
            End Try
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port & ", data in " & DataFolder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Session(client)
            Dim thread As New Thread(AddressOf session.Run)
            thread.IsBackground = True
            thread.Start()
        Loop
    End Function

End Module
