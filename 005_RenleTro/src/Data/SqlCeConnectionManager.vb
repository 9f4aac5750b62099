' Wraps one SQL Server Compact connection with open/close, command execution and helpers that turn
' .NET values into parameters or inline SQL literals and read column values back. A derived class
' opens the database, then runs statements through the execute methods. Those methods share
' mSqlConnection, and the non-query and single-item paths serialize on mLockObject. Failures are
' logged through LogException rather than thrown, so callers see default or sentinel return values
' and can check IsOpen after opening.
Option Explicit On

Imports System.Data.SqlServerCe
Imports RenleTro.Logger

Namespace Data
    Public MustInherit Class SqlCeConnectionManager
        ''' <summary>
        ''' Default format for DateTime literals built by AsValueString, with milliseconds kept to
        ''' three digits.
        ''' </summary>
        Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"

#Region "Member Variables"
        ''' <summary>
        ''' Shared by both ExecuteNonQuery overloads and ExecuteSingleItemQuery, so only one of them
        ''' runs a command at a time per instance.
        ''' </summary>
        Protected mLockObject As New Object
        ''' <summary>
        ''' Nothing before OpenDatabase, after CloseDatabase, and after a failed open, so every user
        ''' of it depends on a successful open first.
        ''' </summary>
        Protected mSqlConnection As SqlCeConnection
#End Region

#Region "Public Properties"
        Public ReadOnly Property IsOpen As Boolean
            Get
                ' True only when a connection object exists and its State is Open; a failed open
                ' leaves the field Nothing, so this reports False.
                Return If(mSqlConnection Is Nothing OrElse mSqlConnection.State <> ConnectionState.Open, False, True)
            End Get
        End Property
#End Region

#Region "Open / Close Database"
        ''' <summary>
        ''' Any existing connection is closed and dropped first, so calling this twice never leaves
        ''' two connections open.
        ''' </summary>
        Public Sub OpenDatabase(ByVal ConnectionString As String)
            ' -- Close the existing database if it's open
            If (mSqlConnection IsNot Nothing) Then
                mSqlConnection.Close()
                mSqlConnection = Nothing
            End If

            ' -- Open the database
            Try
                mSqlConnection = New SqlCeConnection(ConnectionString)
                mSqlConnection.Open()
            Catch ex As Exception
                ' The failure is logged and swallowed, not rethrown; callers must check IsOpen to
                ' learn whether the open succeeded.
                mSqlConnection = Nothing
                LogException(ex, Nothing)
            End Try
        End Sub

        Public Sub CloseDatabase()
            If (mSqlConnection IsNot Nothing) Then
                mSqlConnection.Close()
                mSqlConnection = Nothing
            End If
        End Sub
#End Region

