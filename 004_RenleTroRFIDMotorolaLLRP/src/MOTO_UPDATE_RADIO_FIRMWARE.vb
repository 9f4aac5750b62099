Imports System, System.Xml
Imports RenleTro.RFID.EPCglobal.LLRP

'/ <summary>
'/ Update Radio Firmware (MOTO_UPDATE_RADIO_FIRMWARE) message
'/ 
'/ Version: 1.71
'/ Diff: March 1, 2010
'/
'/ Volume 1 Pg. 112
'/ 4.2.3.18	Update Radio Firmware – Command
'/ This Motorola specific message is used to update over LAN, the reader's radio firmware. The host will 
'/ be sending the reader a firmware file that must be applied to the radio. However, the host must verify 
'/ that the radio firmware is compatible for the installed reader firmware. The host will know the reader 
'/ firmware based on the parameters returned by the version. However, the firmware version is not currently 
'/ returned by the reader.
'/ This version of the LLRP will assume that the reader and the host are not synchronized. Therefore, each 
'/ radio firmware file will be marked with the following berber information. This is subject to change.
'/ • Manufacturer- Motorola
'/ • Primary software components
'/    o Platform - ARM
'/      Compatible Radios - The radio types compatible with this file.
'/      Compatible Firmware – The reader firmware compatible with this file. Wildcards can be used 
'/      not just one part of the version, but for the whole version.
'/ • Secondary software version
'/ • Boot loader version
'/ • Hardware 
'/    o Product
'/      Compatible Hardware Revision
'/ Revision History
'/ 1.7  Motorola Specific Updated for LLRP 1.0.1
'/      No revision was noted by Motorola for this version of the Update Radio Firmware (MOTO_UPDATE_RADIO_FIRMWARE) message
'/ 1.71 Draft: 01-Mar-2010, Integration:01-Apr-2010
'/      Marked Missing Documentation "Not Full Document By Motorola: DO NOT USE!"
'/ 
'/
'/ The Update Radio Firmware command has the following message format:
'/ <MOTO_UPDATE_RADIO_FIRMWARE > ::=
'/
'/
'/
'/
'/

