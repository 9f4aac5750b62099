' Stand-in for the GalaxyTRACK host, which can't be had here: its SOAP web service and its SQL Server
' database AIM_GalaxyTRACK, both on 127.0.0.1 and both working on one SQLite database file.
'   mono GalaxyTRACKHost.exe DBFILE [--http-port 14221] [--sql-port 1433] [--log FILE]
' A new DBFILE gets the schema and sample rows of AIM_GalaxyTRACK.sql (beside the program).
Imports System.IO
Imports Mono.Data.Sqlite

Public Class HostServer
    Implements IDisposable

    Private ReadOnly mService As SoapService
    Private ReadOnly mDatabase As TdsServer
    Private ReadOnly mLog As TextWriter

    Public Sub New(ByVal DbFile As String, ByVal HttpPort As Integer, ByVal SqlPort As Integer, ByVal Log As TextWriter)
        If Not File.Exists(DbFile) Then CreateDatabase(DbFile)
        mLog = Log
        mService = New SoapService(DbFile, HttpPort, Log)
        mDatabase = New TdsServer(DbFile, SqlPort)
        mService.Start()
        mDatabase.Start()
    End Sub

    Private Shared Sub CreateDatabase(ByVal DbFile As String)
        Dim Schema As String = File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(HostServer).Assembly.Location), "AIM_GalaxyTRACK.sql"))
        Using Db As New SqliteConnection("Data Source=" & DbFile), Cmd As New SqliteCommand(Schema, Db)
            Db.Open()
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mService.Stop()
        mDatabase.Stop()
        mLog.Flush()
    End Sub
End Class

Public Module Program
    Public Function Main(ByVal Args As String()) As Integer
        If Args.Length < 1 Then
            Console.Error.WriteLine("usage: GalaxyTRACKHost.exe DBFILE [--http-port N] [--sql-port N] [--log FILE]")
            Return 2
        End If
        Dim HttpPort As Integer = 14221, SqlPort As Integer = 1433
        Dim Log As TextWriter = Console.Out
        For i As Integer = 1 To Args.Length - 2 Step 2
            Select Case Args(i)
                Case "--http-port" : HttpPort = Integer.Parse(Args(i + 1))
                Case "--sql-port" : SqlPort = Integer.Parse(Args(i + 1))
                Case "--log" : Log = New StreamWriter(Args(i + 1), True)
            End Select
        Next
        Using Host As New HostServer(Args(0), HttpPort, SqlPort, Log)
            Console.Error.WriteLine("GalaxyTRACK host stand-in: web service on 127.0.0.1:{0}, database on 127.0.0.1:{1}", HttpPort, SqlPort)
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
        Return 0
    End Function
End Module