#Region "Execute Query / Non Query"
        ''' <summary>
        ''' Runs without taking mLockObject and returns the reader still open, so the connection
        ''' stays busy with it until the caller closes it.
        ''' </summary>
        Public Function ExecuteQuery(ByVal CmdText As String) As SqlCeDataReader
            ' -- Create the command object
            Dim SqlCmd As SqlCeCommand = mSqlConnection.CreateCommand
            SqlCmd.CommandText = CmdText

            ' -- Execute the statement
            Return SqlCmd.ExecuteReader()
        End Function

        ''' <summary>
        ''' Returns the affected-row count from the last attempt, or 0 if every attempt failed,
        ''' since Ret is only assigned when ExecuteNonQuery returns.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal CmdText As String) As Integer
            Dim Ret As Integer = 0

            SyncLock mLockObject
                Dim Retry As Boolean = True
                Dim Tries As Integer = 0
                ' A 46003 native error is retried while Tries is below 5, so at most five attempts
                ' run: tries 1 to 4 sleep and loop, and a fifth failure is logged and ends the
                ' loop.
                Do
                    ' Cleared at the start of each pass so only the busy branch below can request
                    ' another attempt.
                    Retry = False
                    Try
                        ' -- Track retry attempts
                        Tries += 1

                        ' -- Create the command object
                        Using SqlCmd As SqlCeCommand = mSqlConnection.CreateCommand
                            SqlCmd.CommandText = CmdText

                            ' -- Execute the non-query
                            Ret = SqlCmd.ExecuteNonQuery()
                        End Using
                    Catch ex As SqlCeException
                        If ex.NativeError = 46003 And Tries < 5 Then
                            ' -- Database is busy, so sleep for a random amount of time then reattempt execution
                            System.Threading.Thread.Sleep(New Random().Next(50, 250))
                            Retry = True
                        Else
                            LogException(ex, CmdText)
                        End If
                    Catch ex As Exception
                        LogException(ex, CmdText)
                    End Try
                Loop While Retry = True
            End SyncLock

            Return Ret
        End Function

        ''' <summary>
        ''' Variant for a command the caller built, for example with parameters from AsSqlParameter;
        ''' its CommandText is overwritten but its parameters are kept, and it is not disposed here,
        ''' so the caller still owns it.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal SqlCmd As SqlCeCommand, ByVal CmdText As String) As Integer
            Dim Ret As Integer = 0

            SyncLock mLockObject
                Dim Retry As Boolean = True
                Dim Tries As Integer = 0
                Do
                    Retry = False
                    Try
                        ' -- Track retry attempts
                        Tries += 1

                        SqlCmd.CommandText = CmdText

                        ' -- Execute the non-query
                        Ret = SqlCmd.ExecuteNonQuery()
                    Catch ex As SqlCeException
                        If ex.NativeError = 46003 And Tries < 5 Then
                            ' -- Database is busy, so sleep for a random amount of time then reattempt execution
                            System.Threading.Thread.Sleep(New Random().Next(50, 250))
                            Retry = True
                        Else
                            LogException(ex, CmdText)
                        End If
                    Catch ex As Exception
                        LogException(ex, CmdText)
                    End Try
                Loop While Retry = True
            End SyncLock

            Return Ret
        End Function
#End Region

#Region "Execute Query / Non Query - Specialized"
        ''' <summary>
        ''' Returns column 0 of the first row, Nothing when there are no rows or any step fails, and
        ''' DBNull.Value when that column holds SQL NULL.
        ''' </summary>
        Public Function ExecuteSingleItemQuery(ByVal CmdText As String) As Object
            Dim ObjVal As Object = Nothing
            SyncLock mLockObject
                Try
                    ' -- Create the command object
                    Using SqlCmd As SqlCeCommand = mSqlConnection.CreateCommand
                        SqlCmd.CommandText = CmdText

                        ' -- Execute query and read results
                        Dim Reader As SqlCeDataReader = SqlCmd.ExecuteReader()
                        Try
                            If (Reader.Read() = True) Then
                                Try
                                    ObjVal = Reader(0)
                                Catch ex As Exception
                                    ObjVal = Nothing
                                    LogException(ex, CmdText)
                                End Try
                            End If
                        Catch ex As Exception
                            LogException(ex, CmdText)
                        Finally
                            ' Closing in Finally releases the reader even when reading fails,
                            ' before the command is disposed by Using.
                            Reader.Close()
                        End Try
                    End Using
                Catch ex As Exception
                    LogException(ex, CmdText)
                End Try
            End SyncLock

            Return ObjVal
        End Function

        Public Function ExecuteCountQuery(ByVal CmdText As String) As Integer
            Return ExecuteSingleIntegerQuery(CmdText)
        End Function

        ''' <summary>
        ''' Maps the single-item result to an Integer with sentinels: -2 when Nothing came back (no
        ''' rows or an error), -1 when the value cannot be converted, for example DBNull.Value from
        ''' a NULL column. A COUNT query returning 7 gives 7.
        ''' </summary>
        Public Function ExecuteSingleIntegerQuery(ByVal CmdText As String) As Integer
            Dim IntVal As Integer = 0
            Try
                ' -- Execute query and read results
                Dim ObjVal As Object = ExecuteSingleItemQuery(CmdText)
                If (ObjVal IsNot Nothing) Then
                    Try
                        IntVal = CInt(ObjVal)
                    Catch ex As Exception
                        IntVal = -1
                    End Try
                Else
                    IntVal = -2
                End If
            Catch ex As Exception
                LogException(ex, CmdText)
            End Try

            Return IntVal
        End Function

        Public Function GetLastIdentity() As Integer
            ' Reads the last identity value on this same connection, so it must follow the insert
            ' through this object; it returns -2 or -1 under the same rules as
            ' ExecuteSingleIntegerQuery.
            Return ExecuteSingleIntegerQuery("SELECT @@IDENTITY")
        End Function

#End Region

