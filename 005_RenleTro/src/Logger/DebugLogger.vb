' Logger subclass whose LogMessage writes nothing and reports success.
Namespace Logger
    Public Class DebugLogger : Inherits Logger

#Region " Constructors. "

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Passes LogLevel to the base Logger constructor; AppLogger creates one with
        ''' LogLevel.Debug.
        ''' </summary>
        Public Sub New(ByVal LogLevel As LogLevel)
            MyBase.New(LogLevel)
        End Sub


#End Region

#Region " Overridden methods. "

        ''' <summary>
        ''' Returns True for every call and ignores the timestamp, level, format and arguments.
        ''' </summary>
        Protected Friend Overrides Function LogMessage(ByVal Timestamp As DateTime, ByVal Level As LogLevel, _
                                                       ByVal Fmt As String, _
                                                       ByVal ParamArray Params() As Object) As Boolean
            Try
                'dont log anything yet.
                Return (True)
            Catch ex As Exception
                'nop
            End Try
            Return (False)

        End Function

#End Region

    End Class
End Namespace
