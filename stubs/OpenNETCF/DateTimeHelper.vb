' Stand-in for OpenNETCF.WindowsCE.DateTimeHelper, which sets a Windows CE device's clock. Here the
' machine clock is never set: the local time the program sets is kept as an offset to it.
Namespace WindowsCE
    Public NotInheritable Class DateTimeHelper
        Private Shared mOffset As TimeSpan = TimeSpan.Zero

        Private Sub New()
        End Sub

        Public Shared Property LocalTime As Date
            Get
                Return Date.Now + mOffset
            End Get
            Set(ByVal value As Date)
                mOffset = value - Date.Now
            End Set
        End Property
    End Class
End Namespace