#Region "AsSqlParameter"
        ''' <summary>
        ''' A value longer than MaxLength is cut to its first MaxLength characters, so with
        ''' MaxLength 5, "abcdefg" is sent as "abcde"; Nothing becomes DBNull.Value if AllowNulls,
        ''' else an empty string.
        ''' </summary>
        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As SqlCeParameter
            Dim DbParam As New SqlCeParameter()
            DbParam.ParameterName = ParamName
            DbParam.Value = StrVal

            If (StrVal IsNot Nothing) Then
                ' -- String is not null, so trim if necessary
                If (StrVal.Length > MaxLength) Then
                    DbParam.Value = StrVal.Substring(0, MaxLength)
                End If
            Else
                ' -- String is null, so if allowed set to "DBNull" value for database insert
                If (AllowNulls = True) Then
                    DbParam.Value = DBNull.Value
                Else
                    DbParam.Value = ""
                End If
            End If

            Return DbParam
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal CharVal As Char, ByVal AllowNulls As Boolean) As SqlCeParameter
            Dim DbParam As New SqlCeParameter(ParamName, SqlDbType.Char)
            DbParam.Value = CharVal

            ' Chr(0) is treated as the absence of a character, following the same null rules as
            ' the string overload.
            If (CharVal = Chr(0)) Then
                ' -- String is null, so if allowed set to "DBNull" value for database insert
                If (AllowNulls = True) Then
                    DbParam.Value = DBNull.Value
                Else
                    DbParam.Value = ""
                End If
            End If

            Return DbParam
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal BoolVal As Boolean) As SqlCeParameter
            Return New SqlCeParameter(ParamName, BoolVal)
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal IntVal As Integer) As SqlCeParameter
            Return New SqlCeParameter(ParamName, IntVal)
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal DblVal As Double) As SqlCeParameter
            Return New SqlCeParameter(ParamName, DblVal)
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal LongVal As Long) As SqlCeParameter
            Return New SqlCeParameter(ParamName, LongVal)
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal UShortVal As UInt16) As SqlCeParameter
            ' Unsigned values are passed as their decimal text rather than as numbers, so the
            ' parameter is typed from a string value.
            Return New SqlCeParameter(ParamName, UShortVal.ToString)
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal UIntVal As UInt32) As SqlCeParameter
            Return New SqlCeParameter(ParamName, UIntVal.ToString)
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal ULongVal As UInt64) As SqlCeParameter
            Return New SqlCeParameter(ParamName, ULongVal.ToString)
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal DateTimeVal As DateTime, Optional AllowNull As Boolean = False) As SqlCeParameter
            ' DateTime.MinValue stands for no value only when AllowNull is True; otherwise
            ' MinValue is sent as an ordinary date.
            If (AllowNull = True) AndAlso (DateTimeVal.CompareTo(DateTime.MinValue) = 0) Then
                Return New SqlCeParameter(ParamName, DBNull.Value)
            Else
                Return New SqlCeParameter(ParamName, DateTimeVal)
            End If
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal TimeSpanVal As TimeSpan, Optional AllowNull As Boolean = False) As SqlCeParameter
            ' Same rule as the DateTime overload, with TimeSpan.MinValue as the no-value marker.
            If (AllowNull = True) AndAlso (TimeSpanVal.CompareTo(TimeSpan.MinValue) = 0) Then
                Return New SqlCeParameter(ParamName, DBNull.Value)
            Else
                Return New SqlCeParameter(ParamName, TimeSpanVal)
            End If
        End Function
#End Region

#Region "AsValueString"
        ''' <summary>
        ''' Builds an inline SQL literal: truncation happens before quotes are doubled, so it's
        ''' becomes 'it''s', and the stored text stays within MaxLength even though the literal is
        ''' longer. Nothing yields NULL whatever AllowNulls is.
        ''' </summary>
        Public Shared Function AsValueString(ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As String
            Dim ValStr As String = "NULL"
            If (StrVal IsNot Nothing) Then
                ' -- String is not null, so trim if necessary
                If (StrVal.Length > MaxLength) Then
                    StrVal = StrVal.Substring(0, MaxLength)
                End If
                ValStr = "'" & StrVal.Replace("'", "''") & "'"
            Else
                ' -- String is null, so if allowed set to "NULL" value for database insert
                If (AllowNulls = True) Then
                    ValStr = "NULL"
                Else
                    ValStr = "NULL"
                End If
            End If

            Return ValStr
        End Function

        Public Shared Function AsValueString(ByVal CharVal As Char, ByVal AllowNulls As Boolean) As String
            Dim ValStr As String = "NULL"
            ' Chr(0) yields NULL; any other character is quoted, with a single quote doubled as in
            ' the string overload.
            If (CharVal <> Chr(0)) Then
                ValStr = "'" & CStr(CharVal).Replace("'", "''") & "'"
            Else
                ' -- String is null, so if allowed set to "NULL" value for database insert
                If (AllowNulls = True) Then
                    ValStr = "NULL"
                Else
                    ValStr = "NULL"
                End If
            End If

            Return ValStr
        End Function

        Public Shared Function AsValueString(ByVal BoolVal As Boolean) As String
            ' Booleans are written as the bit literals 1 and 0.
            Return IIf(BoolVal = True, "1", "0")
        End Function

        Public Shared Function AsValueString(ByVal IntVal As Integer) As String
            Return IntVal.ToString
        End Function

        Public Shared Function AsValueString(ByVal DblVal As Double) As String
            ' Invariant culture keeps the decimal point as a period, so 1.5 renders as 1.5 even
            ' under a locale that uses a comma.
            Return DblVal.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Function AsValueString(ByVal LongVal As Long) As String
            Return LongVal.ToString
        End Function

        Public Shared Function AsValueString(ByVal UIntVal As UInt32) As String
            Return UIntVal.ToString
        End Function

        Public Shared Function AsValueString(ByVal ULongVal As UInt64) As String
            Return ULongVal.ToString
        End Function

        Public Shared Function AsValueString(ByVal DateTimeVal As DateTime, Optional ByVal DateFmt As String = FULL_DATETIME_FORMAT, Optional AllowNull As Boolean = False) As String
            ' With AllowNull, DateTime.MinValue becomes the bare keyword NULL; otherwise the date
            ' is formatted with DateFmt and wrapped in single quotes.
            If (AllowNull = True) AndAlso (DateTimeVal = DateTime.MinValue) Then
                Return "NULL"
            Else
                Return "'" & DateTimeVal.ToString(DateFmt) & "'"
            End If
        End Function
#End Region

#Region "GetValues"
        ''' <summary>
        ''' Each Get*Value method returns NULLValue for DBNull.Value, as a reader gives for SQL
        ''' NULL; other values go through the VB conversion, which throws if the value cannot be
        ''' converted.
        ''' </summary>
        Public Shared Function GetStringValue(ByVal Item As Object, ByVal NULLValue As String) As String
            If (Convert.IsDBNull(Item) = True) Then Return NULLValue
            Return CStr(Item)
        End Function

        Public Shared Function GetIntegerValue(ByVal Item As Object, ByVal NULLValue As Integer) As Integer
            If (Convert.IsDBNull(Item) = True) Then Return NULLValue
            Return CInt(Item)
        End Function

        Public Shared Function GetDoubleValue(ByVal Item As Object, ByVal NULLValue As Double) As Double
            If (Convert.IsDBNull(Item) = True) Then Return NULLValue
            Return CDbl(Item)
        End Function

        Public Shared Function GetDateValue(ByVal Item As Object, ByVal NULLValue As DateTime) As DateTime
            If (Convert.IsDBNull(Item) = True) Then Return NULLValue
            Return CDate(Item)
        End Function

        Public Shared Function GetBooleanValue(ByVal Item As Object, ByVal NULLValue As Boolean) As Boolean
            If (Convert.IsDBNull(Item) = True) Then Return NULLValue
            Return CBool(Item)
        End Function
#End Region

#Region "Private Functions"
        ''' <summary>
        ''' SQL Compact exceptions log the error count at Critical, then each error and the command
        ''' text at Debug; any other exception logs only the thread name and message at Error, so
        ''' CmdText is ignored for them.
        ''' </summary>
        Public Sub LogException(ByVal Ex As Exception, ByVal CmdText As String)
            Dim SqlEx As SqlCeException = TryCast(Ex, SqlCeException)
            If (SqlEx IsNot Nothing) Then
                AppLogger.LogMsg(LogLevel.Critical, "SQL Ex: {0}", SqlEx.Errors.Count)
                Dim ErrIndex As Integer = 0
                For Each pError As SqlCeError In SqlEx.Errors
                    AppLogger.LogMsg(LogLevel.Debug, "SQL Errors[{0}] = ({1}) {2} - {3}", ErrIndex, pError.HResult, pError.NativeError, pError.Message)
                    ErrIndex += 1
                Next
                ' Opening and the two wrapper paths pass Nothing here, so no command line is
                ' written for them.
                If (CmdText IsNot Nothing) Then
                    AppLogger.LogMsg(LogLevel.Debug, "CmdText: {0}", CmdText)
                End If
            Else
                AppLogger.LogMsg(LogLevel.Error, "{0} - Ex: {1}", System.Threading.Thread.CurrentThread.Name, Ex.Message)
            End If
        End Sub
#End Region
    End Class
End Namespace