'/ The array of bytes passed by the host will be a BZipped Array. The reader will Un-Bzip the file, 
'/ 1) Check the integrity of the file. 
'/ 2) Verify that it is in fact a Motorola Radio Firmware file. 
'/ 3) Check the berber information to see if it is compatible with the existing software. 
'/ If all parts of the firmware are compatible the firmware will be applied to the Reader. 
'/ If any part is not compatible the firmware update will fail and the radio will keep operating. 
'/ The reader will return a response indicating success or failure. 
'/ 
'/ If a firmware update is already in process the reader will return an appropriate error to the host. 
'/ This function exists only over LAN for this version of the LLRP, not Serial. The reason is that the file could be large. 
'/ See "4.2.3.16 Reader File Transfer mechanism (2 or 4 byte File Length)." The reader will reset after this 
'/ completes. A radio must be powered down before it is updated, so the reader will not be operational by definition. 
'/ </summary>
<Obsolete("Not Full Documented By Motorola: DO NOT USE!")>
Public Class MOTO_UPDATE_RADIO_FIRMWARE
    Inherits MOTO_CUSTOM_MESSAGE

    ''' <summary>
    ''' The class is marked Obsolete, so every use of it draws a compiler warning.
    ''' </summary>
    Protected Friend Const _Name As String = "MOTO_UPDATE_RADIO_FIRMWARE"
    '/ <summary>
    '/ Message-subtype : 6
    '/ </summary>
    Protected Friend Const _MessageSubtype As Byte = &H6

#Region "Constructors"
    '/ <summary>
    '/ Constructs from a specified message identifier.
    '/ </summary>
    '/ <param name="MessageID"></param>
    Public Sub New(ByVal MessageID As UInteger)
        MyBase.New(MessageID)
    End Sub

    '/ <summary>
    '/ Constructs from a binary stream.
    '/ </summary>
    '/ <param name="br"></param>
    Protected Friend Sub New(ByVal br As BinaryReader)
        ' No base constructor with arguments is called, so the base's parameterless
        ' constructor runs implicitly before ParseFrom.
        MyBase.ParseFrom(br)
    End Sub
#End Region

#Region "Fields"
    Public FirmwareFilePath As String
#End Region

#Region "Overrides"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property MessageSubtype As Byte
        Get
            Return _MessageSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize As UShort
        Get

        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInteger)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
    End Sub
#End Region
End Class

'/ <summary>
'/ Update Radio Firmware Response (MOTO_UPDATE_RADIO_FIRMWARE_RESPONSE) message
'/ 
'/ Version: 1.71
'/ Diff: Jan 1, 2010
'/ Volume 1 Pg. 115
'/ 
'/ 4.2.3.19	Update Radio Firmware – Response
'/ This Motorola specific message is the Update Radio Firmware Response. This message has the following format:
'/ <MOTO_UPDATE_RADIO_FIRMWARE_RESPONSE > ::=
'/ <LLRPStatus>
'/
'/ The only response is the LLRPStatus parameter.  Some useful codes:
'/ Status Code Value   StatusCode Name               Description
'/ M_Success            Success                  Success. 
'/ M_DeviceError        Device error             Defined in the LLRP 1.0.1 Specification
'/ M_FirmwareUpdateInProgress 401                A firmware file is being processed
'/ M_DeviceBusy         Device Busy              Some operations cannot occur when reader is busy. Try again.
'/ M_SyntaxError Syntax Error Some part
'/ of the message could not be parsed.
'/ M_VerFirmwareWarning 1000  Reader Firmware may be a newer version with unknown features. 
'/ M_Verradio_firmwareError 1001  Radio Firmware is an older version. Please update Reader firmware. 
'/ M_HWIncompatibleError 1002  Radio Firmware is the wrong hardware revision. Please use upgrade package. 
'/ M_RADIOIncompatibleError 1003  Radio Firmware is the wrong radio version. Please use upgrade package. 
'/ M_OutofMemoryError 2000  Flash memory is not configured properly in the reader. Please use upgrade package. 
'/ M_FileTooLarge Firmware File is too large.  Needs to be divided in multiple files. NOT SUPPORTED
'/ YET.
'/ M_TransferFailure Communication error.  File transfer failed. 
'/ M_TransferComplete File transfer is complete 
'/ M_ApplyComplete Firmware has been Applied and the
'/ Reader will Reset automatically. 
'/ M_UpdateFailure Firmware in invalid. File is corrupt. 
'/ This version of the LLRP will assume that the reader and the host are not synchronized.
'/ </summary>
Public Class MOTO_UPDATE_RADIO_FIRMWARE_RESPONSE
    Inherits MOTO_CUSTOM_MESSAGE

    Protected Friend Const _Name As String = "MOTO_UPDATE_RADIO_FIRMWARE_RESPONSE"
    '/ <summary>
    '/ Message-subtype : 7
    '/ </summary>
    Protected Friend Const _MessageSubtype As Byte = &H7

#Region "Constructors"
    '/ <summary>
    '/ Constructs from a specified message identifier.
    '/ </summary>
    '/ <param name="MessageID"></param>
    Public Sub New(ByVal MessageID As UInteger)
        MyBase.New(MessageID)
    End Sub

    '/ <summary>
    '/ Constructs from a binary stream.
    '/ </summary>
    '/ <param name="br"></param>
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.ParseFrom(br)
    End Sub
#End Region

#Region "Fields"
    '/ <summary>
    '/ This parameter is present in the normal LLRP Frame
    '/ </summary>
    Public LLRPStatus As LLRPStatus
#End Region

#Region "Overrides"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property MessageSubtype As Byte
        Get
            Return _MessageSubtype
        End Get
    End Property

    '/ Returns the byte-size of the custom parameter "data" portion
    Public Overrides ReadOnly Property CustomDataSize As UShort
        Get
            ' The custom data is the status parameter alone, with no fixed bytes added.
            Return SizeOf(LLRPStatus)
        End Get
    End Property

    ''' <summary>
    ''' CustomDataSize is not consulted; the status parameter's own encoding decides how many
    ''' bytes are read.
    ''' </summary>
    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInteger)
        ' A new LLRPStatus replaces any earlier one, so a reused instance carries no stale
        ' status.
        Me.LLRPStatus = New LLRPStatus
        Me.LLRPStatus.ParseFrom(br)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        ' LLRPStatus is still Nothing after New(MessageID), so it must be assigned before
        ' encoding.
        Me.LLRPStatus.EncodeInto(bw)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(Of LLRPStatus)(xw, NameOf(LLRPStatus), Me.LLRPStatus)
    End Sub
#End Region
End Class

'/ <summary>
'/ Update Radio Configuration (MOTO_UPDATE_RADIO_CONFIG) message
'/ 
'/ Version: 1.71
'/ Diff: Jan 1, 2010
'/
'/ Volume 1 Pg. 119
'/ 4.2.3.20	Update Radio Configuration – Command
'/ This Motorola specific message is only valid over LAN for this version of the LLRP.  The reader will 
'/ support reducing the number of loaded firmware images from 2 images total to two images per radio.  The 
'/ feature allows CDMA/UMTS readers to support defining an EV-DO Rev. A firmware image in addition to 
'/ existing firmware images. The feature utilizes a single reader with a single radio
'/ module and the software to run the EV-DO Rev. A module requires an additional program platform to be 
'/ added to the firmware image loaded on the reader.
'/ This Motorola specific message is used to update over LAN, the reader's radio firmware. The host will 
'/ be sending the reader a firmware file that must be applied to the radio. Since the Host will not be 
'/ comparing the firmware that it will be updating to the reader’s unknown the reader’s activity performed 
'/ when this feature is utilized will differ and be more challenging than the call flows detailed in Update 
'/ Radio Firmware Command sequence.  When the host has updated the reader with a new firmware image the 
'/ reader’s scan of the firmware file will perform additional checks.    The firmware file will be scanned 
'/ to ensure that the file is not corrupt, and the file is compatible with the radio scheduled to be 
'/ updated.  The compatibility scan looks at radio compatibility and hardware compatibility.  If the scan 
'/ detects a firmware image that is not compatible with the scanned device via the compatibility scan the 
'/ update will fail.
'/ The reader SHALL return a Update Radio Firmware Response message in response to this command. The Update 
'/ Radio Firmware Command has the following message format:
'/ <BIG_ENDIAN or LITTLE_ENDIAN> and : ::= (1 bit) See version 1.0 of LLRP
'/ Revision History
'/ Rev. Draft-P Adaptation LLRP
'/ Specification
'/ Draft: 01-Mar-2010, Integration: 01-Apr-2010 
'/ <MOTO_UPDATE_RADIO_CONFIG> ::=
''/  MSB (most significant bit) LSB (least significant bit)
'/ 0 1 2 3 4 5 6 7 MSB-- Octet 0--LSB
'/                 MSB-- Octet 1--LSB
'/                 MSB-- Octet 2--LSB
'/                 MSB-- Octet 3--LSB
'/                 MSB-- Octet 4--LSB
'/                 MSB-- Octet 5--LSB
'/                 MSB-- Octet 6--LSB
'/                 MSB-- Octet 7--LSB
'/                 MSB-- Octet 8--LSB
'/                   Message ID
'/    Ver.(1.2) | Mes_Type=MOTO_CUST (1023) |  Message Length
'/                MOTO VID (161) 
'/ |    Custom Msg Subtype = 9  |  Config File Type |                 Config File
'/                           |  Length (Bit, 31 to 0)
'/ This array of bytes will be a BZipped Array read from the Configuration File(See NOTE 1). The reader 
'/ will Un-Bzip the file,
'/ 1) Check the integrity of the file.
'/ 2) Verify that it is in fact a Motorola reader runtime configuration file.
'/ 3) Check the berber information to see if it is compatible with the existing software.
'/ Config File Type  (1 bit)
'/ 0 = Default configuration file
'/ 1 = Default runtime configuration file
'/ The reader will return a response indicating success or failure.
'/ If a runtime update is already in process the reader will return an appropriate error to the host.
'/ This function exists only over LAN for this version of the LLRP, not Serial. The reason is that the file 
'/ could be large. See "4.2.3.16 Reader File Transfer mechanism (2 or 4 byte File Length)." 
'/
'/ </summary>
'/ 
<Obsolete("Not Full Documented By Motorola: DO NOT USE!")>
Public Class MOTO_UPDATE_RADIO_CONFIG
    Inherits MOTO_CUSTOM_MESSAGE

    ''' <summary>
    ''' The class is marked Obsolete, so every use of it draws a compiler warning.
    ''' </summary>
    Protected Friend Const _Name As String = "MOTO_UPDATE_RADIO_CONFIG"
    '/ <summary>
    '/ Message-subtype : 8
    '/ </summary>
    Protected Friend Const _MessageSubtype As Byte = &H8

