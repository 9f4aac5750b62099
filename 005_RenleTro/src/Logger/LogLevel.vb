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
    End Enum
#End Region

End Namespace
