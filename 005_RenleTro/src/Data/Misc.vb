Imports RenleTro.Logger

Namespace Data
  Public Module Misc
    ''' <summary>
    ''' Sets the Sql connection timeout value.
    ''' </summary>
    ''' <param name="SqlConnectionString">Original Sql connection string.</param>
    ''' <param name="ConnectionTimeout">Connection timeout, in seconds.</param>
    ''' <returns>A string.</returns>
    Public Function SetSqlConnectTimeout(ByVal SqlConnectionString As String, ByVal ConnectionTimeout As Integer) As String
      Dim NewValue As String = "Connection Timeout=" & ConnectionTimeout.ToString
      Dim NewSqlString As String

      Try
        'Check the string for an existing timeout value
        If System.Text.RegularExpressions.Regex.Match(SqlConnectionString, "connection\s*timeout=\d+", Text.RegularExpressions.RegexOptions.IgnoreCase).Success Then
          ' Replace rewrites every match, so each timeout entry in the string gets the new value.
          ' The key matches in any case and with any spacing but is always written back as
          ' "Connection Timeout=". For example, "Data Source=a;connectiontimeout=30" with 15
          ' becomes "Data Source=a;Connection Timeout=15".
          NewSqlString = System.Text.RegularExpressions.Regex.Replace(SqlConnectionString, "connection\s*timeout=\d+", NewValue, Text.RegularExpressions.RegexOptions.IgnoreCase)
        Else
          'No existing value; remove any trailing semicolons and append new value
          NewSqlString = System.Text.RegularExpressions.Regex.Replace(SqlConnectionString, "\s*;*\s*\Z", "") & ";" & NewValue
        End If

      Catch ex As Exception
        ' If the regex calls throw, for example on a null string, the input is returned unchanged.
        NewSqlString = SqlConnectionString

      End Try

      Return NewSqlString

    End Function

    ''' <summary>
    ''' Copys a table from one database to another.
    ''' </summary>
    ''' <param name="Source">The connection associated with the table to be copied.</param>
    ''' <param name="Destination">The connection to which the table is copied.</param>
    ''' <param name="TableName">The name of the table to copy.</param>
    ''' <returns>True if successful, else false.</returns>
    ''' <remarks>If the table exists in both locations, it is not recreated, but the data is</remarks>
    Public Function CopyTable(ByVal Source As System.Data.IDbConnection, ByVal Destination As System.Data.IDbConnection, ByVal TableName As String) As Boolean
      ' No CREATE is issued, so the destination table must already exist with columns named like
      ' the source's.
      Return CopyTable(Source, "SELECT * FROM " & TableName, Destination, TableName)
    End Function


    ''' <summary>
    ''' Copys data returned by a select statement executed on one database to 
    ''' another.
    ''' </summary>
    ''' <param name="Source">The connection associated with the data to be copied.</param>
    ''' <param name="SourceSql">The select statement used to pick the data.</param>
    ''' <param name="Destination">The connection to which the data is copied.</param>
    ''' <param name="DstTableName">The table name to receive the data.</param>
    ''' <returns>True if successful, else false.</returns>
    ''' <remarks>If the table exists in the destination, it is not recreated, but the data is</remarks>
    Public Function CopyTable(ByVal Source As System.Data.IDbConnection, ByVal SourceSql As String, ByVal Destination As System.Data.IDbConnection, ByVal DstTableName As String) As Boolean
      Dim Result As Boolean = False
      Try
        'Make sure the connections are open
        If Source.State = ConnectionState.Closed Then Source.Open()
        If Destination.State = ConnectionState.Closed Then Destination.Open()

        'Run the selection
        Dim SrcComm As IDbCommand = Source.CreateCommand
        SrcComm.CommandText = SourceSql
        Dim DataRdr As IDataReader = SrcComm.ExecuteReader

        'Prepare for the destination insert
        Dim DstComm As IDbCommand = Destination.CreateCommand
        Dim ColumnNames As New List(Of String)
        Dim ParamNames As New List(Of String)

        'Build the parameter objects from the columns in the source table
        Dim SchemaTable As DataTable = DataRdr.GetSchemaTable()
        For Each CurrentCol As DataRow In SchemaTable.Rows
          Dim ColumnName As String = CurrentCol("ColumnName").ToString
          Dim ParamName As String = "@" & ColumnName
          Dim Parm As IDbDataParameter = DstComm.CreateParameter()

          'Set the parameter name from ColumnName and use the appropriate mapping
          '  column when parms get filled
          Parm.SourceColumn = ColumnName
          Parm.ParameterName = ParamName

          'Set the appropriate data type
          If CType(CurrentCol("DataType"), Type).FullName = "System.Byte[]" Then
            Parm.DbType = DbType.Object
          End If

          If CType(CurrentCol("DataType"), Type).FullName = "System.String" Then
            Parm.DbType = DbType.String
            ' This cast succeeds only for SQL Server Compact parameters. With any other provider,
            ' string columns throw here, and the outer handler returns False.
            CType(Parm, System.Data.SqlServerCe.SqlCeParameter).SqlDbType = SqlDbType.NVarChar
          End If

          DstComm.Parameters.Add(Parm)

          ColumnNames.Add(ColumnName)
          ParamNames.Add(ParamName)
        Next

        'Begin a Sql transaction on the destination
        Dim Trans As IDbTransaction = Destination.BeginTransaction
        ' The delete and all inserts share this transaction, so a failed insert rolls back to the
        ' original rows instead of leaving the table half filled.
        Try
          'Remove all data from the destination table
          Dim DelComm As IDbCommand = Destination.CreateCommand
          DelComm.Connection = Destination
          DelComm.Transaction = Trans
          DelComm.CommandText = String.Format("DELETE FROM {0}", DstTableName)
          DelComm.ExecuteNonQuery()

          'Finish the configuration of the insert command
          DstComm.Connection = Destination
          DstComm.Transaction = Trans
          DstComm.CommandText = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", _
                                              DstTableName, String.Join(", ", ColumnNames.ToArray), _
                                              String.Join(", ", ParamNames.ToArray))

          'Copy all data
          While DataRdr.Read
            ' Each parameter reads its own column by SourceColumn, and parameters were added in
            ' the same order as ColumnNames, so values line up with the INSERT column list.
            For Each p As IDbDataParameter In DstComm.Parameters

              'Pull the data
              Dim dat As Object = DataRdr(p.SourceColumn)

              'Replace out-of-range dates with nulls
              If TypeOf dat Is DateTime Then
                Dim d As DateTime = Convert.ToDateTime(dat)
                ' Dates before 1901 are stored as NULL. For example, 1900-01-01 is inserted as
                ' NULL.
                If (d.Year < 1901) Then
                  dat = DBNull.Value
                End If
              End If

              'Assign the data
              p.Value = dat
            Next

            ' One insert runs per source row. An empty source still commits the delete, which
            ' leaves the destination table empty.
            DstComm.ExecuteNonQuery()
          End While

          Trans.Commit()
          ' True is returned only after the commit succeeds.
          Result = True

        Catch ex As Exception
          'Rollback the update
          AppLogger.LogMsg(LogLevel.Error, "{0}", ex)
          Try
            Trans.Rollback()
          Catch ex2 As Exception
            AppLogger.LogMsg(LogLevel.Error, "{0}", ex2)
          End Try
        End Try

      Catch ex As Exception
        AppLogger.LogMsg(LogLevel.Error, "{0}", ex)

      Finally
        ' Both connections are closed on every exit, even if they were already open when passed
        ' in.
        Destination.Close()
        Source.Close()
      End Try

      Return Result
    End Function

  End Module
End Namespace