#Region "Constructors"
    '/ <summary>
    '/ Constructs from a specified message identifier.
    '/ </summary>
    '/ <param name="MessageID"></param>
    Public Sub New(ByVal MessageID As UInteger)
        MyBase.New(MessageID)
    End Sub

    '/ <summary>
    '/ Constructs from a binary stream.
    '/ </summary>
    '/ <param name="br"></param>
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.ParseFrom(br)
    End Sub
#End Region

#Region "Fields"
    Public ConfigFilePath As String
#End Region

#Region "Overrides"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property MessageSubtype As Byte
        Get
            Return _MessageSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize As UShort
        Get

        End Get
    End Property

    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInteger)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
    End Sub
#End Region
End Class

'/ <summary>
'/ Update Radio Configuration Response (MOTO_UPDATE_RADIO_CONFIG_RESPONSE) message
'/ 
'/ Version: 1.71
'/ Diff: Jan 1, 2010
'/ 
'/ Volume 1 Pg.  119
'/ 4.2.3.21	Update Radio Configuration – Response
'/ This Motorola specific message is the Update Radio Configuration Response. This message has the following format:
'/ <MOTO_UPDATE_Radio_CONFIG_RESPONSE > ::=
'/ <LLRPStatus>
'/ 
'/ The only response is the LLRPStatus parameter. Just like the Firmware Update command passes back the Status 
'/ of the Operation.
'/  Added Status on December 18, 1009
'/  *************** New Status Added Status Coded Dec 18, 2009***********
'/  typedef enum LLRPStatusCodes {
''/  ***************  New Status Added Status Code Draft -  Jan 4, 2010   ***********
'/  M_InvalidReaderConfiguration= 507,  ' Reader has determined that the Configuration is invalid.
''Status Code Value   StatusCode Name               Description
'/ M_Success            Success                  Success. 
'/ M_DeviceError        Device error             Defined in the LLRP 1.0.1 Specification
'/ M_ConfigurationUpdateInProgress           402 A reader runtime configuration file is
'/ being processed and installed.
'/ M_DeviceBusy         Device Busy              Some operations cannot occur when reader is busy. Try again.
'/ M_SyntaxError Syntax Error Some part of the message could not be parsed.
'/ M_VerFirmwareWarning 1000  Reader Firmware may be a newer version with unknown features. 
'/ M_VerConfigMismatchError 1005  Configuration Checksum Mismatch Error 
'/ M_ConfiguraitionTooLargeError 1006 Configuration File is too large.
'/ Needs to be divided in multiple files. NOT SUPPORTED YET.
'/ M_TransferFailure Communication error. File transfer failed. 
'/ M_TransferComplete File transfer is complete 
'/ M_ApplyComplete Configuration file has been applied and
'/ the Reader will Reset automatically. 
'/ M_UpdateFailure Configuration file in invalid. File is corrupt. 
'/ M_InvalidReaderConfiguration Reader cannot load the configuration file 
'/ This version of the LLRP will assume that the reader and the host are not synchronized.  
'/
'/ </summary>
Public Class MOTO_UPDATE_RADIO_CONFIG_RESPONSE
    Inherits MOTO_CUSTOM_MESSAGE

    Protected Friend Const _Name As String = "MOTO_UPDATE_RADIO_CONFIG_RESPONSE"
    '/ <summary>
    '/ Message-subtype : 9
    '/ </summary>
    Protected Friend Const _MessageSubtype As Byte = &H9

