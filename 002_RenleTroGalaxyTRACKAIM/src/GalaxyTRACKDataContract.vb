Option Strict On
Option Explicit On

' The GalaxyTRACK data service's contract, in the XmlSerializer form of Reference.vb: the operations
' GalaxyTRACKDataClient implements, each one's wrapped request (root element <Op>) and response
' (root element <Op>Response holding <Op>Result), and the reply and observation records.

''' <summary>The operations of the GalaxyTRACK data service.</summary>
Public Interface IGalaxyTRACKData
    ''' <summary>
    ''' Each method's return type matches the Result field of its Response class. For example,
    ''' GetPaintTable returns PaintedMasterRecord() like GetPaintTableResponse.GetPaintTableResult.
    ''' </summary>
    Function GetPaintRecordbyRoutedPart(ByVal PartNbrRouting As Integer, ByVal ColorCode As Integer) As PaintedMasterRecord
    Function GetPaintRecordbyPaintedPartColorCode(ByVal PartNbrPainted As Integer, ByVal ColorCode As Integer) As PaintedMasterRecord
    Function GetPaintRecordbyPaintedPart(ByVal PartNbrPainted As Integer) As PaintedMasterRecord
    Function GetColorsRecord(ByVal ColorCode As Integer) As ColorsRecord
    Function GetPaintTable() As PaintedMasterRecord()
    Function GetColorsTable() As ColorsRecord()
    Function GetVersion() As String
    ''' <summary>
    ''' The four arguments map, in the same order, to SetStationStatusRequest's fields with Order 0
    ''' to 3. UpTime travels as text in whatever form the caller formats it.
    ''' </summary>
    Function SetStationStatus(ByVal UpTime As String, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As StationReply
    ''' <summary>
    ''' The observation goes out as the single TagObs element of LogTagObservationRequest.
    ''' </summary>
    Function LogTagObservation(ByVal TagObs As TagObservation) As StationReply
    ''' <summary>
    ''' StationLogOn and StationLogOff take no arguments, so their requests serialise as empty root
    ''' elements.
    ''' </summary>
    Function StationLogOn() As StationReply
    Function StationLogOff() As StationReply
End Interface

''' <summary>
''' The XmlRoot name must equal the operation name exactly, including the lowercase "by", since XML
''' element names are case-sensitive. The namespace must also match the service's.
''' </summary>
<System.Xml.Serialization.XmlRootAttribute("GetPaintRecordbyRoutedPart", [Namespace]:="http://tempuri.org/")>  _
Public Class GetPaintRecordbyRoutedPartRequest
    ''' <summary>
    ''' XmlSerializer writes elements in Order sequence. Once one serialised member in a class sets
    ''' Order, every serialised member in that class must, or the serializer throws.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public PartNbrRouting As Integer

    <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
    Public ColorCode As Integer

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor. Declaring the two-argument one
    ''' removes the implicit default, so this one must stay.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Convenience constructor for the sending side. Its arguments fill the fields in element
    ''' order.
    ''' </summary>
    Public Sub New(ByVal PartNbrRouting As Integer, ByVal ColorCode As Integer)
        Me.PartNbrRouting = PartNbrRouting
        Me.ColorCode = ColorCode
    End Sub
End Class

''' <summary>
''' When the reply has no result element, XmlSerializer leaves GetPaintRecordbyRoutedPartResult as
''' Nothing, so callers must check it.
''' </summary>
<System.Xml.Serialization.XmlRootAttribute("GetPaintRecordbyRoutedPartResponse", [Namespace]:="http://tempuri.org/")>  _
Public Class GetPaintRecordbyRoutedPartResponse
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public GetPaintRecordbyRoutedPartResult As PaintedMasterRecord

    Public Sub New()
    End Sub
End Class

