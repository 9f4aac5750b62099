Option Explicit On 
Option Strict On
Option Compare Binary

Imports System.Xml

Namespace LLRP




    ''' <summary>This class is a placeholder for an unknown (at this version) but still standard version of a message.</summary>
    ''' <remarks></remarks>
    Public Class UNKNOWN_CUSTOM_MESSAGE : Inherits CUSTOM_MESSAGE

        Protected Const _Name As String = "UNKNOWN"
        Protected Const _FixedCustomDataSize As UInt16 = 0 'This value is REQUIRED for a custom message

        'Parameters
        Protected Const _VendorName As String = "Unknown"
        Protected Const _Namespace As String = "Unknown"
        Public EncodedVendorIdentifier As UInt32
        Public EncodedMessageSubtype As Byte

        '''<summary>This is an unknown binary blob in the CustomMessage</summary>
        Public Payload() As Byte = New Byte(1383) {}

        Public Sub New(ByVal MessageID As UInt32)

            MyBase.New(MessageID)
        End Sub

        ''' <summary>Create a new UNKNOWN_CUSTOM_MESSAGE from binary source.</summary>
        ''' <param name="br">The reader that contains the binary data.</param>
        ''' <exception cref="ParameterParseException">Thrown when an invalid value is encountered.</exception>
        Protected Friend Sub New(ByVal br As BinaryReader)

            MyBase.New()

            ParseFrom(br) 'decode message from the reader
        End Sub

        ''' <summary>This is a text-friendly name for the specific message type.</summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property VendorIdentifier() As UInt32
            Get
                Return EncodedVendorIdentifier
            End Get
        End Property

        Public Overrides ReadOnly Property MessageSubtype() As Byte
            Get
                Return EncodedMessageSubtype
            End Get
        End Property


        'id 1023
        '* Parameter: CustomMessage
        '- Required in: CUSTOM_MESSAGE
        '* Fields
        '- Reserved: 2;
        '- CustomDataSize: 14;
        '- VendorIdentifier: 32;
        '- MessageSubtype: 8
        '- variable BinaryData

        Public Overrides ReadOnly Property CustomDataSize() As UInt16
            Get
                Return CType(UNKNOWN_CUSTOM_MESSAGE._FixedCustomDataSize + Me.PayloadSize, UInt16)
            End Get
        End Property

        Public Overrides ReadOnly Property VendorName() As String
            Get
                Return UNKNOWN_CUSTOM_MESSAGE._VendorName
            End Get
        End Property

        Public Overrides ReadOnly Property [Namespace]() As String
            Get
                Return UNKNOWN_CUSTOM_MESSAGE._Namespace
            End Get
        End Property

        Public ReadOnly Property PayloadSize() As UInt16 'special purpose convenience function
            Get
                Return Misc.SizeOf(Me.Payload)
            End Get
        End Property

        ''' <summary>Called by ParseFrom() to decode the passed binary data.</summary>
        ''' <param name="br">The reader that contains the binary data.</param>
        ''' <exception cref="ParameterParseException">Thrown when an invalid value is encountered.</exception>
        Protected Overrides Sub ParseDataFrom(ByVal br As BinaryReader, ByVal DataSize As UInt32)

            Dim liCustomDataSize As UInteger 'Size of the CustomData portion, in bytes

            Dim initialPosition As Long = br.Position 'save frame start position

            'There are no fields in the UNKNOWN_MESSAGE message

            'Parameters
            Me.EncodedVendorIdentifier = br.ReadUInt32
            Me.EncodedMessageSubtype = br.ReadByte

            'Calculate size of CustomData portion of the message
            liCustomDataSize = DataSize - CType(br.Position - initialPosition, UInt16)

            Me.ParseCustomDataFrom(br, liCustomDataSize) 'decode message from the reader
        End Sub

        ''' <summary>Called by ParseDataFrom() to decode the passed binary CustomData.</summary>
        ''' <param name="br">The reader that contains the binary data.</param>
        ''' <exception cref="ParameterParseException">Thrown when an invalid value is encountered.</exception>
        Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInt32)
            'The payload is just taken raw from the message; WARNING: This code does not consider PARAMETERS.
            Me.Payload = br.ReadByteArray(CustomDataSize)

        End Sub

        ''' <summary>Writes formatted custom data to the given BinaryWriter.</summary>
        ''' <param name="bw">The BinaryWriter to encode the message data to.</param>
        Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)

            bw.Write(Me.Payload) 'just output the custom data payload directly

        End Sub

        ''' <summary>Formats and writes this message in readable XML format to the given XmlWriter.</summary>
        ''' <param name="xw">The XmlWriter to write the message data to.</param>
        Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)

            '   Bytes

            Misc.WriteFieldTo(xw, "Payload", Me.Payload)

        End Sub


    End Class ' UNKNOWN_CUSTOM_MESSAGE



End Namespace 'RenleTro.RFID.EPCglobal.LLRP