#Region "Constructors"
    '/ <summary>
    '/ Constructs from a specified message identifier.
    '/ </summary>
    '/ <param name="MessageID"></param>
    Public Sub New(ByVal MessageID As UInteger)
        MyBase.New(MessageID)
    End Sub

    '/ <summary>
    '/ Constructs from a binary stream.
    '/ </summary>
    '/ <param name="br"></param>
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.ParseFrom(br)
    End Sub
#End Region

#Region "Fields"
    '/ <summary>
    '/ This parameter is present in the normal LLRP Frame
    '/ </summary>
    Public LLRPStatus As LLRPStatus
#End Region

#Region "Overrides"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property MessageSubtype As Byte
        Get
            Return _MessageSubtype
        End Get
    End Property

    '/ Returns the byte-size of the custom parameter "data" portion
    Public Overrides ReadOnly Property CustomDataSize As UShort
        Get
            ' The custom data is the status parameter alone.
            Return SizeOf(LLRPStatus)
        End Get
    End Property

    ''' <summary>
    ''' CustomDataSize is not consulted; the status parameter's own encoding decides how many
    ''' bytes are read.
    ''' </summary>
    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInteger)
        Me.LLRPStatus = New LLRPStatus
        Me.LLRPStatus.ParseFrom(br)
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        ' LLRPStatus must be assigned before encoding; it starts as Nothing.
        Me.LLRPStatus.EncodeInto(bw)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(Of LLRPStatus)(xw, NameOf(LLRPStatus), Me.LLRPStatus)
    End Sub
