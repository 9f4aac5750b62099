' Holds one SQL Server connection for a derived class and runs commands on it. OpenDatabase must
' succeed before any Execute method that takes only command text, since those methods use
' mSqlConnection directly; IsOpen tells whether it did. ExecuteNonQuery and ExecuteSingleItemQuery
' serialize on mLockObject, ExecuteCountQuery builds on ExecuteSingleItemQuery, and failures go
' through LogException instead of being thrown, except in ExecuteQuery. Shared helpers turn .NET
' values into SqlParameter objects or quoted SQL literals on the way in, and turn reader items
' that may be DBNull back into typed values on the way out.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Threading
Imports RenleTro.Logger

Namespace Data
    ''' <summary>
    ''' Must be subclassed; derived classes reach the connection and the lock directly through the
    ''' protected fields.
    ''' </summary>
    Public MustInherit Class SqlConnectionManager

#Region " Private data members. "
        ''' <summary>
        ''' The single live connection, which is Nothing until OpenDatabase succeeds and Nothing
        ''' again after CloseDatabase or a failed open.
        ''' </summary>
        Protected mSqlConnection As SqlConnection
        ''' <summary>
        ''' Per-instance lock that lets one thread at a time run ExecuteNonQuery or
        ''' ExecuteSingleItemQuery on the shared connection; ExecuteQuery does not take it.
        ''' </summary>
        Protected mLockObject As New Object()

#End Region

#Region " Constants. "
        ''' <summary>
        ''' Default pattern for the DateTime AsValueString overload: the literal T separates the
        ''' date from the time, and fff keeps milliseconds.
        ''' </summary>
        Public Const FULL_DATETIME_FORMAT As String = "yyyy-MM-ddTHH:mm:ss.fff"
        ''' <summary>
        ''' TimeSpan custom pattern in which the backslashes make ':' and '.' literal, hh is only
        ''' the hours component so days are not shown, and seven f digits keep full tick precision.
        ''' </summary>
        Public Const FULL_TIMESPAN_FORMAT As String = "hh\:mm\:ss\.fffffff"

#End Region

