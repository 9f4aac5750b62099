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

''' <summary>The LLRP list-check messages Misc reads (resource class; each member returns its own name).</summary>
Friend NotInheritable Class e4
    Friend Shared ReadOnly Property MaxLessThanMin As String
        Get
            Return "MaxLessThanMin"
        End Get
    End Property

    Friend Shared ReadOnly Property ExpectedAtLeastOneOf As String
        Get
            Return "ExpectedAtLeastOneOf"
        End Get
    End Property

    Friend Shared ReadOnly Property NoMoreThanOneOf As String
        Get
            Return "NoMoreThanOneOf"
        End Get
    End Property
End Class

''' <summary>The LLRP message factory's messages (resource class; each member returns its own name).</summary>
Friend NotInheritable Class L
    Friend Shared ReadOnly Property A_message_of_unknown_type_0_was_received As String
        Get
            Return "A_message_of_unknown_type_0_was_received"
        End Get
    End Property
End Class
