#If _MyType = "Empty" Then

Namespace My
    Public Class AppBase
        Public Const BaseAppDataDirectory As String = "\Application Data"
        Public Const BasePersistantAppDataDirectory As String = "\Application"
        Public ReadOnly Info As New AssyInfo
        Private Shared mDefaultInstance As New AppBase

        Public Shared ReadOnly Property [Default]() As AppBase
            Get
                Return mDefaultInstance
            End Get
        End Property
        Public ReadOnly Property AppDataDirectory() As String
            Get
                Return System.IO.Path.Combine(BaseAppDataDirectory, Info.AssemblyName)
            End Get
        End Property
        Public ReadOnly Property PersistentAppDataDirectory() As String
            Get
                Return System.IO.Path.Combine(BasePersistantAppDataDirectory, Info.AssemblyName)
            End Get
        End Property

    End Class
End Namespace

#End If