#End Region
End Class

'/ <summary>
'/ Get Radio Update Status (MOTO_GET_RADIO_UPDATE_STATUS) message
'/ 
'/ Version: 1.71
'/ Diff: Jan 1, 2010
'/
'/ Volume 1 Pg. 119
'/ 4.2.3.22 Get Radio Update Status - Command
'/ This Motorola specific message is only valid over LAN for this version of the LLRP.  This might simply return an 
'/ invalid command to a serial port.  The reader SHALL return a Get Radio Update Status Response message in response 
'/ to this command. The Get Radio Update Status message has the following format:
'/ <MOTO_GET_RADIO_UPDATE_STATUS  ::=
'/  MSB (most significant bit) LSB (least significant bit)
'/                 Message ID
'/ 0 1 2 3 4 5 6 7 MSB-- Octet 0--LSB
'/                 MSB-- Octet 1--LSB
'/                 MSB-- Octet 2--LSB
'/                 MSB-- Octet 3--LSB
'/                 MSB-- Octet 4--LSB
'/                 MSB-- Octet 5--LSB
'/                 MSB-- Octet 6--LSB
'/                 MSB-- Octet 7--LSB
'/                 MSB-- Octet 8--LSB
'/  Ver.(1.2) | Mes_Type=MOTO_CUST (1023) |  Message Length
'/                 MOTO VID (161) 
'/ |    Custom Msg Subtype = 10 |
'/
'/ </summary>
Public Class MOTO_GET_RADIO_UPDATE_STATUS
    Inherits MOTO_CUSTOM_MESSAGE

    Protected Friend Const _Name As String = "MOTO_GET_RADIO_UPDATE_STATUS"
    '/ <summary>
    '/ Message-subtype : 10
    '/ </summary>
    Protected Friend Const _MessageSubtype As Byte = &HA

#Region "Constructors"
    '/ <summary>
    '/ Constructs from a specified message identifier.
    '/ </summary>
    '/ <param name="MessageID"></param>
    Public Sub New(ByVal MessageID As UInteger)
        MyBase.New(MessageID)
    End Sub

    '/ <summary>
    '/ Constructs from a binary stream.
    '/ </summary>
    '/ <param name="br"></param>
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.ParseFrom(br)
    End Sub
#End Region

#Region "Fields"
#End Region

#Region "Overrides"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property MessageSubtype As Byte
        Get
            Return _MessageSubtype
        End Get
    End Property

    Public Overrides ReadOnly Property CustomDataSize As UShort
        Get

        End Get
    End Property

    ''' <summary>
    ''' Nothing is read, because the status query has no fields of its own.
    ''' </summary>
    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInteger)
    End Sub

    ''' <summary>
    ''' Nothing is written, because the query carries no fields.
    ''' </summary>
    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
    End Sub
#End Region
End Class

'/ <summary>
'/ Get Radio Update Status Response (MOTO_GET_RADIO_UPDATE_STATUS_RESPONSE) message
'/ 
'/ Version: 1.71
'/ Diff: Jan 1, 2010
'/ 
'/ Volume 1 Pg. 119-120
'/ 4.2.3.23 Get Radio Update Status - Response
'/ This Motorola specific message is the Get Radio Update Status Response. This message has the following format:
'/ <MOTO_UPDATE_Radio_Status_RESPONSE > ::=
'/ <LLRPStatus> 
'/ [<motoRadioUpdateStatusInfo>]
'/ The reader will imbed the LLRPStatus in each response.  LLRPStatus is a very generic parameter that provides the 
'/ Status 
'/ The Status subparameter must be presented first - this is required by the LLRP binary encoding. The ordering 
'/ of 0 or more of the ErrorDetails, MessageParameters and FieldError parameters is not significant.
'/ Status Code Value   StatusCode Name               Description
'/ M_Success            Success                  Success. 
'/ M_DeviceError        Device error             Defined in the LLRP 1.0.1 Specification
'/ M_VerFirmwareWarning 1000  Reader Firmware may be a newer version with unknown features. 
'/ M_NoFirmwareUpdateInProgress 1004  No update is in progress. 
'/ M_FirmwareUpdateInProgress 401 A firmware file is being processed.
'/ M_ConfigurationUpdateInProgress 402 A reader runtime configuration file is being processed and installed.
'/ M_TransferFailure Communication error.  File transfer failed. 
'/ M_TransferComplete File transfer is complete. 
'/ M_ApplyComplete Firmware has been Applied and the Reader will Reset automatically. 
'/ M_UpdateFirmwareadFileerror Firmware is invalid file. 
'/ M_ConfigurationTransferFailure Communication error or the file does not match the length sent. 
'/ M_ConfigurationTransferComplete File transfer is complete.
'/ M_ConfiguraitionTransferApplied Configuration must be applied and reader resets automatically. 
'/ M_BusyTryLater Can’t start a new upgrade now 
'/ M_LoadConfigurationFailure Can’t load the configuration file 
'/ M_UnloadConfiguraitonFailure Can’t unload the configuration file.
'/ M_VerConfigMismatchError1005 
'/ This version of the LLRP will assume that the reader and the host are not synchronized. 
'/ </summary>
Public Class MOTO_GET_RADIO_UPDATE_STATUS_RESPONSE
    Inherits MOTO_CUSTOM_MESSAGE

    Protected Friend Const _Name As String = "MOTO_GET_RADIO_UPDATE_STATUS_RESPONSE"
    '/ <summary>
    '/ Message-subtype : 11
    '/ </summary>
    Protected Friend Const _MessageSubtype As Byte = &HB

