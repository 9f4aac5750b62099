#If _MyType = "Empty" Then

Imports System.Reflection 
Imports System.IO 

Namespace My
    Public Class AssyInfo
        '*****************************************************************
        '* Internal Fields
        '*****************************************************************
        Private mAppName As String
        Protected mAssembly As System.Reflection.Assembly
        Protected mAssemblyName As String
        Protected mCompanyName As String
        Protected mCopyright As String
        Protected mDescription As String
        Protected mDirectoryPath As String
        Protected mProductName As String
        Protected mTitle As String
        Protected mTrademark As String
        Protected mVersion As Version

        Private Shared mDefaultInstance As New AppBase

        Public Sub New()
            mAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        End Sub

        '*****************************************************************
        '* Public Properties
        '*****************************************************************
        Public Shared ReadOnly Property [Default]() As AppBase
            Get
                Return mDefaultInstance
            End Get
        End Property
        Public ReadOnly Property AssemblyName() As String
            Get
                Dim RetVal As String = AppDomain.CurrentDomain.FriendlyName
                RetVal = Path.GetFileNameWithoutExtension(RetVal)
                Return RetVal
            End Get
        End Property
        Public ReadOnly Property CompanyName() As String
            Get
                If mCompanyName Is Nothing Then
                    Dim att As AssemblyCompanyAttribute = CType(GetAttribute(GetType(AssemblyCompanyAttribute)), AssemblyCompanyAttribute)
                    If att Is Nothing Then
                        mCompanyName = ""
                    Else
                        mCompanyName = att.Company
                    End If
                End If
                Return mCompanyName
            End Get
        End Property

        Public ReadOnly Property Copyright() As String
            Get
                If Me.mCopyright Is Nothing Then
                    Dim att As System.Reflection.AssemblyCopyrightAttribute = CType(GetAttribute(GetType(System.Reflection.AssemblyCopyrightAttribute)), System.Reflection.AssemblyCopyrightAttribute)
                    If att Is Nothing Then
                        Me.mCopyright = ""
                    Else
                        Me.mCopyright = att.Copyright
                    End If
                End If
                Return Me.mCopyright
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                If Me.mDescription Is Nothing Then
                    Dim att As System.Reflection.AssemblyDescriptionAttribute = CType(GetAttribute(GetType(System.Reflection.AssemblyDescriptionAttribute)), System.Reflection.AssemblyDescriptionAttribute)
                    If att Is Nothing Then
                        Me.mDescription = ""
                    Else
                        Me.mDescription = att.Description
                    End If
                End If
                Return Me.mDescription
            End Get
        End Property

        Public ReadOnly Property DirectoryPath() As String
            Get
                Return Path.GetDirectoryName(Me.mAssembly.GetModules()(0).FullyQualifiedName)
            End Get
        End Property

        Public ReadOnly Property ProductName() As String
            Get
                If Me.mProductName Is Nothing Then
                    Dim att As System.Reflection.AssemblyProductAttribute = CType(GetAttribute(GetType(System.Reflection.AssemblyProductAttribute)), System.Reflection.AssemblyProductAttribute)
                    If att Is Nothing Then
                        Me.mProductName = ""
                    Else
                        Me.mProductName = att.Product
                    End If
                End If
                Return Me.mProductName
            End Get
        End Property

        Public ReadOnly Property Title() As String
            Get
                If Me.mTitle Is Nothing Then
                    Dim att As System.Reflection.AssemblyTitleAttribute = CType(GetAttribute(GetType(System.Reflection.AssemblyTitleAttribute)), System.Reflection.AssemblyTitleAttribute)
                    If att Is Nothing Then
                        Me.mTitle = ""
                    Else
                        Me.mTitle = att.Title
                    End If
                End If
                Return Me.mTitle
            End Get
        End Property

        Public ReadOnly Property Trademark() As String
            Get
                If Me.mTrademark Is Nothing Then
                    Dim att As System.Reflection.AssemblyTrademarkAttribute = CType(GetAttribute(GetType(System.Reflection.AssemblyTrademarkAttribute)), System.Reflection.AssemblyTrademarkAttribute)
                    If att Is Nothing Then
                        Me.mTrademark = ""
                    Else
                        Me.mTrademark = att.Trademark
                    End If
                End If
                Return Me.mTrademark
            End Get
        End Property


        Public ReadOnly Property Version() As System.Version
            Get
                Return Me.mAssembly.GetName.Version
            End Get
        End Property
        '*****************************************************************
        '* Internal Methods
        '*****************************************************************
        Protected Function GetAttribute(ByVal AttributeType As Type) As Object
            If Not Me.mAssembly Is Nothing Then
                Dim attributes() As System.Object = Me.mAssembly.GetCustomAttributes(AttributeType, True)
                If attributes.Length > 0 Then
                    Return attributes(0)
                End If
            End If
            Return Nothing
        End Function
    End Class
End Namespace

#End If
