
''' <summary>
''' Client proxy for the IGalaxyTRACKData service contract, letting callers use each remote
''' operation as an ordinary method call. Each public method packs its arguments into a request
''' object. It passes that object to a private overload of the same name, which hands it to the base
''' class Invoke along with the operation's action, reply action, wrapping flags and the extra
''' HostMessage type. The public method then returns the single result property of the response. The
''' parameterless constructor pairs a default SOAP 1.1 over HTTP binding with the shared
''' EndpointAddress field. Both construction paths end in addProtectionRequirements, which registers
''' signing and encryption requirements for every action, but only for bindings that pass
''' IsSecureMessageBinding.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class GalaxyTRACKDataClient
    Inherits RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData)
    Implements IGalaxyTRACKData
    
    ''' <summary>
    ''' Shared and not ReadOnly, so any code can reassign it. The parameterless constructor reads it
    ''' each time it runs, so a new value only changes the target of clients constructed afterwards.
    ''' </summary>
    Public Shared EndpointAddress As System.ServiceModel.EndpointAddress = New System.ServiceModel.EndpointAddress("http://localhost:14221/GalaxyTRACK/GalaxyTRACKData_mobile")
    
    'CF CHANGE BEGIN
    Public Sub New()
        ' CreateDefaultBinding runs once per construction, so each client built this way gets its
        ' own new binding object rather than sharing one.
        Me.New(CreateDefaultBinding(), EndpointAddress)
    End Sub
    
    ''' <summary>
    ''' Use this constructor to reach a different host or use a different binding. Protection
    ''' requirements are applied only when the supplied binding passes IsSecureMessageBinding.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        ' VB requires MyBase.New to be the first statement of a constructor, so the base class is
        ' fully set up with this binding and address before addProtectionRequirements adds
        ' anything to Parameters.
        MyBase.New(binding, remoteAddress)
        addProtectionRequirements(binding)
    End Sub
    
    ''' <summary>
    ''' Each private overload follows the same pattern. Action is the SOAP action sent with the
    ''' request, and ReplyAction is the action expected on the reply; both must match the service's
    ''' contract exactly or the call fails. ExtraTypes names HostMessage as an additional type the
    ''' serializer must know. Both wrapped flags mean the parameters and the result travel inside an
    ''' element named after the operation.
    ''' </summary>
    Private Function GetPaintRecordbyRoutedPart(ByVal request As GetPaintRecordbyRoutedPartRequest) As GetPaintRecordbyRoutedPartResponse
        Return Me.Invoke(Of GetPaintRecordbyRoutedPartRequest, GetPaintRecordbyRoutedPartResponse)(New RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData).CFInvokeInfo() With {.Action = "http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyRoutedPart", .ExtraTypes = New System.Type(0) {GetType(HostMessage)}, .RequestIsWrapped = true, .ReplyAction = "http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyRoutedPartResponse", .ResponseIsWrapped = true}, request)
    End Function
    
    ''' <summary>
    ''' The public form hides the request/response wrappers. For example,
    ''' GetPaintRecordbyRoutedPart(5, 3) builds a request holding 5 and 3, sends it, and returns the
    ''' PaintedMasterRecord from the response's result property.
    ''' </summary>
    Public Function GetPaintRecordbyRoutedPart(ByVal PartNbrRouting As Integer, ByVal ColorCode As Integer) As PaintedMasterRecord Implements IGalaxyTRACKData.GetPaintRecordbyRoutedPart
        Dim inValue As GetPaintRecordbyRoutedPartRequest = New GetPaintRecordbyRoutedPartRequest(PartNbrRouting, ColorCode)
        Dim retVal As GetPaintRecordbyRoutedPartResponse = Me.GetPaintRecordbyRoutedPart(inValue)
        Return retVal.GetPaintRecordbyRoutedPartResult
    End Function
    
    Private Function GetPaintRecordbyPaintedPartColorCode(ByVal request As GetPaintRecordbyPaintedPartColorCodeRequest) As GetPaintRecordbyPaintedPartColorCodeResponse
        ' The reply action literal is split across two lines and joined with &. The joined value
        ' is one unbroken string ending in Response, like the other reply actions, so any edit
        ' must keep the two pieces contiguous.
        Return Me.Invoke(Of GetPaintRecordbyPaintedPartColorCodeRequest, GetPaintRecordbyPaintedPartColorCodeResponse)(New RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData).CFInvokeInfo() With {.Action = "http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPartColorCode", .ExtraTypes = New System.Type(0) {GetType(HostMessage)}, .RequestIsWrapped = true, .ReplyAction = "http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPartColorCodeRespon" & _
                                                                                                                                                               "se", .ResponseIsWrapped = true}, request)
    End Function
    
    ''' <summary>
    ''' Same shape as GetPaintRecordbyRoutedPart, but keyed by the painted part number plus color
    ''' code. The argument order passed to the request constructor must match that constructor's
    ''' parameter order, since both are Integer and a swap would not be caught.
    ''' </summary>
    Public Function GetPaintRecordbyPaintedPartColorCode(ByVal PartNbrPainted As Integer, ByVal ColorCode As Integer) As PaintedMasterRecord Implements IGalaxyTRACKData.GetPaintRecordbyPaintedPartColorCode
        Dim inValue As GetPaintRecordbyPaintedPartColorCodeRequest = New GetPaintRecordbyPaintedPartColorCodeRequest(PartNbrPainted, ColorCode)
        Dim retVal As GetPaintRecordbyPaintedPartColorCodeResponse = Me.GetPaintRecordbyPaintedPartColorCode(inValue)
        Return retVal.GetPaintRecordbyPaintedPartColorCodeResult
    End Function
    
    Private Function GetPaintRecordbyPaintedPart(ByVal request As GetPaintRecordbyPaintedPartRequest) As GetPaintRecordbyPaintedPartResponse
        Return Me.Invoke(Of GetPaintRecordbyPaintedPartRequest, GetPaintRecordbyPaintedPartResponse)(New RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData).CFInvokeInfo() With {.Action = "http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPart", .ExtraTypes = New System.Type(0) {GetType(HostMessage)}, .RequestIsWrapped = true, .ReplyAction = "http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPartResponse", .ResponseIsWrapped = true}, request)
    End Function
    
    ''' <summary>
    ''' Single-argument lookup by painted part number only. It goes to a different action from the
    ''' two-argument form, so the server sees these as separate operations.
    ''' </summary>
    Public Function GetPaintRecordbyPaintedPart(ByVal PartNbrPainted As Integer) As PaintedMasterRecord Implements IGalaxyTRACKData.GetPaintRecordbyPaintedPart
        Dim inValue As GetPaintRecordbyPaintedPartRequest = New GetPaintRecordbyPaintedPartRequest(PartNbrPainted)
        Dim retVal As GetPaintRecordbyPaintedPartResponse = Me.GetPaintRecordbyPaintedPart(inValue)
        Return retVal.GetPaintRecordbyPaintedPartResult
    End Function
    
    Private Function GetColorsRecord(ByVal request As GetColorsRecordRequest) As GetColorsRecordResponse
        Return Me.Invoke(Of GetColorsRecordRequest, GetColorsRecordResponse)(New RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData).CFInvokeInfo() With {.Action = "http://tempuri.org/IGalaxyTRACKData/GetColorsRecord", .ExtraTypes = New System.Type(0) {GetType(HostMessage)}, .RequestIsWrapped = true, .ReplyAction = "http://tempuri.org/IGalaxyTRACKData/GetColorsRecordResponse", .ResponseIsWrapped = true}, request)
    End Function
    
    ''' <summary>
    ''' Looks up one ColorsRecord by its integer color code and returns whatever the response's
    ''' result property holds.
    ''' </summary>
    Public Function GetColorsRecord(ByVal ColorCode As Integer) As ColorsRecord Implements IGalaxyTRACKData.GetColorsRecord
        Dim inValue As GetColorsRecordRequest = New GetColorsRecordRequest(ColorCode)
        Dim retVal As GetColorsRecordResponse = Me.GetColorsRecord(inValue)
        Return retVal.GetColorsRecordResult
    End Function
    
    Private Function GetPaintTable(ByVal request As GetPaintTableRequest) As GetPaintTableResponse
        Return Me.Invoke(Of GetPaintTableRequest, GetPaintTableResponse)(New RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData).CFInvokeInfo() With {.Action = "http://tempuri.org/IGalaxyTRACKData/GetPaintTable", .ExtraTypes = New System.Type(0) {GetType(HostMessage)}, .RequestIsWrapped = true, .ReplyAction = "http://tempuri.org/IGalaxyTRACKData/GetPaintTableResponse", .ResponseIsWrapped = true}, request)
    End Function
    
    ''' <summary>
    ''' The request carries no fields. The whole result comes back as one array in a single reply,
    ''' so its size grows with the table on the server.
    ''' </summary>
    Public Function GetPaintTable() As PaintedMasterRecord() Implements IGalaxyTRACKData.GetPaintTable
        Dim inValue As GetPaintTableRequest = New GetPaintTableRequest()
        Dim retVal As GetPaintTableResponse = Me.GetPaintTable(inValue)
        Return retVal.GetPaintTableResult
    End Function
    
    Private Function GetColorsTable(ByVal request As GetColorsTableRequest) As GetColorsTableResponse
        Return Me.Invoke(Of GetColorsTableRequest, GetColorsTableResponse)(New RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData).CFInvokeInfo() With {.Action = "http://tempuri.org/IGalaxyTRACKData/GetColorsTable", .ExtraTypes = New System.Type(0) {GetType(HostMessage)}, .RequestIsWrapped = true, .ReplyAction = "http://tempuri.org/IGalaxyTRACKData/GetColorsTableResponse", .ResponseIsWrapped = true}, request)
    End Function
    
    ''' <summary>
    ''' Like GetPaintTable, this sends an empty request and returns all ColorsRecord entries as one
    ''' array.
    ''' </summary>
    Public Function GetColorsTable() As ColorsRecord() Implements IGalaxyTRACKData.GetColorsTable
        Dim inValue As GetColorsTableRequest = New GetColorsTableRequest()
        Dim retVal As GetColorsTableResponse = Me.GetColorsTable(inValue)
        Return retVal.GetColorsTableResult
    End Function
    
    Private Function GetVersion(ByVal request As GetVersionRequest) As GetVersionResponse
        Return Me.Invoke(Of GetVersionRequest, GetVersionResponse)(New RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData).CFInvokeInfo() With {.Action = "http://tempuri.org/IGalaxyTRACKData/GetVersion", .ExtraTypes = New System.Type(0) {GetType(HostMessage)}, .RequestIsWrapped = true, .ReplyAction = "http://tempuri.org/IGalaxyTRACKData/GetVersionResponse", .ResponseIsWrapped = true}, request)
    End Function
    
    ''' <summary>
    ''' Returns the server's version as a plain string, taken directly from the response with no
    ''' parsing.
    ''' </summary>
    Public Function GetVersion() As String Implements IGalaxyTRACKData.GetVersion
        Dim inValue As GetVersionRequest = New GetVersionRequest()
        Dim retVal As GetVersionResponse = Me.GetVersion(inValue)
        Return retVal.GetVersionResult
    End Function
    
    Private Function SetStationStatus(ByVal request As SetStationStatusRequest) As SetStationStatusResponse
        Return Me.Invoke(Of SetStationStatusRequest, SetStationStatusResponse)(New RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData).CFInvokeInfo() With {.Action = "http://tempuri.org/IGalaxyTRACKData/SetStationStatus", .ExtraTypes = New System.Type(0) {GetType(HostMessage)}, .RequestIsWrapped = true, .ReplyAction = "http://tempuri.org/IGalaxyTRACKData/SetStationStatusResponse", .ResponseIsWrapped = true}, request)
    End Function
    
    ''' <summary>
    ''' UpTime is passed as a String, unchanged, so its format is whatever the caller supplies. The
    ''' three Boolean flags are positional, and swapping two of them would compile without error.
    ''' </summary>
    Public Function SetStationStatus(ByVal UpTime As String, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As StationReply Implements IGalaxyTRACKData.SetStationStatus
        Dim inValue As SetStationStatusRequest = New SetStationStatusRequest(UpTime, IsEnabled, IsRunning, ReaderOnLine)
        Dim retVal As SetStationStatusResponse = Me.SetStationStatus(inValue)
        Return retVal.SetStationStatusResult
    End Function
    
    Private Function LogTagObservation(ByVal request As LogTagObservationRequest) As LogTagObservationResponse
        Return Me.Invoke(Of LogTagObservationRequest, LogTagObservationResponse)(New RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData).CFInvokeInfo() With {.Action = "http://tempuri.org/IGalaxyTRACKData/LogTagObservation", .ExtraTypes = New System.Type(0) {GetType(HostMessage)}, .RequestIsWrapped = true, .ReplyAction = "http://tempuri.org/IGalaxyTRACKData/LogTagObservationResponse", .ResponseIsWrapped = true}, request)
    End Function
    
    ''' <summary>
    ''' The TagObservation object is placed in the request as is and serialized with it. The
    ''' StationReply from the server is returned to the caller.
    ''' </summary>
    Public Function LogTagObservation(ByVal TagObs As TagObservation) As StationReply Implements IGalaxyTRACKData.LogTagObservation
        Dim inValue As LogTagObservationRequest = New LogTagObservationRequest(TagObs)
        Dim retVal As LogTagObservationResponse = Me.LogTagObservation(inValue)
        Return retVal.LogTagObservationResult
    End Function
    
    Private Function StationLogOn(ByVal request As StationLogOnRequest) As StationLogOnResponse
        Return Me.Invoke(Of StationLogOnRequest, StationLogOnResponse)(New RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData).CFInvokeInfo() With {.Action = "http://tempuri.org/IGalaxyTRACKData/StationLogOn", .ExtraTypes = New System.Type(0) {GetType(HostMessage)}, .RequestIsWrapped = true, .ReplyAction = "http://tempuri.org/IGalaxyTRACKData/StationLogOnResponse", .ResponseIsWrapped = true}, request)
    End Function
    
    ''' <summary>
    ''' Neither StationLogOn nor StationLogOff sends any arguments. Both return the server's
    ''' StationReply without checking it here.
    ''' </summary>
    Public Function StationLogOn() As StationReply Implements IGalaxyTRACKData.StationLogOn
        Dim inValue As StationLogOnRequest = New StationLogOnRequest()
        Dim retVal As StationLogOnResponse = Me.StationLogOn(inValue)
        Return retVal.StationLogOnResult
    End Function
    
    Private Function StationLogOff(ByVal request As StationLogOffRequest) As StationLogOffResponse
        Return Me.Invoke(Of StationLogOffRequest, StationLogOffResponse)(New RenleTro.GalaxyTRACK.AIM.Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTRACKData).CFInvokeInfo() With {.Action = "http://tempuri.org/IGalaxyTRACKData/StationLogOff", .ExtraTypes = New System.Type(0) {GetType(HostMessage)}, .RequestIsWrapped = true, .ReplyAction = "http://tempuri.org/IGalaxyTRACKData/StationLogOffResponse", .ResponseIsWrapped = true}, request)
    End Function
    
    Public Function StationLogOff() As StationReply Implements IGalaxyTRACKData.StationLogOff
        Dim inValue As StationLogOffRequest = New StationLogOffRequest()
        Dim retVal As StationLogOffResponse = Me.StationLogOff(inValue)
        Return retVal.StationLogOffResult
    End Function
    
    ''' <summary>
    ''' Shared, so it can be called without an instance, for example to build a binding to pass to
    ''' the two-argument constructor. Elements are added encoder first and transport last, since a
    ''' custom binding needs its transport element at the end. Soap11 with UTF-8 text encoding
    ''' carries no WS-Addressing. The binding holds no security element.
    ''' </summary>
    Public Shared Function CreateDefaultBinding() As System.ServiceModel.Channels.Binding
        Dim ret As System.ServiceModel.Channels.CustomBinding = New System.ServiceModel.Channels.CustomBinding
        ret.Elements.Add(New System.ServiceModel.Channels.TextMessageEncodingBindingElement(System.ServiceModel.Channels.MessageVersion.Soap11, System.Text.Encoding.UTF8))
        ret.Elements.Add(New System.ServiceModel.Channels.HttpTransportBindingElement)
        Return ret
    End Function
    
    ''' <summary>
    ''' Builds one ChannelProtectionRequirements object covering every operation of the contract.
    ''' Each action string is passed twice, once with a signature collection and once with an
    ''' encryption collection, always with true as the third argument.
    ''' </summary>
    Private Sub addProtectionRequirements(ByVal binding As System.ServiceModel.Channels.Binding)
        ' For a binding that does not pass IsSecureMessageBinding, the method returns before
        ' anything is created, so Parameters gets no requirements at all.
        If Not IsSecureMessageBinding(binding) Then
            Return
        End If
        Dim requirements1 As System.ServiceModel.Security.ChannelProtectionRequirements = New System.ServiceModel.Security.ChannelProtectionRequirements
        ' Request actions go into the Incoming collections. Adding a new operation to this client
        ' means adding its request action here and its reply action in the Else branch below, or
        ' its messages get no entry.
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyRoutedPart", requirements1.IncomingSignatureParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyRoutedPart", requirements1.IncomingEncryptionParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPartColorCode", requirements1.IncomingSignatureParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPartColorCode", requirements1.IncomingEncryptionParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPart", requirements1.IncomingSignatureParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPart", requirements1.IncomingEncryptionParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetColorsRecord", requirements1.IncomingSignatureParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetColorsRecord", requirements1.IncomingEncryptionParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintTable", requirements1.IncomingSignatureParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintTable", requirements1.IncomingEncryptionParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetColorsTable", requirements1.IncomingSignatureParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetColorsTable", requirements1.IncomingEncryptionParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetVersion", requirements1.IncomingSignatureParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetVersion", requirements1.IncomingEncryptionParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/SetStationStatus", requirements1.IncomingSignatureParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/SetStationStatus", requirements1.IncomingEncryptionParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/LogTagObservation", requirements1.IncomingSignatureParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/LogTagObservation", requirements1.IncomingEncryptionParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/StationLogOn", requirements1.IncomingSignatureParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/StationLogOn", requirements1.IncomingEncryptionParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/StationLogOff", requirements1.IncomingSignatureParts, true)
        ApplyProtection("http://tempuri.org/IGalaxyTRACKData/StationLogOff", requirements1.IncomingEncryptionParts, true)
        ' When the binding's message version has no addressing, as with the Soap11 default, "*" is
        ' registered for all outgoing parts instead of listing each reply action.
        If (binding.MessageVersion.Addressing Is System.ServiceModel.Channels.AddressingVersion.None) Then
            ApplyProtection("*", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("*", requirements1.OutgoingEncryptionParts, true)
        Else
            ' With addressing present, each operation's reply action is listed for both signing
            ' and encryption. The list mirrors the ReplyAction strings in the private Invoke
            ' overloads, so a renamed reply action must change in both places.
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyRoutedPartResponse", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyRoutedPartResponse", requirements1.OutgoingEncryptionParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPartColorCodeResponse", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPartColorCodeResponse", requirements1.OutgoingEncryptionParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPartResponse", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintRecordbyPaintedPartResponse", requirements1.OutgoingEncryptionParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetColorsRecordResponse", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetColorsRecordResponse", requirements1.OutgoingEncryptionParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintTableResponse", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetPaintTableResponse", requirements1.OutgoingEncryptionParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetColorsTableResponse", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetColorsTableResponse", requirements1.OutgoingEncryptionParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetVersionResponse", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/GetVersionResponse", requirements1.OutgoingEncryptionParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/SetStationStatusResponse", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/SetStationStatusResponse", requirements1.OutgoingEncryptionParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/LogTagObservationResponse", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/LogTagObservationResponse", requirements1.OutgoingEncryptionParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/StationLogOnResponse", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/StationLogOnResponse", requirements1.OutgoingEncryptionParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/StationLogOffResponse", requirements1.OutgoingSignatureParts, true)
            ApplyProtection("http://tempuri.org/IGalaxyTRACKData/StationLogOffResponse", requirements1.OutgoingEncryptionParts, true)
        End If
        ' The requirements are added only after both the incoming and outgoing collections are
        ' filled. Since each constructor calls this once, each client instance adds at most one
        ' such object.
        Parameters.Add(requirements1)
    End Sub
    'CF CHANGE END
End Class
