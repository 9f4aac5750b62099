Imports System.Reflection

Namespace My

    Public Class AssyInfo

        Private mAppName As String
        ''' <summary>
        ''' Subclasses can read the assembly and pre-set the cached values; a field that is already
        ''' non-Nothing is returned without any attribute lookup.
        ''' </summary>
        Protected mAssembly As System.Reflection.Assembly
        Protected mAssemblyName As String
        Protected mCompanyName As String
        Protected mCopyright As String
        Protected mDescription As String
        Protected mDirectoryPath As String
        Protected mProductName As String
        Protected mTitle As String
        Protected mTrademark As String
        Protected mVersion As System.Version

        Private Shared mDefaultInstance As New AppBase()

        Public Sub New()
            ' GetCallingAssembly gives the assembly whose code called this constructor. When
            ' AppBase's field initializer creates it, that is the assembly containing AppBase, not
            ' necessarily the one that started the process.
            mAssembly = System.Reflection.Assembly.GetCallingAssembly()
        End Sub

        Public Shared ReadOnly Property [Default]() As AppBase
            Get
                Return mDefaultInstance
            End Get
        End Property

        Public ReadOnly Property AssemblyName() As String
            Get
                ' Not cached: each call asks the assembly for its name again.
                Return mAssembly.GetName().Name
            End Get
        End Property

        Public ReadOnly Property CompanyName() As String
            Get
                If mCompanyName Is Nothing Then
                    Dim Attr As AssemblyCompanyAttribute = CType(GetAttribute(GetType(AssemblyCompanyAttribute)), AssemblyCompanyAttribute)
                    ' A missing attribute is cached as "", so the Nothing check above skips the
                    ' lookup on later calls and callers never receive Nothing.
                    If Attr Is Nothing Then
                        mCompanyName = ""
                    Else
                        mCompanyName = Attr.Company
                    End If
                End If
                Return mCompanyName
            End Get
        End Property

        Public ReadOnly Property Copyright() As String
            Get
                If mCopyright Is Nothing Then
                    Dim Attr As AssemblyCopyrightAttribute = CType(GetAttribute(GetType(AssemblyCopyrightAttribute)), AssemblyCopyrightAttribute)
                    If Attr Is Nothing Then
                        mCopyright = ""
                    Else
                        mCopyright = Attr.Copyright
                    End If
                End If
                Return mCopyright
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                If mDescription Is Nothing Then
                    Dim Attr As AssemblyDescriptionAttribute = CType(GetAttribute(GetType(AssemblyDescriptionAttribute)), AssemblyDescriptionAttribute)
                    If Attr Is Nothing Then
                        mDescription = ""
                    Else
                        mDescription = Attr.Description
                    End If
                End If
                Return mDescription
            End Get
        End Property

        Public ReadOnly Property DirectoryPath() As String
            Get
                ' The folder of the assembly's first module file, which is the folder the assembly
                ' was loaded from.
                Return System.IO.Path.GetDirectoryName(mAssembly.GetModules()(0).FullyQualifiedName)
            End Get
        End Property

        Public ReadOnly Property ProductName() As String
            Get
                If mProductName Is Nothing Then
                    Dim Attr As AssemblyProductAttribute = CType(GetAttribute(GetType(AssemblyProductAttribute)), AssemblyProductAttribute)
                    If Attr Is Nothing Then
                        mProductName = ""
                    Else
                        mProductName = Attr.Product
                    End If
                End If
                Return mProductName
            End Get
        End Property

        Public ReadOnly Property Title() As String
            Get
                If mTitle Is Nothing Then
                    Dim Attr As AssemblyTitleAttribute = CType(GetAttribute(GetType(AssemblyTitleAttribute)), AssemblyTitleAttribute)
                    If Attr Is Nothing Then
                        mTitle = ""
                    Else
                        mTitle = Attr.Title
                    End If
                End If
                Return mTitle
            End Get
        End Property

        Public ReadOnly Property Trademark() As String
            Get
                If mTrademark Is Nothing Then
                    Dim Attr As AssemblyTrademarkAttribute = CType(GetAttribute(GetType(AssemblyTrademarkAttribute)), AssemblyTrademarkAttribute)
                    If Attr Is Nothing Then
                        mTrademark = ""
                    Else
                        mTrademark = Attr.Trademark
                    End If
                End If
                Return mTrademark
            End Get
        End Property

        Public ReadOnly Property Version() As System.Version
            Get
                ' Read from the assembly name on every call, like AssemblyName, and not cached.
                Return mAssembly.GetName().Version
            End Get
        End Property

        Protected Function GetAttribute(ByVal AttributeType As System.Type) As Object
            ' Returns Nothing when there is no assembly or no matching attribute; with several
            ' matches, only the first is returned.
            If mAssembly IsNot Nothing Then
                Dim Attrs() As Object = mAssembly.GetCustomAttributes(AttributeType, True)
                If Attrs.Length > 0 Then
                    Return Attrs(0)
                End If
            End If
            Return Nothing
        End Function

    End Class

End Namespace
