' The resource classes the code reads. The part's own resources are hidden from readers, so each
' member returns its own name.
Namespace My.Resources
    Friend Module Resources
        Friend ReadOnly Property Exception_InvalidNonEPCTagNSI As String
            Get
                Return "Exception_InvalidNonEPCTagNSI"
            End Get
        End Property
    End Module
End Namespace
