Namespace Logger
#Region "log level enum"
    ''' <summary>
    ''' Values rise from None through Configuration in severity-list order.
    ''' </summary>
    Public Enum LogLevel As Integer
        None = 0
        Critical = 1
        ''' <summary>
        ''' Brackets are required because Error is a Visual Basic keyword.
        ''' </summary>
        [Error] = 2
        Warning = 3
        Information = 4
        Configuration = 5
        ' The names the code uses, placed by severity: error kinds pass at the default level
        ' (Info), trace kinds do not.
        Fatal = Critical
        ERR = [Error]
        ErrMsg = [Error]
        non_critical_error = Warning
        Warn = Warning
        Info = Information
        Debug = 6
        DebugMsg = Debug
        Verbose = 7
        CodeTrace = 8
        Diagnostic = 9
    End Enum
#End Region

End Namespace
