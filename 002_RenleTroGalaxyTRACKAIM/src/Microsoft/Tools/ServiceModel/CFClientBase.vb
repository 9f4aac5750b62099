Option Strict On
Option Explicit On

Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Xml
Imports System.Xml.Serialization

Namespace Microsoft.Tools.ServiceModel

    ''' <summary>
    ''' Base of the generated service proxies: sends each request as a SOAP message whose body the
    ''' XmlSerializer writes, over a request channel of the proxy's binding, and reads the reply body
    ''' back the same way. A SOAP fault in the reply becomes a CFFaultException.
    ''' </summary>
    Public Class CFClientBase(Of TChannel As Class)

        ''' <summary>How long one request may take before it fails, so a silent host does not hold the caller.</summary>
        Public Shared ReadOnly SendTimeout As TimeSpan = TimeSpan.FromSeconds(10)

        Private ReadOnly mBinding As Binding
        Private ReadOnly mRemoteAddress As EndpointAddress
        Private ReadOnly mParameters As New BindingParameterCollection()
        Private mFactory As IChannelFactory(Of IRequestChannel)

        ''' <summary>How one operation's messages are named and wrapped.</summary>
        Public Class CFInvokeInfo
            Public Action As String
            Public ReplyAction As String
            Public RequestIsWrapped As Boolean
            Public ResponseIsWrapped As Boolean
            Public ExtraTypes As Type()
        End Class

        Protected Sub New(ByVal binding As Binding, ByVal remoteAddress As EndpointAddress)
            mBinding = binding
            mRemoteAddress = remoteAddress
        End Sub

        ''' <summary>Binding parameters (such as protection requirements) the channel factory is built with.</summary>
        Protected ReadOnly Property Parameters As BindingParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        Protected Function Invoke(Of TRequest, TResponse)(ByVal info As CFInvokeInfo, ByVal request As TRequest) As TResponse
            ' Built on first use, after the derived constructor has added its parameters.
            If mFactory Is Nothing Then
                mFactory = mBinding.BuildChannelFactory(Of IRequestChannel)(mParameters)
                mFactory.Open(SendTimeout)
            End If
            Dim Channel As IRequestChannel = mFactory.CreateChannel(mRemoteAddress)
            Try
                Channel.Open(SendTimeout)
                Dim RequestMessage As Message = Message.CreateMessage(mBinding.MessageVersion, info.Action, New XmlSerializerBodyWriter(request, info.ExtraTypes))
                Using Reply As Message = Channel.Request(RequestMessage, SendTimeout)
                    If Reply.IsFault Then
                        Dim Fault As MessageFault = MessageFault.CreateFault(Reply, Integer.MaxValue)
                        Throw New CFFaultException(Fault.Reason.GetMatchingTranslation().Text)
                    End If
                    Using Body As XmlDictionaryReader = Reply.GetReaderAtBodyContents()
                        Return DirectCast(New XmlSerializer(GetType(TResponse), info.ExtraTypes).Deserialize(Body), TResponse)
                    End Using
                End Using
            Finally
                If Channel.State = CommunicationState.Opened Then Channel.Close() Else Channel.Abort()
            End Try
        End Function

        ''' <summary>True for a binding that signs or encrypts its messages.</summary>
        Protected Shared Function IsSecureMessageBinding(ByVal binding As Binding) As Boolean
            Return binding.CreateBindingElements().Find(Of SecurityBindingElement)() IsNot Nothing
        End Function

        ''' <summary>Asks for the whole body of the action's messages to be protected.</summary>
        Protected Shared Sub ApplyProtection(ByVal action As String, ByVal parts As Security.ScopedMessagePartSpecification, ByVal protect As Boolean)
            If protect Then parts.AddParts(New Security.MessagePartSpecification(True), action)
        End Sub

        ''' <summary>Writes a message body with the XmlSerializer.</summary>
        Private Class XmlSerializerBodyWriter
            Inherits BodyWriter

            Private ReadOnly mBody As Object
            Private ReadOnly mExtraTypes As Type()

            Public Sub New(ByVal body As Object, ByVal extraTypes As Type())
                MyBase.New(True)
                mBody = body
                mExtraTypes = extraTypes
            End Sub

            Protected Overrides Sub OnWriteBodyContents(ByVal writer As XmlDictionaryWriter)
                Call New XmlSerializer(mBody.GetType(), mExtraTypes).Serialize(writer, mBody)
            End Sub
        End Class
    End Class

End Namespace
