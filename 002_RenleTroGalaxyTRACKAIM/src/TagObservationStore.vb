Option Explicit On
Option Strict On

Imports System.Data.SqlServerCe
Imports System.IO
Imports RenleTro.Data

''' <summary>
''' The observations HostControl could not send, kept oldest first in a local SQL Server Compact
''' database file in the given folder until the host takes them.
''' </summary>
Friend Class TagObservationStore
   Inherits SqlCeConnectionManager

   ''' <summary>
   ''' The IDENTITY SeqNum grows with each insert, so ORDER BY SeqNum returns rows in insertion
   ''' order. The nvarchar sizes match the parameter sizes in Append.
   ''' </summary>
   Private Const TABLE_DDL As String = "CREATE TABLE TagObservations (SeqNum int IDENTITY(1,1) PRIMARY KEY, ObservationTime datetime, TagData nvarchar(128), StationId nvarchar(64), AntennaId int, ReadCount int, ObservationType int)"
   Private ReadOnly mConnectionString As String
   ''' <summary>
   ''' Cached row count. Open recounts it, and Append and DeleteTagObservation adjust it only when
   ''' exactly one row changed.
   ''' </summary>
   Private mCount As Integer

   Public Sub New(ByVal LocalDbPath As String)
      ' The constructor leaves the database closed. Open must be called before Append, GetOldest
      ' or DeleteTagObservation.
      mConnectionString = "Data Source=" & Path.Combine(LocalDbPath, "TagObservations.sdf")
      ' The count is known before Open, for the screen that shows it at start.
      Open()
      Close()
   End Sub

   ''' <summary>Opens the file, creating its table when missing.</summary>
   Public Sub Open()
      OpenDatabase(mConnectionString)
      ' A negative count is taken to mean the table is missing, so it is created before counting
      ' again.
      If ExecuteCountQuery("SELECT COUNT(*) FROM TagObservations") < 0 Then ExecuteNonQuery(TABLE_DDL)
      ' Math.Max turns a failed count of -1 into 0. A file holding 3 rows gives 3.
      mCount = Math.Max(0, ExecuteCountQuery("SELECT COUNT(*) FROM TagObservations"))
   End Sub

   Public Sub Close()
      CloseDatabase()
   End Sub

   Public ReadOnly Property TagObservationCount() As Integer
      Get
         Return mCount
      End Get
   End Property

   Public ReadOnly Property IsEmpty() As Boolean
      Get
         Return mCount = 0
      End Get
   End Property

   ''' <summary>
   ''' If the insert does not report exactly one row, mCount stays unchanged.
   ''' </summary>
   Public Sub Append(ByVal TagObs As TagObservation)
      Dim Cmd As SqlCeCommand = mSqlConnection.CreateCommand()
      Cmd.Parameters.Add(AsSqlParameter("@ObservationTime", TagObs.ObservationTime))
      Cmd.Parameters.Add(AsSqlParameter("@TagData", TagObs.TagData, 128, True))
      Cmd.Parameters.Add(AsSqlParameter("@StationId", TagObs.StationId, 64, True))
      Cmd.Parameters.Add(AsSqlParameter("@AntennaId", TagObs.AntennaId))
      Cmd.Parameters.Add(AsSqlParameter("@ReadCount", TagObs.ReadCount))
      Cmd.Parameters.Add(AsSqlParameter("@ObservationType", CInt(TagObs.Type)))
      If ExecuteNonQuery(Cmd, "INSERT INTO TagObservations (ObservationTime, TagData, StationId, AntennaId, ReadCount, ObservationType) VALUES (@ObservationTime, @TagData, @StationId, @AntennaId, @ReadCount, @ObservationType)") = 1 Then
         mCount += 1
      End If
   End Sub

   ''' <summary>The oldest stored observation and its sequence number; False when there is none.</summary>
   Public Function GetOldest(ByRef SeqNum As Integer, ByRef TagObs As TagObservation) As Boolean
      SyncLock mLockObject
         Try
            ' TOP 1 with ORDER BY SeqNum selects the lowest sequence number, which is the oldest
            ' row still stored.
            Dim Reader As SqlCeDataReader = ExecuteQuery("SELECT TOP 1 SeqNum, ObservationTime, TagData, StationId, AntennaId, ReadCount, ObservationType FROM TagObservations ORDER BY SeqNum")
            Try
               If Not Reader.Read() Then Return False
               SeqNum = GetIntegerValue(Reader(0), 0)
               ' A null ObservationType is read as 0 and cast to an enum value with no name.
               TagObs = New TagObservation(GetDateValue(Reader(1), Date.MinValue), GetStringValue(Reader(2), Nothing), GetStringValue(Reader(3), Nothing), _
                                           GetIntegerValue(Reader(4), 0), GetIntegerValue(Reader(5), 0), CType(GetIntegerValue(Reader(6), 0), TagObservation.ObservationType))
               Return True
            Finally
               Reader.Close()
            End Try
         Catch ex As Exception
            LogException(ex, Nothing)
            Return False
         End Try
      End SyncLock
   End Function

   ''' <summary>
   ''' Meant to take the SeqNum that GetOldest returned. A number with no row deletes nothing and
   ''' leaves mCount as it was.
   ''' </summary>
   Public Sub DeleteTagObservation(ByVal SeqNum As Integer)
      Dim Cmd As SqlCeCommand = mSqlConnection.CreateCommand()
      Cmd.Parameters.Add(AsSqlParameter("@SeqNum", SeqNum))
      If ExecuteNonQuery(Cmd, "DELETE FROM TagObservations WHERE SeqNum = @SeqNum") = 1 Then
         mCount -= 1
      End If
   End Sub
End Class
