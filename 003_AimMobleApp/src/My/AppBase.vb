' Supplies one shared AppBase, reached as My.Application, whose properties build data folder paths
' from two fixed root folders and the running assembly's name. For example, the root \Application
' and an assembly named Foo give \Application\Foo.
Namespace My
    
    Public Class AppBase

        Public Const BaseAppDataDirectory As String = "\Application Data"
        Public Const BasePersistantAppDataDirectory As String = "\Application"

        Public ReadOnly Info As New AssyInfo

        Private Shared mDefaultInstance As New AppBase()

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

        ''' <summary>
        ''' AppSettings places its config file inside this folder.
        ''' </summary>
        Public ReadOnly Property PersistentAppDataDirectory() As String
            Get
                Return System.IO.Path.Combine(BasePersistantAppDataDirectory, Info.AssemblyName)
            End Get
        End Property

    End Class

    <HideModuleName()> _
    Friend Module MyApplicationProperty

        Friend ReadOnly Property Application() As AppBase
            Get
                Return AppBase.Default
            End Get
        End Property

    End Module

End Namespace
