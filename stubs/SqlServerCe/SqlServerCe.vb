' Stand-in for SQL Server Compact (System.Data.SqlServerCe), which does not run here: the members the
' program calls, each handing the work on to Mono.Data.Sqlite on a real local database file. The SQL
' Server Compact forms the code uses (IDENTITY(1,1), TOP n, @@IDENTITY, GETDATE()) are translated, and
' SQLite's busy error reaches the caller as NativeError 46003.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Imitates SQL Server Compact's data classes on Mono.Data.Sqlite. The connection, transaction and
''' reader wrap the matching SQLite object as Inner and pass calls to it. A command builds a new
''' SqliteCommand, its text run through Translate, on every Execute call. Only calls wrapped in
''' SqlCeException.Run turn SQLite's errors into SqlCeException; Rollback, NextResult and the
''' reader's getters let them through unchanged, unlike the real classes.
''' </summary>
Public NotInheritable Class SqlCeConnection
    Inherits DbConnection

    Friend ReadOnly Inner As New SqliteConnection()
    Private mConnectionString As String = ""

    Public Sub New(ByVal ConnectionString As String)
        Me.ConnectionString = ConnectionString
    End Sub

    ''' <summary>Only the data source is handed on; a handheld path with backslashes names the same file here.</summary>
    Public Overrides Property ConnectionString As String
        Get
            Return mConnectionString
        End Get
        Set(ByVal value As String)
            mConnectionString = value
            Dim Builder As New DbConnectionStringBuilder() With {.ConnectionString = value}
            Dim Source As Object = Nothing
            If Not Builder.TryGetValue("Data Source", Source) Then Builder.TryGetValue("DataSource", Source)
            ' A password, maximum database size or any other key the real connection honours is
            ' read by nothing here.
            Inner.ConnectionString = "Data Source=" & CStr(Source).Replace("\"c, Path.DirectorySeparatorChar)
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return Inner.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return Inner.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
        Inner.ChangeDatabase(databaseName)
    End Sub

    Public Overrides Sub Close()
        Inner.Close()
    End Sub

    Public Overrides Sub Open()
        SqlCeException.Run(Sub() Inner.Open())
    End Sub

    Public Shadows Function CreateCommand() As SqlCeCommand
        Return New SqlCeCommand() With {.Connection = Me}
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return CreateCommand()
    End Function

    Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
        ' The isolationLevel argument is ignored, so the transaction gets SQLite's default level
        ' instead of the one the real connection would start.
        Return New SqlCeTransaction(Me, SqlCeException.Run(Function() Inner.BeginTransaction()))
    End Function
End Class

Public NotInheritable Class SqlCeTransaction
    Inherits DbTransaction

    Private ReadOnly mConnection As SqlCeConnection
    Friend ReadOnly Inner As SqliteTransaction

    Friend Sub New(ByVal Connection As SqlCeConnection, ByVal Inner As SqliteTransaction)
        mConnection = Connection
        Me.Inner = Inner
    End Sub

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return mConnection
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return Inner.IsolationLevel
        End Get
    End Property

    Public Overrides Sub Commit()
        SqlCeException.Run(Sub() Inner.Commit())
    End Sub

    Public Overrides Sub Rollback()
        ' Unlike Commit, a failure here is not wrapped and reaches the caller as a
        ' SqliteException, where the real class raises SqlCeException.
        Inner.Rollback()
    End Sub
End Class

Public NotInheritable Class SqlCeCommand
    Inherits DbCommand

    Private mConnection As SqlCeConnection
    Private mTransaction As SqlCeTransaction
    Private ReadOnly mParameters As New SqlCeParameterCollection()

    Public Overrides Property CommandText As String
    Public Overrides Property CommandTimeout As Integer
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource

    Public Shadows ReadOnly Property Parameters As SqlCeParameterCollection
        Get
            Return mParameters
        End Get
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return mParameters
        End Get
    End Property

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return mConnection
        End Get
        Set(ByVal value As DbConnection)
            mConnection = CType(value, SqlCeConnection)
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return mTransaction
        End Get
        Set(ByVal value As DbTransaction)
            mTransaction = CType(value, SqlCeTransaction)
        End Set
    End Property

    Public Shadows Function CreateParameter() As SqlCeParameter
        Return New SqlCeParameter()
    End Function

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return CreateParameter()
    End Function

    ''' <summary>SQL Server Compact's forms, as the program writes them, in SQLite's words.</summary>
    Friend Shared Function Translate(ByVal Sql As String) As String
        ' The seed and step are dropped, so IDENTITY(100,5) numbers rows 1, 2, 3 as AUTOINCREMENT
        ' does, and the column always becomes the primary key.
        Sql = Regex.Replace(Sql, "\b\w+\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        Sql = Regex.Replace(Sql, "@@IDENTITY", "NULLIF(last_insert_rowid(), 0)", RegexOptions.IgnoreCase)
        ' This reads the machine clock, which a time set through DateTimeHelper never moves, while
        ' on a device GETDATE follows the set clock.
        Sql = Regex.Replace(Sql, "GETDATE\s*\(\s*\)", "datetime('now', 'localtime')", RegexOptions.IgnoreCase)
        ' Only the first TOP is rewritten, and its LIMIT is put at the end: "SELECT TOP 5 * FROM
        ' T;" gives "SELECT  * FROM T LIMIT 5", so a TOP in a subquery limits the outer query.
        Dim Top As Match = Regex.Match(Sql, "\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
        If Top.Success Then
            Sql = Sql.Remove(Top.Index, Top.Length).Insert(Top.Index, "SELECT ").TrimEnd(" "c, ";"c) & " LIMIT " & Top.Groups(1).Value
        End If
        Return Sql
    End Function

    Private Function CreateInner() As SqliteCommand
        Dim Cmd As New SqliteCommand(Translate(CommandText), mConnection.Inner)
        If mTransaction IsNot Nothing Then Cmd.Transaction = mTransaction.Inner
        Cmd.CommandTimeout = CommandTimeout
        For Each P As SqlCeParameter In mParameters
            ' Only name and value reach SQLite: SqlDbType, DbType and Size are dropped, so the
            ' value is stored by its own .NET type, and Nothing becomes NULL.
            Cmd.Parameters.Add(New SqliteParameter(P.ParameterName, If(P.Value, DBNull.Value)))
        Next
        Return Cmd
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return SqlCeException.Run(Function() CreateInner().ExecuteNonQuery())
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return SqlCeException.Run(Function() CreateInner().ExecuteScalar())
    End Function

    Public Shadows Function ExecuteReader() As SqlCeDataReader
        Return New SqlCeDataReader(SqlCeException.Run(Function() CreateInner().ExecuteReader()))
    End Function

    ''' <summary>
    ''' behavior is ignored, so CommandBehavior.CloseConnection leaves the connection open after the
    ''' reader closes, unlike the real command.
    ''' </summary>
    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
        Return ExecuteReader()
    End Function

    Public Overrides Sub Cancel()
    End Sub

    Public Overrides Sub Prepare()
    End Sub
End Class

Public NotInheritable Class SqlCeParameter
    Inherits DbParameter

    Public Sub New()
    End Sub

    Public Sub New(ByVal ParameterName As String, ByVal Type As SqlDbType)
        Me.ParameterName = ParameterName
        SqlDbType = Type
    End Sub

    Public Sub New(ByVal ParameterName As String, ByVal Value As Object)
        Me.ParameterName = ParameterName
        Me.Value = Value
    End Sub

    Private mDbType As DbType?

    Public Property SqlDbType As SqlDbType = SqlDbType.NVarChar

    ''' <summary>Until it is set, the type follows the value, as SQL Server Compact's does.</summary>
    Public Overrides Property DbType As DbType
        Get
            Return If(mDbType, New SqliteParameter() With {.Value = Value}.DbType)
        End Get
        Set(ByVal value As DbType)
            mDbType = value
        End Set
    End Property

    Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
    Public Overrides Property IsNullable As Boolean
    Public Overrides Property ParameterName As String
    Public Overrides Property Size As Integer
    Public Overrides Property SourceColumn As String
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
    Public Overrides Property Value As Object

    Public Overrides Sub ResetDbType()
        mDbType = Nothing
    End Sub
End Class

Public NotInheritable Class SqlCeParameterCollection
    Inherits DbParameterCollection

    Private ReadOnly mItems As New List(Of SqlCeParameter)

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return mItems.Count
        End Get
    End Property

    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return mItems
        End Get
    End Property

    Public Overloads Function Add(ByVal Parameter As SqlCeParameter) As SqlCeParameter
        mItems.Add(Parameter)
        Return Parameter
    End Function

    Public Overrides Function Add(ByVal value As Object) As Integer
        mItems.Add(CType(value, SqlCeParameter))
        Return mItems.Count - 1
    End Function

    Public Overrides Sub AddRange(ByVal values As Array)
        For Each Item As Object In values
            Add(Item)
        Next
    End Sub

    Public Overrides Sub Clear()
        mItems.Clear()
    End Sub

    Public Overrides Function Contains(ByVal value As Object) As Boolean
        Return IndexOf(value) >= 0
    End Function

    Public Overrides Function Contains(ByVal value As String) As Boolean
        Return IndexOf(value) >= 0
    End Function

    Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
        CType(mItems, ICollection).CopyTo(array, index)
    End Sub

    Public Overrides Function GetEnumerator() As IEnumerator
        Return mItems.GetEnumerator()
    End Function

    Public Overrides Function IndexOf(ByVal value As Object) As Integer
        Return mItems.IndexOf(TryCast(value, SqlCeParameter))
    End Function

    Public Overrides Function IndexOf(ByVal parameterName As String) As Integer
        Return mItems.FindIndex(Function(P) String.Equals(P.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
        mItems.Insert(index, CType(value, SqlCeParameter))
    End Sub

    Public Overrides Sub Remove(ByVal value As Object)
        mItems.Remove(CType(value, SqlCeParameter))
    End Sub

    Public Overrides Sub RemoveAt(ByVal index As Integer)
        mItems.RemoveAt(index)
    End Sub

    Public Overrides Sub RemoveAt(ByVal parameterName As String)
        RemoveAt(IndexOf(parameterName))
    End Sub

    Protected Overrides Function GetParameter(ByVal index As Integer) As DbParameter
        Return mItems(index)
    End Function

    Protected Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
        Return mItems(IndexOf(parameterName))
    End Function

    Protected Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
        mItems(index) = CType(value, SqlCeParameter)
    End Sub

    Protected Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
        SetParameter(IndexOf(parameterName), value)
    End Sub
End Class

Public NotInheritable Class SqlCeDataReader
    Inherits DbDataReader

    Private ReadOnly Inner As SqliteDataReader

    Friend Sub New(ByVal Inner As SqliteDataReader)
        Me.Inner = Inner
    End Sub

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return Inner.Depth
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return Inner.FieldCount
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return Inner.HasRows
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return Inner.IsClosed
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return Inner.RecordsAffected
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
        Get
            Return Inner(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
        Get
            Return Inner(name)
        End Get
    End Property

    Public Overrides Sub Close()
        Inner.Close()
    End Sub

    Public Overrides Function GetSchemaTable() As DataTable
        Return Inner.GetSchemaTable()
    End Function

    Public Overrides Function Read() As Boolean
        Return SqlCeException.Run(Function() Inner.Read())
    End Function

    Public Overrides Function NextResult() As Boolean
        Return Inner.NextResult()
    End Function

    Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
        Return Inner.GetBoolean(ordinal)
    End Function

    Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
        Return Inner.GetByte(ordinal)
    End Function

    Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return Inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
        Return Inner.GetChar(ordinal)
    End Function

    Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return Inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
        Return Inner.GetDataTypeName(ordinal)
    End Function

    Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
        Return Inner.GetDateTime(ordinal)
    End Function

    Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
        Return Inner.GetDecimal(ordinal)
    End Function

    Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
        Return Inner.GetDouble(ordinal)
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return Inner.GetEnumerator()
    End Function

    Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
        Return Inner.GetFieldType(ordinal)
    End Function

    Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
        Return Inner.GetFloat(ordinal)
    End Function

    Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
        Return Inner.GetGuid(ordinal)
    End Function

    Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
        Return Inner.GetInt16(ordinal)
    End Function

    Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
        Return Inner.GetInt32(ordinal)
    End Function

    Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
        Return Inner.GetInt64(ordinal)
    End Function

    Public Overrides Function GetName(ByVal ordinal As Integer) As String
        Return Inner.GetName(ordinal)
    End Function

    Public Overrides Function GetOrdinal(ByVal name As String) As Integer
        Return Inner.GetOrdinal(name)
    End Function

    Public Overrides Function GetString(ByVal ordinal As Integer) As String
        Return Inner.GetString(ordinal)
    End Function

    Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
        Return Inner.GetValue(ordinal)
    End Function

    Public Overrides Function GetValues(ByVal values() As Object) As Integer
        Return Inner.GetValues(values)
    End Function

    Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
        Return Inner.IsDBNull(ordinal)
    End Function
End Class

Public NotInheritable Class SqlCeError
    Public ReadOnly Property HResult As Integer
    Public ReadOnly Property NativeError As Integer
    Public ReadOnly Property Message As String

    Friend Sub New(ByVal HResult As Integer, ByVal NativeError As Integer, ByVal Message As String)
        Me.HResult = HResult
        Me.NativeError = NativeError
        Me.Message = Message
    End Sub
End Class

Public NotInheritable Class SqlCeException
    Inherits DbException

    ''' <summary>SQL Server Compact's native error for a database another connection holds locked.</summary>
    Public Const BusyNativeError As Integer = 46003

    Public ReadOnly Property NativeError As Integer
    Public ReadOnly Property Errors As New List(Of SqlCeError)

    Private Sub New(ByVal Inner As SqliteException)
        MyBase.New(Inner.Message, Inner)
        ' Other SQLite failures keep SQLite's own result code as NativeError rather than a SQL
        ' Server Compact native error number.
        NativeError = If(Inner.ErrorCode = SQLiteErrorCode.Busy OrElse Inner.ErrorCode = SQLiteErrorCode.Locked, BusyNativeError, CInt(Inner.ErrorCode))
        Errors.Add(New SqlCeError(HResult, NativeError, Inner.Message))
    End Sub

    Friend Shared Function Run(Of T)(ByVal Work As Func(Of T)) As T
        Try
            Return Work()
        Catch ex As SqliteException
            Throw New SqlCeException(ex)
        End Try
    End Function

    Friend Shared Sub Run(ByVal Work As Action)
        Run(Function()
                Work()
                Return True
            End Function)
    End Sub
End Class