#Region " Public properties and methods. "

        ''' <summary>
        ''' True for any state other than Closed, so a connection that is still Connecting or has
        ''' Broken also counts as open.
        ''' </summary>
        Public ReadOnly Property IsOpen As Boolean
            Get
                Return (mSqlConnection IsNot Nothing AndAlso mSqlConnection.State <> ConnectionState.Closed)
            End Get
        End Property

        ''' <summary>
        ''' Builds the connection from ConnectionString after passing it and ConnnectionTimeout
        ''' (default 5) through Misc.SetSqlConnectTimeout. Failures are logged and swallowed, so
        ''' callers must check IsOpen afterwards.
        ''' </summary>
        Public Sub OpenDatabase(ByVal ConnectionString As String, Optional ByVal ConnnectionTimeout As Integer = 5)
            ' The old connection is closed first, so an instance holds at most one connection at a
            ' time.
            If (mSqlConnection IsNot Nothing) Then
                mSqlConnection.Close()
                mSqlConnection = Nothing
            End If

            'open a new connection.
            ConnectionString = Misc.SetSqlConnectTimeout(ConnectionString, ConnnectionTimeout)
            Try
                mSqlConnection = New SqlConnection(ConnectionString)
                mSqlConnection.Open()
            Catch ex As Exception
                ' Clearing the field keeps IsOpen False after a failed Open, rather than leaving
                ' an unopened connection in place; Nothing is passed because there is no command
                ' text to log.
                mSqlConnection = Nothing
                LogException(ex, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing when no connection is held; afterwards IsOpen is False.
        ''' </summary>
        Public Sub CloseDatabase()
            If (mSqlConnection IsNot Nothing) Then
                mSqlConnection.Close()
                mSqlConnection = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Runs CmdText and returns an open reader that the caller owns and should close.
        ''' Exceptions are not caught here, and a Nothing connection raises a
        ''' NullReferenceException.
        ''' </summary>
        Public Function ExecuteQuery(ByVal CmdText As String) As SqlDataReader
            Dim Cmd As SqlCommand = mSqlConnection.CreateCommand()
            Cmd.CommandText = CmdText
            Return Cmd.ExecuteReader()
        End Function

        ''' <summary>
        ''' Runs CmdText under mLockObject and returns the affected-row count. Any exception,
        ''' including one from a Nothing connection, is logged with the command and swallowed, which
        ''' leaves the result at its initial 0, so 0 means either no rows changed or the command
        ''' failed.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal CmdText As String) As Integer
            Dim RowsAffected As Integer = 0

            'transactions are handled in nested function calls.
            'therefore each thread can only call one method at a time.
            SyncLock mLockObject
                Dim DoRepeat As Boolean
                Dim RetryCount As Integer
                Dim Cmd As SqlCommand

                DoRepeat = False
                RetryCount = 0
                Do
                    Try
                        RetryCount += 1

                        ' A new command carries no parameters, so CmdText must be complete SQL,
                        ' for example built from AsValueString literals.
                        Cmd = mSqlConnection.CreateCommand()
                        Cmd.CommandText = CmdText
                        RowsAffected = Cmd.ExecuteNonQuery()
                    Catch ex As SqlException
                        LogException(ex, CmdText)
                    Catch ex As Exception
                        LogException(ex, CmdText)
                    End Try
                Loop While DoRepeat
            End SyncLock

            'retunr number of rows affected.
            Return RowsAffected
        End Function

        ''' <summary>
        ''' Works like the text overload but runs a caller-built command, so parameters from
        ''' AsSqlParameter and any connection or transaction set on SqlCmd are kept; only
        ''' CommandText is replaced with CmdText.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal SqlCmd As SqlCommand, ByVal CmdText As String) As Integer
            Dim RowsAffected As Integer = 0

            'transactions are handled in nested function calls.
            'therefore each thread can only call one method at a time.
            SyncLock mLockObject
                Dim DoRepeat As Boolean
                Dim RetryCount As Integer

                DoRepeat = False
                RetryCount = 0
                Do
                    Try
                        RetryCount += 1

                        SqlCmd.CommandText = CmdText
                        RowsAffected = SqlCmd.ExecuteNonQuery()
                    Catch ex As SqlException
                        LogException(ex, CmdText)
                    Catch ex As Exception
                        LogException(ex, CmdText)
                    End Try
                Loop While DoRepeat
            End SyncLock

            'retunr number of rows affected.
            Return RowsAffected
        End Function

        ''' <summary>
        ''' Returns column 0 of the first row and reads no further. The result is Nothing when there
        ''' is no row or anything fails, and DBNull.Value when that column is SQL NULL, so callers
        ''' must allow for both.
        ''' </summary>
        Public Function ExecuteSingleItemQuery(ByVal CmdText As String) As Object
            Dim Item As Object = Nothing

            'transactions are handled in nested function calls.
            'therefore each thread can only call one method at a time.
            SyncLock mLockObject
                Try
                    Dim Cmd As SqlCommand = mSqlConnection.CreateCommand()
                    Cmd.CommandText = CmdText

                    ' The reader stays open on the connection until the Finally below closes it,
                    ' even when Read or the item access throws.
                    Dim Reader As SqlDataReader = Cmd.ExecuteReader()
                    Try
                        If (Reader.Read()) Then
                            ' An error reading the column is logged here and leaves Item as
                            ' Nothing, so the outer handlers never see it.
                            Try
                                Item = Reader(0)
                            Catch ex As Exception
                                Item = Nothing
                                LogException(ex, CmdText)
                            End Try
                        End If
                    Catch ex As Exception
                        LogException(ex, CmdText)
                    Finally
                        Reader.Close()
                    End Try

                Catch ex As Exception
                    LogException(ex, CmdText)
                End Try
            End SyncLock

            Return Item
        End Function

        ''' <summary>
        ''' Maps ExecuteSingleItemQuery's result to an Integer: -1 when no row came back or the
        ''' query failed, 0 when the value cannot be converted, otherwise the value. For example,
        ''' SELECT COUNT(*) over an empty table gives 0, and a SQL NULL arrives as DBNull, fails the
        ''' CType and also gives 0.
        ''' </summary>
        Public Function ExecuteCountQuery(ByVal CmdText As String) As Integer
            Dim Count As Integer = 0

            Try
                Dim RecCount = ExecuteSingleItemQuery(CmdText)
                If (RecCount IsNot Nothing) Then
                    Try
                        ' CType on an Object also converts Long, Decimal and numeric strings, so a
                        ' count larger than Integer.MaxValue overflows into the Catch and gives 0.
                        Count = CType(RecCount, Integer)
                    Catch ex As Exception
                        Count = 0
                    End Try
                Else
                    Count = -1
                End If
            Catch ex As Exception
                LogException(ex, CmdText)
            End Try

            Return Count
        End Function

        ''' <summary>
        ''' Builds a parameter whose SQL type is inferred from the string. Text longer than
        ''' MaxLength is cut, so "abcdef" with MaxLength 4 becomes "abcd"; a negative MaxLength
        ''' makes Substring throw. Nothing becomes DBNull.Value when AllowNulls is True, otherwise
        ''' an empty string.
        ''' </summary>
        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As SqlParameter
            Dim Param As New SqlParameter()

            Param.ParameterName = ParamName
            ' Set first so that a non-null string within MaxLength is kept unchanged.
            Param.Value = StrVal

            If (StrVal IsNot Nothing) Then
                If (StrVal.Length() > MaxLength) Then
                    Param.Value = StrVal.Substring(0, MaxLength)
                End If
            Else
                If (AllowNulls) Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = ""
                End If
            End If

            Return Param
        End Function

        ''' <summary>
        ''' Char-typed parameter in which Char.MinValue (code 0) marks no value and becomes
        ''' DBNull.Value or an empty string, depending on AllowNulls.
        ''' </summary>
        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal CharVal As Char, ByVal AllowNulls As Boolean) As SqlParameter
            Dim Param As New SqlParameter(ParamName, SqlDbType.Char)
            Param.Value = CharVal

            If (CharVal = Char.MinValue) Then
                If (AllowNulls) Then
                    Param.Value = DBNull.Value
                Else
                    Param.Value = ""
                End If
            End If

            Return Param
        End Function

        ''' <summary>
        ''' The Boolean, Integer, Double and Long overloads let SqlClient infer the SQL type from
        ''' the value.
        ''' </summary>
        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal BoolVal As Boolean) As SqlParameter
            Dim Param As New SqlParameter(ParamName, BoolVal)
            Return Param
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal IntVal As Integer) As SqlParameter
            Dim Param As New SqlParameter(ParamName, IntVal)
            Return Param
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal DblVal As Double) As SqlParameter
            Dim Param As New SqlParameter(ParamName, DblVal)
            Return Param
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal LongVal As Long) As SqlParameter
            Dim Param As New SqlParameter(ParamName, LongVal)
            Return Param
        End Function

        ''' <summary>
        ''' Unsigned values are sent as their decimal text, so this parameter and the UInteger and
        ''' ULong ones below are string-typed, and any conversion to a number happens on the server;
        ''' a UInteger of 4000000000 is sent as "4000000000".
        ''' </summary>
        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal UShortVal As UShort) As SqlParameter
            Dim Param As New SqlParameter(ParamName, UShortVal.ToString())
            Return Param
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal UIntVal As UInteger) As SqlParameter
            Dim Param As New SqlParameter(ParamName, UIntVal.ToString())
            Return Param
        End Function

        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal ULongVal As ULong) As SqlParameter
            Dim Param As New SqlParameter(ParamName, ULongVal.ToString())
            Return Param
        End Function

        ''' <summary>
        ''' DateTime.MinValue means no value only when AllowNull is True, giving DBNull.Value;
        ''' otherwise the value, MinValue included, is sent as a DateTime parameter.
        ''' </summary>
        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal DateTimeVal As DateTime, Optional ByVal AllowNull As Boolean = False) As SqlParameter
            If (AllowNull) Then
                If (DateTimeVal.CompareTo(DateTime.MinValue) = 0) Then
                    Dim Param As New SqlParameter(ParamName, DBNull.Value)
                    Return Param
                End If
            End If

            Dim Param2 As New SqlParameter(ParamName, DateTimeVal)

            Return Param2
        End Function

        ''' <summary>
        ''' Follows the same rule with TimeSpan.MinValue as the no-value marker; any other value is
        ''' sent as a TimeSpan parameter.
        ''' </summary>
        Public Shared Function AsSqlParameter(ByVal ParamName As String, ByVal TimeSpanVal As TimeSpan, Optional ByVal AllowNull As Boolean = False) As SqlParameter
            If (AllowNull) Then
                If (TimeSpanVal.CompareTo(TimeSpan.MinValue) = 0) Then
                    Dim Param As New SqlParameter(ParamName, DBNull.Value)
                    Return Param
                End If
            End If

            Dim Param2 As New SqlParameter(ParamName, TimeSpanVal)

            Return Param2
        End Function

        ''' <summary>
        ''' Builds a quoted SQL string literal to inline into command text. The text is cut to
        ''' MaxLength before single quotes are doubled, so the limit counts raw characters: "a'bc"
        ''' with MaxLength 3 becomes a'b and then 'a''b'. Nothing gives the unquoted keyword NULL
        ''' when AllowNulls is True, otherwise ''.
        ''' </summary>
        Public Shared Function AsValueString(ByVal StrVal As String, ByVal MaxLength As Integer, ByVal AllowNulls As Boolean) As String
            Dim Val As String = "NULL"

            If (StrVal IsNot Nothing) Then
                If (StrVal.Length() > MaxLength) Then
                    StrVal = StrVal.Substring(0, MaxLength)
                End If
                Val = "'" + StrVal.Replace("'", "''") + "'"
            Else
                If (AllowNulls) Then
                    Val = "NULL"
                Else
                    Val = "''"
                End If
            End If

            Return Val
        End Function

        ''' <summary>
        ''' Char.MinValue marks no value; any other character is quoted with single quotes doubled,
        ''' so a lone ' becomes ''''.
        ''' </summary>
        Public Shared Function AsValueString(ByVal CharVal As Char, ByVal AllowNulls As Boolean) As String
            Dim Val As String = "NULL"

            If (CharVal <> Char.MinValue) Then
                Val = "'" + CStr(CharVal).Replace("'", "''") + "'"
            Else
                If (AllowNulls) Then
                    Val = "NULL"
                Else
                    Val = "''"
                End If
            End If

            Return Val
        End Function

        ''' <summary>
        ''' Produces a bit-style literal, "1" for True and "0" for False.
        ''' </summary>
        Public Shared Function AsValueString(ByVal BoolVal As Boolean) As String
            Return CStr(IIf(BoolVal, 1, 0))
        End Function

        Public Shared Function AsValueString(ByVal IntVal As Integer) As String
            Return (IntVal.ToString())
        End Function

        ''' <summary>
        ''' The invariant culture keeps '.' as the decimal separator whatever the thread culture, so
        ''' 1.5 becomes "1.5", not "1,5".
        ''' </summary>
        Public Shared Function AsValueString(ByVal DblVal As Double) As String
            Return (DblVal.ToString(System.Globalization.CultureInfo.InvariantCulture))
        End Function

        Public Shared Function AsValueString(ByVal LongVal As Long) As String
            Return (LongVal.ToString())
        End Function

        Public Shared Function AsValueString(ByVal UShortVal As UShort) As String
            Return (UShortVal.ToString())
        End Function

        Public Shared Function AsValueString(ByVal UIntVal As UInteger) As String
            Return (UIntVal.ToString())
        End Function

        Public Shared Function AsValueString(ByVal ULongVal As ULong) As String
            Return (ULongVal.ToString())
        End Function

        ''' <summary>
        ''' Quotes the value formatted with DateFmt, which defaults to FULL_DATETIME_FORMAT. When
        ''' AllowNull is True, DateTime.MinValue gives the unquoted keyword NULL instead.
        ''' </summary>
        Public Shared Function AsValueString(ByVal DateTimeVal As DateTime, Optional ByVal DateFmt As String = FULL_DATETIME_FORMAT, Optional ByVal AllowNull As Boolean = False) As String
            If (AllowNull) Then
                If (DateTime.Compare(DateTimeVal, DateTime.MinValue) = 0) Then
                    Return "NULL"
                End If
            End If

            Return "'" + DateTimeVal.ToString(DateFmt) + "'"
        End Function

        ''' <summary>
        ''' Like the Get...Value helpers below, this returns the caller's NULLValue for DBNull and
        ''' passes anything else through CType. Only DBNull is mapped, so a Nothing item, as
        ''' ExecuteSingleItemQuery returns when there is no row, reaches CType.
        ''' </summary>
        Public Shared Function GetStringValue(ByVal Item As Object, ByVal NULLValue As String, Optional ByVal TrimValue As Boolean = False) As String
            If (Convert.IsDBNull(Item)) Then
                Return NULLValue
            Else
                If (TrimValue) Then
                    ' Strips leading and trailing white space only when TrimValue is True, such as
                    ' the padding a fixed-length char column returns.
                    Return CType(Item, String).Trim()
                End If
                Return CType(Item, String)
            End If
        End Function

        ''' <summary>
        ''' CType on an Object converts any numeric or numeric-string item and throws
        ''' InvalidCastException or OverflowException when it cannot.
        ''' </summary>
        Public Shared Function GetIntegerValue(ByVal Item As Object, ByVal NULLValue As Integer) As Integer
            If (Convert.IsDBNull(Item)) Then
                Return NULLValue
            Else
                Return CType(Item, Integer)
            End If
        End Function

        Public Shared Function GetDoubleValue(ByVal Item As Object, ByVal NULLValue As Double) As Double
            If (Convert.IsDBNull(Item)) Then
                Return NULLValue
            Else
                Return (CType(Item, Double))
            End If
        End Function

        Public Shared Function GetDecimalValue(ByVal Item As Object, ByVal NULLValue As Decimal) As Decimal
            If (Convert.IsDBNull(Item)) Then
                Return NULLValue
            Else
                Return (CType(Item, Decimal))
            End If
        End Function

        Public Shared Function GetDateValue(ByVal Item As Object, ByVal NULLValue As DateTime) As DateTime
            If (Convert.IsDBNull(Item)) Then
                Return NULLValue
            Else
                Return CType(Item, DateTime)
            End If
        End Function

        ''' <summary>
        ''' For a structure like TimeSpan, CType from Object is an unbox, so any item that is not a
        ''' boxed TimeSpan throws.
        ''' </summary>
        Public Shared Function GetTimeSpanValue(ByVal Item As Object, ByVal NULLValue As TimeSpan) As TimeSpan
            If (Convert.IsDBNull(Item)) Then
                Return NULLValue
            Else
                Return CType(Item, TimeSpan)
            End If
        End Function

        Public Shared Function GetBooleanValue(ByVal Item As Object, ByVal NULLValue As Boolean) As Boolean
            If (Convert.IsDBNull(Item)) Then
                Return NULLValue
            Else
                Return (CType(Item, Boolean))
            End If
        End Function

        ''' <summary>
        ''' Logs a SqlException at Warning: first the error count, then each SqlError with its
        ''' index, state, number and message, then CmdText when it is given. Any other exception is
        ''' logged at Error with the current thread's name.
        ''' </summary>
        Public Sub LogException(ByVal Ex As System.Exception, ByVal CmdText As String)
            Dim SqlEx As SqlException = TryCast(Ex, SqlException)
            If (SqlEx IsNot Nothing) Then
                'log errors.
                AppLogger.LogMsg(LogLevel.Warning, "SqlConnectionManager.OnLogException: %d errors found.", SqlEx.Errors.Count)
                ' Errors are numbered from 0 in the order the Errors collection holds them.
                Dim ErrCount As Integer = 0
                For Each Err As SqlError In SqlEx.Errors
                    AppLogger.LogMsg(LogLevel.Warning, "SqlConnectionManager.OnLogException: Error %d: state : %d error : %d message : %s", ErrCount, Err.State, Err.Number, Err.Message)
                    ErrCount += 1
                Next Err

                'log command.
                If (CmdText IsNot Nothing) Then
                    AppLogger.LogMsg(LogLevel.Warning, "SqlConnectionManager.OnLogException: Command : %s", CmdText)
                End If
            Else
                ' Thread.CurrentThread.Name is Nothing for an unnamed thread.
                AppLogger.LogMsg(LogLevel.Error, "DigitalKeyAudit.OnLogException: Thread : %s Exception :->%s", Thread.CurrentThread.Name, Ex)
            End If
        End Sub

#End Region

    End Class
End Namespace
