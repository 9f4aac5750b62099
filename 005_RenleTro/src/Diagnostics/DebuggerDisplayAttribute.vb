' Attribute taking one string, which its constructor ignores.
Namespace Diagnostics
Public NotInheritable Class DebuggerDisplayAttribute : Inherits Attribute
    Public Sub New(ByVal Value As String)
    End Sub
End Class
End Namespace
