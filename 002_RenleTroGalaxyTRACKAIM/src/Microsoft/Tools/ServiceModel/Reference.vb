' Defines client-side types for XML messages exchanged with a service: an exception carrying fault
' text, an empty base message type, and a record of five integer values. PaintedMasterRecord pairs
' each value with a Specified flag that XmlSerializer checks to decide whether the element is
' written. Its Order settings fix the element sequence. Option Strict and Explicit require
' declared variables and explicit narrowing conversions.
Option Strict On
Option Explicit On


Namespace Microsoft.Tools.ServiceModel
    
    ''' <summary>
    ''' Lets callers catch a service fault as a communication error and still read its text;
    ''' FaultMessage returns whatever the constructor received, Nothing included.
    ''' </summary>
    Public Class CFFaultException
        Inherits System.ServiceModel.CommunicationException

        Private _faultMessage As String

        Public Sub New(ByVal faultMessage As String)
            _faultMessage = faultMessage
        End Sub

        Public ReadOnly Property FaultMessage() As String
            Get
                Return _faultMessage
            End Get
        End Property


    End Class

End Namespace


''' <summary>
''' Empty base type whose XmlInclude lets XmlSerializer accept and emit TagObservation instances
''' where a HostMessage is declared, marking them with an xsi:type attribute.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("NetCFSvcUtil", "3.5.0.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="urn:RenleTro/GalaxyTRACK/AIM"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(TagObservation))>  _
Public Class HostMessage
    
End Class

''' <summary>
''' This record sits in a different XML namespace from HostMessage, so incoming elements must carry
''' that namespace to be read into it.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("NetCFSvcUtil", "3.5.0.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTRACK.AIM")>  _
Public Class PaintedMasterRecord
    
    ''' <summary>
    ''' XmlSerializer writes each value element only when its Specified flag is true, and sets the
    ''' flag to true when it reads the element.
    ''' </summary>
    Private colorCodeField As Integer
    
    Private colorCodeFieldSpecified As Boolean
    
    Private partNbrPaintedField As Integer
    
    Private partNbrPaintedFieldSpecified As Boolean
    
    Private partNbrRoutingField As Integer
    
    Private partNbrRoutingFieldSpecified As Boolean
    
    Private recordIdField As Integer
    
    Private recordIdFieldSpecified As Boolean
    
    Private statusField As Integer
    
    Private statusFieldSpecified As Boolean
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
    Public Property ColorCode() As Integer
        Get
            Return Me.colorCodeField
        End Get
        Set
            ' Setting the value alone does not make it serialize; unless ColorCodeSpecified is
            ' also true, a ColorCode of 5 is left out of the output.
            Me.colorCodeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ColorCodeSpecified() As Boolean
        Get
            Return Me.colorCodeFieldSpecified
        End Get
        Set
            Me.colorCodeFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
    Public Property PartNbrPainted() As Integer
        Get
            Return Me.partNbrPaintedField
        End Get
        Set
            Me.partNbrPaintedField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property PartNbrPaintedSpecified() As Boolean
        Get
            Return Me.partNbrPaintedFieldSpecified
        End Get
        Set
            Me.partNbrPaintedFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
    Public Property PartNbrRouting() As Integer
        Get
            Return Me.partNbrRoutingField
        End Get
        Set
            Me.partNbrRoutingField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property PartNbrRoutingSpecified() As Boolean
        Get
            Return Me.partNbrRoutingFieldSpecified
        End Get
        Set
            Me.partNbrRoutingFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
    Public Property RecordId() As Integer
        Get
            Return Me.recordIdField
        End Get
        Set
            ' After deserializing, RecordId 0 with RecordIdSpecified false means the element was
            ' absent, not that it held zero.
            Me.recordIdField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property RecordIdSpecified() As Boolean
        Get
            Return Me.recordIdFieldSpecified
        End Get
        Set
            Me.recordIdFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
    Public Property Status() As Integer
        Get
            ' Order 4 makes Status the last element, after ColorCode, PartNbrPainted,
            ' PartNbrRouting and RecordId.
            Return Me.statusField
        End Get
        Set
            Me.statusField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property StatusSpecified() As Boolean
        Get
            Return Me.statusFieldSpecified
        End Get
        Set
            Me.statusFieldSpecified = value
        End Set
    End Property
    
End Class