''' <summary>
''' Same shape as the routed-part request, keyed by the painted part number instead.
''' </summary>
<System.Xml.Serialization.XmlRootAttribute("GetPaintRecordbyPaintedPartColorCode", [Namespace]:="http://tempuri.org/")>  _
Public Class GetPaintRecordbyPaintedPartColorCodeRequest
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public PartNbrPainted As Integer

    <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
    Public ColorCode As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal PartNbrPainted As Integer, ByVal ColorCode As Integer)
        Me.PartNbrPainted = PartNbrPainted
        Me.ColorCode = ColorCode
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("GetPaintRecordbyPaintedPartColorCodeResponse", [Namespace]:="http://tempuri.org/")>  _
Public Class GetPaintRecordbyPaintedPartColorCodeResponse
    ''' <summary>
    ''' Nothing when the host returns no matching record.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public GetPaintRecordbyPaintedPartColorCodeResult As PaintedMasterRecord

    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("GetPaintRecordbyPaintedPart", [Namespace]:="http://tempuri.org/")>  _
Public Class GetPaintRecordbyPaintedPartRequest
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public PartNbrPainted As Integer

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds the single-field request for a lookup by painted part alone.
    ''' </summary>
    Public Sub New(ByVal PartNbrPainted As Integer)
        Me.PartNbrPainted = PartNbrPainted
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("GetPaintRecordbyPaintedPartResponse", [Namespace]:="http://tempuri.org/")>  _
Public Class GetPaintRecordbyPaintedPartResponse
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public GetPaintRecordbyPaintedPartResult As PaintedMasterRecord

    Public Sub New()
    End Sub
End Class

''' <summary>
''' Requests one colour by its code. The reply's GetColorsRecordResult is Nothing when the element
''' is absent.
''' </summary>
<System.Xml.Serialization.XmlRootAttribute("GetColorsRecord", [Namespace]:="http://tempuri.org/")>  _
Public Class GetColorsRecordRequest
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public ColorCode As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal ColorCode As Integer)
        Me.ColorCode = ColorCode
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("GetColorsRecordResponse", [Namespace]:="http://tempuri.org/")>  _
Public Class GetColorsRecordResponse
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public GetColorsRecordResult As ColorsRecord

    Public Sub New()
    End Sub
End Class

''' <summary>
''' Has no fields, so it serialises as an empty GetPaintTable element. The same holds for the other
''' argument-less requests.
''' </summary>
<System.Xml.Serialization.XmlRootAttribute("GetPaintTable", [Namespace]:="http://tempuri.org/")>  _
Public Class GetPaintTableRequest
    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("GetPaintTableResponse", [Namespace]:="http://tempuri.org/")>  _
