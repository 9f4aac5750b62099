Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.IO
Imports RenleTro.Data

''' <summary>
''' A local SQL Server Compact copy of the host database's part detail, colour and process-code
''' tables. CopyHostTable (HostControl's thread) refreshes it from the host SQL Server; the Get
''' methods (the UI thread) answer from it, with the time of the copy they come from.
''' </summary>
Friend Class DatabaseLookup
   Inherits SqlCeConnectionManager

   ''' <summary>The host tables and the local tables that hold their copies.</summary>
   Private Shared ReadOnly TableDefinitions As String() = { _
      "CREATE TABLE PartDetail (FromPart nvarchar(50), ToPart nvarchar(50), Description nvarchar(100), ProcessCode int, ColorCode int, Status int, Timestamp datetime, Image image)", _
      "CREATE TABLE Colors (ColorCode int, ColorDesc nvarchar(100), ColorShortDesc nvarchar(20))", _
      "CREATE TABLE ProcessCodes (ProcessCode int, ProcessDesc nvarchar(100), ProcessShortDesc nvarchar(20))", _
      "CREATE TABLE HostCopy (CopiedAt datetime)"}
   ''' <summary>
   ''' Names of the tables CopyHostTable copies, in this order. They match the first three entries
   ''' of TableDefinitions. HostCopy is left out because it only records the time of the local copy.
   ''' </summary>
   Private Shared ReadOnly HostTables As String() = {"PartDetail", "Colors", "ProcessCodes"}

   ''' <summary>
   ''' ReadPartDetail reads each row by position, r(0) to r(7), so this column order must stay in
   ''' step with it.
   ''' </summary>
   Private Const PART_DETAIL_COLUMNS As String = "SELECT FromPart, ToPart, Description, ProcessCode, ColorCode, Status, Timestamp, Image FROM PartDetail"

   Private ReadOnly mHostDbConnectionString As String
   Private ReadOnly mLocalConnectionString As String
   ''' <summary>
   ''' Set to True only after a CopyHostTable call copies every table, and never set back to False.
   ''' Query reports it, so callers can tell whether this instance has refreshed the local copy yet.
   ''' </summary>
   Private mRetrievedFromHost As Boolean = False

   ''' <summary>The host's SQL Server database.</summary>
   Private Class HostDatabase
      Inherits SqlConnectionManager

      ''' <summary>
      ''' Gives Misc.CopyTable the host connection that OpenDatabase opened in the base class.
      ''' </summary>
      Public ReadOnly Property Connection() As SqlConnection
         Get
            Return mSqlConnection
         End Get
      End Property
   End Class

   ''' <summary>
   ''' Opens or creates HostTables.sdf in LocalDbPath. It then creates each of the four tables whose
   ''' count query returns a negative number, which the code treats as a missing table.
   ''' </summary>
   Public Sub New(ByVal HostDbConnectionString As String, ByVal LocalDbPath As String)
      mHostDbConnectionString = HostDbConnectionString
      mLocalConnectionString = "Data Source=" & Path.Combine(LocalDbPath, "HostTables.sdf")
      OpenDatabase(mLocalConnectionString)
      For i As Integer = 0 To TableDefinitions.Length - 1
         ' The table name is the third space-separated word of the DDL. "CREATE TABLE PartDetail
         ' (...)" splits to CREATE, TABLE, PartDetail, so index 2 gives PartDetail. The DDL must
         ' keep single spaces and put the name right after TABLE.
         Dim Table As String = TableDefinitions(i).Split(" "c)(2)
         If ExecuteCountQuery("SELECT COUNT(*) FROM " & Table) < 0 Then ExecuteNonQuery(TableDefinitions(i))
      Next
   End Sub

   ''' <summary>Copies the host tables into the local copy; False when the host can't be read.</summary>
   Public Function CopyHostTable() As Boolean
      ' Each call builds its own host connection and closes it before writing the copy time.
      Dim Host As New HostDatabase()
      Host.OpenDatabase(mHostDbConnectionString)
      ' If the host can't be opened, the local tables and HostCopy are left untouched.
      If Not Host.IsOpen Then Return False
      Dim IsSuccess As Boolean = True
      ' AndAlso stops at the first failure. If PartDetail copies and Colors fails, ProcessCodes is
      ' not attempted, the result is False and HostCopy keeps its old time.
      For Each Table As String In HostTables
         ' CopyTable opens both connections when closed and closes both when done.
         IsSuccess = IsSuccess AndAlso Misc.CopyTable(Host.Connection, New SqlCeConnection(mLocalConnectionString), Table)
      Next
      Host.CloseDatabase()
      ' The time is recorded only when every table copied. After a partial failure, some tables
      ' are newer than the CopiedAt that Query reports.
      If IsSuccess Then
         Dim Cmd As SqlCeCommand = mSqlConnection.CreateCommand()
         Cmd.Parameters.Add(AsSqlParameter("@CopiedAt", Date.Now))
         ' Clearing first keeps a single row in HostCopy for Query to read.
         ExecuteNonQuery("DELETE FROM HostCopy")
         ExecuteNonQuery(Cmd, "INSERT INTO HostCopy (CopiedAt) VALUES (@CopiedAt)")
         mRetrievedFromHost = True
      End If
      Return IsSuccess
   End Function

   ''' <summary>
   ''' Returns only the first matching row. It returns False when there is no match or the query
   ''' fails, and then PartDetailRec is not changed. The other two ByRef values are still set when
   ''' the query ran but found nothing.
   ''' </summary>
   Public Function GetPartDetailRecordByToPart(ByVal ToPart As String, ByRef PartDetailRec As PartDetailRecord, ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
      Dim Found As New List(Of PartDetailRecord)
      If Not ReadPartDetail(PART_DETAIL_COLUMNS & " WHERE ToPart = @Part", ToPart, Found, RetrievedFromHost, LocalCopyTimestamp) OrElse Found.Count = 0 Then Return False
      PartDetailRec = Found(0)
      Return True
   End Function

   ''' <summary>
   ''' Same as the ToPart lookup, but hands back every row whose FromPart matches. An empty result
   ''' returns False.
   ''' </summary>
   Public Function GetPartDetailRecordsByFromPart(ByVal FromPart As String, ByRef PartDetailList As List(Of PartDetailRecord), ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
      Dim Found As New List(Of PartDetailRecord)
      If Not ReadPartDetail(PART_DETAIL_COLUMNS & " WHERE FromPart = @Part", FromPart, Found, RetrievedFromHost, LocalCopyTimestamp) OrElse Found.Count = 0 Then Return False
      PartDetailList = Found
      Return True
   End Function

   Public Function GetColorsList(ByRef ColorsList As List(Of ColorsRecord), ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
      Dim Found As New List(Of ColorsRecord)
      Dim IsSuccess As Boolean = Query("SELECT ColorCode, ColorDesc, ColorShortDesc FROM Colors", Nothing, _
         Sub(r) Found.Add(New ColorsRecord With {.ColorCode = GetIntegerValue(r(0), 0), .ColorDesc = GetStringValue(r(1), Nothing), .ColorShortDesc = GetStringValue(r(2), Nothing)}), _
         RetrievedFromHost, LocalCopyTimestamp)
      If IsSuccess Then ColorsList = Found
      Return IsSuccess
   End Function

   ''' <summary>
   ''' Same pattern as GetColorsList. ProcessCodeList is replaced only when the query succeeds.
   ''' </summary>
   Public Function GetProcessCodeList(ByRef ProcessCodeList As List(Of ProcessCodesRecord), ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
      Dim Found As New List(Of ProcessCodesRecord)
      Dim IsSuccess As Boolean = Query("SELECT ProcessCode, ProcessDesc, ProcessShortDesc FROM ProcessCodes", Nothing, _
         Sub(r) Found.Add(New ProcessCodesRecord With {.ProcessCode = GetIntegerValue(r(0), 0), .ProcessDesc = GetStringValue(r(1), Nothing), .ProcessShortDesc = GetStringValue(r(2), Nothing)}), _
         RetrievedFromHost, LocalCopyTimestamp)
      If IsSuccess Then ProcessCodeList = Found
      Return IsSuccess
   End Function

   ''' <summary>
   ''' Maps columns by position, following PART_DETAIL_COLUMNS. Null text becomes Nothing, null
   ''' numbers become 0, and a null Timestamp becomes Date.MinValue.
   ''' </summary>
   Private Function ReadPartDetail(ByVal CmdText As String, ByVal Part As String, ByVal Found As List(Of PartDetailRecord), ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
      Return Query(CmdText, Part, _
         Sub(r)
            Dim Rec As New PartDetailRecord With {.FromPart = GetStringValue(r(0), Nothing), .ToPart = GetStringValue(r(1), Nothing), _
               .Description = GetStringValue(r(2), Nothing), .ProcessCode = GetIntegerValue(r(3), 0), .ColorCode = GetIntegerValue(r(4), 0), _
               .Status = GetIntegerValue(r(5), 0), .Timestamp = GetDateValue(r(6), Date.MinValue)}
            ' A null Image leaves the record without an image. A value that is not a byte array
            ' throws here, and Query logs it and returns False.
            If Not Convert.IsDBNull(r(7)) Then Rec.SetImageFromByteArray(DirectCast(r(7), Byte()))
            Found.Add(Rec)
         End Sub, RetrievedFromHost, LocalCopyTimestamp)
   End Function

   ''' <summary>Runs a query on the local copy (with @Part when given), handing each row on.</summary>
   Private Function Query(ByVal CmdText As String, ByVal Part As String, ByVal ReadRow As Action(Of SqlCeDataReader), ByRef RetrievedFromHost As Boolean, ByRef LocalCopyTimestamp As Date) As Boolean
      ' Serialises use of the local connection with other code that takes mLockObject.
      SyncLock mLockObject
         Try
            Dim Cmd As SqlCeCommand = mSqlConnection.CreateCommand()
            Cmd.CommandText = CmdText
            ' Size 50 matches the nvarchar(50) FromPart and ToPart columns.
            If Part IsNot Nothing Then Cmd.Parameters.Add(AsSqlParameter("@Part", Part, 50, False))
            ' If a row handler throws, Finally closes the reader and Catch returns False. Rows
            ' already added to Found are dropped, because each caller keeps its list only on
            ' success.
            Dim Reader As SqlCeDataReader = Cmd.ExecuteReader()
            Try
               While Reader.Read()
                  ReadRow(Reader)
               End While
            Finally
               Reader.Close()
            End Try
            Dim CopiedAt As Object = ExecuteSingleItemQuery("SELECT CopiedAt FROM HostCopy")
            ' With no HostCopy row, the copy time is Date.MinValue, meaning no copy has been
            ' recorded.
            LocalCopyTimestamp = If(CopiedAt Is Nothing, Date.MinValue, GetDateValue(CopiedAt, Date.MinValue))
            ' Both ByRef results are written only on success. On failure the caller's values stay
            ' as they were.
            RetrievedFromHost = mRetrievedFromHost
            Return True
         Catch ex As Exception
            LogException(ex, CmdText)
            Return False
         End Try
      End SyncLock
   End Function
End Class