#Region "Constructors"
    '/ <summary>
    '/ Constructs from a specified message identifier.
    '/ </summary>
    '/ <param name="MessageID"></param>
    Public Sub New(ByVal MessageID As UInteger)
        MyBase.New(MessageID)
    End Sub

    '/ <summary>
    '/ Constructs from a binary stream.
    '/ </summary>
    '/ <param name="br"></param>
    Protected Friend Sub New(ByVal br As BinaryReader)
        MyBase.ParseFrom(br)
    End Sub
#End Region

#Region "Fields"
    '/ <summary>
    '/ This parameter is present in the normal LLRP Frame
    '/ </summary>
    Public LLRPStatus As LLRPStatus

    '/ <summary>
    '/ This parameter is present in the normal LLRP Frame
    '/ </summary>
    Public UpdateStatusInfo As MotoRadioUpdateStatusInfo
#End Region

#Region "Overrides"
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public Overrides ReadOnly Property MessageSubtype As Byte
        Get
            Return _MessageSubtype
        End Get
    End Property

    '/ Returns the byte-size of the custom parameter "data" portion
    Public Overrides ReadOnly Property CustomDataSize As UShort
        Get
            ' The size is the sum of both parameters' encoded sizes, matching the two writes
            ' in EncodeCustomDataInto.
            Return SizeOf(LLRPStatus) + SizeOf(UpdateStatusInfo)
        End Get
    End Property

    ''' <summary>
    ''' The status is parsed before the update info, the order the class summary requires for
    ''' the binary encoding and the order EncodeCustomDataInto writes.
    ''' </summary>
    Protected Overrides Sub ParseCustomDataFrom(ByVal br As BinaryReader, ByVal CustomDataSize As UInteger)
        Me.LLRPStatus = New LLRPStatus
        Me.LLRPStatus.ParseFrom(br)
        ' A fresh instance replaces any earlier one before parsing into it, so no value from a
        ' previous message survives. The update info is optional and is parsed only when the
        ' custom data holds bytes beyond the status parameter.
        If CustomDataSize > SizeOf(Me.LLRPStatus) Then
            Me.UpdateStatusInfo = New MotoRadioUpdateStatusInfo
            Me.UpdateStatusInfo.ParseFrom(br)
        Else
            Me.UpdateStatusInfo = Nothing
        End If
    End Sub

    Protected Overrides Sub EncodeCustomDataInto(ByVal bw As BinaryWriter)
        ' LLRPStatus is dereferenced here, so it must be assigned before encoding. The optional
        ' UpdateStatusInfo is written only when it is set.
        Me.LLRPStatus.EncodeInto(bw)
        bw.Write(Me.UpdateStatusInfo)
    End Sub

    Protected Overrides Sub WriteCustomFieldsTo(ByVal xw As XmlWriter)
        WriteFieldTo(Of LLRPStatus)(xw, NameOf(LLRPStatus), Me.LLRPStatus)
        ' XML lists the two parameters in the same order as the wire format.
        WriteFieldTo(Of MotoRadioUpdateStatusInfo)(xw, NameOf(UpdateStatusInfo), Me.UpdateStatusInfo)
    End Sub
#End Region
End Class
