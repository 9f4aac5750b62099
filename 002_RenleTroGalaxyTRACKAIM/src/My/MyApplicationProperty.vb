' Compiled only when the project's My type is Empty, exposing My.Application as the shared
' AppBase.Default instance.
#If _MyType = "Empty" Then

Namespace My 
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module MyApplicationProperty

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As AppBase
            Get
                Return AppBase.Default
            End Get
        End Property

    End Module
End Namespace

#End If