Public Class GetPaintTableResponse
    ''' <summary>
    ''' XmlSerializer reads the array from child elements of GetPaintTableResult. A missing element
    ''' leaves the field Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public GetPaintTableResult As PaintedMasterRecord()

    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("GetColorsTable", [Namespace]:="http://tempuri.org/")>  _
Public Class GetColorsTableRequest
    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("GetColorsTableResponse", [Namespace]:="http://tempuri.org/")>  _
Public Class GetColorsTableResponse
    ''' <summary>
    ''' Like GetPaintTableResult, this field is Nothing when the element is missing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public GetColorsTableResult As ColorsRecord()

    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("GetVersion", [Namespace]:="http://tempuri.org/")>  _
Public Class GetVersionRequest
    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("GetVersionResponse", [Namespace]:="http://tempuri.org/")>  _
Public Class GetVersionResponse
    ''' <summary>
    ''' Version text exactly as the host sends it.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public GetVersionResult As String

    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("SetStationStatus", [Namespace]:="http://tempuri.org/")>  _
Public Class SetStationStatusRequest
    ''' <summary>
    ''' Text, not a TimeSpan, so the host receives it as written by the caller.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public UpTime As String

    <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
    Public IsEnabled As Boolean

    <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
    Public IsRunning As Boolean

    ''' <summary>
    ''' Last element of the request. Its position is fixed by Order:=3.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
    Public ReaderOnLine As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal UpTime As String, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean)
        Me.UpTime = UpTime
        Me.IsEnabled = IsEnabled
        Me.IsRunning = IsRunning
        Me.ReaderOnLine = ReaderOnLine
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("SetStationStatusResponse", [Namespace]:="http://tempuri.org/")>  _
Public Class SetStationStatusResponse
    ''' <summary>
    ''' The host's StationReply, or Nothing if the reply has no result element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public SetStationStatusResult As StationReply

    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("LogTagObservation", [Namespace]:="http://tempuri.org/")>  _
Public Class LogTagObservationRequest
    ''' <summary>
    ''' Holds the observation object itself, serialised under the LogTagObservation root.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public TagObs As TagObservation

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Stores the reference without copying. Changes made to the observation before the request is
    ''' sent will appear in the message, which is what Clone is for.
    ''' </summary>
    Public Sub New(ByVal TagObs As TagObservation)
        Me.TagObs = TagObs
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("LogTagObservationResponse", [Namespace]:="http://tempuri.org/")>  _
Public Class LogTagObservationResponse
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public LogTagObservationResult As StationReply

    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("StationLogOn", [Namespace]:="http://tempuri.org/")>  _
Public Class StationLogOnRequest
    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("StationLogOnResponse", [Namespace]:="http://tempuri.org/")>  _
Public Class StationLogOnResponse
    ''' <summary>
    ''' Log-on and log-off answers share StationReply with status and observation replies.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public StationLogOnResult As StationReply

    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("StationLogOff", [Namespace]:="http://tempuri.org/")>  _
Public Class StationLogOffRequest
    Public Sub New()
    End Sub
End Class

<System.Xml.Serialization.XmlRootAttribute("StationLogOffResponse", [Namespace]:="http://tempuri.org/")>  _
Public Class StationLogOffResponse
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public StationLogOffResult As StationReply

    Public Sub New()
    End Sub
End Class

''' <summary>
''' The host's answer to log-on, log-off, station status and tag observations. CurrentTime is the
''' host clock, sent only when CurrentTimeSpecified is True.
''' </summary>
<System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTRACK.AIM")>  _
Public Class StationReply
    ''' <summary>
    ''' Backing field for CurrentTime. It stays Date.MinValue when the host omits the element.
    ''' </summary>
    Private currentTimeField As Date

    ''' <summary>
    ''' Backing field for CurrentTimeSpecified.
    ''' </summary>
    Private currentTimeFieldSpecified As Boolean

    ''' <summary>
    ''' Read this only when CurrentTimeSpecified is True; otherwise it holds the default
    ''' Date.MinValue.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public Property CurrentTime() As Date
        Get
            Return Me.currentTimeField
        End Get
        Set
            Me.currentTimeField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer's "Specified" convention: it sets this to True when CurrentTime is present in
    ''' the reply, and writes CurrentTime only when this is True. XmlIgnore keeps it from becoming
    ''' an element itself.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property CurrentTimeSpecified() As Boolean
        Get
            Return Me.currentTimeFieldSpecified
        End Get
        Set
            Me.currentTimeFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Comes after CurrentTime in the reply, per Order:=1.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
    Public IsError As Boolean
End Class

''' <summary>
''' One reading of a tag at a station, as the program reports it to the host.
''' </summary>
<System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:RenleTro/GalaxyTRACK/AIM")>  _
Public Class TagObservation
    Inherits HostMessage

    ''' <summary>
    ''' The numbers are fixed because TagObservationStore saves Type as an int and casts it back.
    ''' XmlSerializer writes the member name, so Type must hold one of these three values to be
    ''' serialised.
    ''' </summary>
    Public Enum ObservationType
        ReadUntaggedDataTag = 1
        Verified = 2
        Ship = 3
    End Enum

    ''' <summary>
    ''' Serialised as an XML dateTime, in the order set by Order:=0.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public ObservationTime As Date

    <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
    Public TagData As String

    <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
    Public StationId As String

    ''' <summary>
    ''' Stored as an int column by TagObservationStore, like ReadCount.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
    Public AntennaId As Integer

    <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
    Public ReadCount As Integer

    ''' <summary>
    ''' Goes out as the member name, for example Verified rather than 2.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
    Public Type As ObservationType

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The argument order matches both the element order and the column order that
    ''' TagObservationStore.GetOldest reads back.
    ''' </summary>
    Public Sub New(ByVal ObservationTime As Date, ByVal TagData As String, ByVal StationId As String, ByVal AntennaId As Integer, ByVal ReadCount As Integer, ByVal Type As ObservationType)
        Me.ObservationTime = ObservationTime
        Me.TagData = TagData
        Me.StationId = StationId
        Me.AntennaId = AntennaId
        Me.ReadCount = ReadCount
        Me.Type = Type
    End Sub

    ''' <summary>
    ''' Shallow copy made by MemberwiseClone. Since every field is a value or an immutable string,
    ''' setting TagData on the clone leaves the original unchanged.
    ''' </summary>
    Public Function Clone() As TagObservation
        Return DirectCast(MemberwiseClone(), TagObservation)
    End Function
End Class
