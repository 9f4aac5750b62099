Imports System.CLSCompliantAttribute

Namespace TDS
#Region "TDS Functions (non-parameter-wrapper)"
    ''' <summary>
    ''' Non-parameter (wrapper) functions and constants for working with EPCglobal parameters
    ''' </summary>
    ''' <include file='docs.xml' path='doc/functions/class[@name="TDS.Functions"]/*'/>
    <CLSCompliant(False), HideModuleName()> _
    Public Module Functions
        ''' <summary>
        ''' Each header is the first two TID words read as one big-endian 32-bit value.
        ''' VerifySerializedTID uses the set a header belongs to, not its exact value, to pick the
        ''' expected TID length.
        ''' </summary>
        Public Const MONZA_4D_TID_HEADER As UInt32 = &HE2801100UI
        Public Const MONZA_4E_TID_HEADER As UInt32 = &HE280110CUI
        Public Const MONZA_4QT_TID_HEADER As UInt32 = &HE2801105UI
        Public Const MONZA_4i_TID_HEADER As UInt32 = &HE2801114UI
        Public Const MONZA_5_TID_HEADER As UInt32 = &HE2801130UI
        Public Const MONZA_R6_TID_HEADER As UInt32 = &HE2801160UI
        Public Const MONZA_R6P_TID_HEADER As UInt32 = &HE2801170UI
        Public Const MONZA_S6C_TID_HEADER As UInt32 = &HE2801171UI

        Public Const HIGGS3_TID_HEADER As UInt32 = &HE2003412UI
        Public Const HIGGS4_TID_HEADER As UInt32 = &HE2003414UI

        Public Const NXP_G2XL_TID_HEADER As UInt32 = &HE2006003UI
        Public Const NXP_G2XM_TID_HEADER As UInt32 = &HE2006004UI
        Public Const NXP_G2iL_TID_HEADER As UInt32 = &HE2006806UI
        Public Const NXP_G2iLPLUS_TID_HEADER As UInt32 = &HE2006807UI
        Public Const NXP_G2iM_TID_HEADER As UInt32 = &HE200680AUI
        Public Const NXP_G2iMPLUS_TID_HEADER As UInt32 = &HE200680BUI
        Public Const NXP_UCODE7_TID_HEADER As UInt32 = &HE2806810UI
        Public Const NXP_UCODE7m_TID_HEADER As UInt32 = &HE2806811UI
        Public Const NXP_UCODE7_NEW_TID_HEADER As UInt32 = &HE2806890UI
        Public Const NXP_UCODE7m_NEW_TID_HEADER As UInt32 = &HE2806891UI
        Public Const NXP_UCODE8_TID_HEADER As UInt32 = &HE2806894UI
        Public Const NXP_UCODE8m_TID_HEADER As UInt32 = &HE2806994UI

        ''' <summary>
        ''' A Nothing array or one shorter than 4 words is rejected before the copy. The list
        ''' overload then repeats the same check, so both entry points share one rule.
        ''' </summary>
        Public Function VerifySerializedTID(ByVal TID() As UInt16) As Boolean
            If TID Is Nothing OrElse TID.Length < 4 Then Return False
            Dim TIDlen As New List(Of UInt16)
            TIDlen.AddRange(TID)
            Return VerifySerializedTID(TIDlen)
        End Function
        ''' <summary>
        ''' True only when the word count exactly matches the length the header implies. A TID
        ''' carrying extra words fails just as a short one does.
        ''' </summary>
        Public Function VerifySerializedTID(ByVal TID As List(Of UInt16)) As Boolean
            If TID Is Nothing OrElse TID.Count < 4 Then Return False
            ' Headers that match none of the cases below keep this 4-word length. An unknown
            ' 4-word TID therefore passes, and a longer one does not.
            Dim WordLength As Integer = 4 'header followed by tag model with no serial number
            ' Word 0 fills the high half and word 1 the low half, so the sum cannot carry. For
            ' example, words &HE280 and &H1100 give &HE2801100.
            Select Case (CType(TID(0), UInt32) << 16) + TID(1)
                Case MONZA_4D_TID_HEADER, MONZA_4E_TID_HEADER, MONZA_4QT_TID_HEADER, _
                     MONZA_4i_TID_HEADER, MONZA_5_TID_HEADER, MONZA_S6C_TID_HEADER, _
                     HIGGS3_TID_HEADER, HIGGS4_TID_HEADER, _
                     NXP_G2XL_TID_HEADER, NXP_G2XM_TID_HEADER, NXP_G2iL_TID_HEADER, _
                     NXP_G2iLPLUS_TID_HEADER, NXP_G2iM_TID_HEADER, NXP_G2iMPLUS_TID_HEADER, _
                     NXP_UCODE7_TID_HEADER, NXP_UCODE7_NEW_TID_HEADER, NXP_UCODE7m_TID_HEADER, _
                     NXP_UCODE7m_NEW_TID_HEADER
                    ' The headers in this case carry a 32-bit serial after the 4 header and model
                    ' words, for 6 words in all.
                    WordLength = 6 '32 bit TIDs
                Case NXP_UCODE8_TID_HEADER, NXP_UCODE8m_TID_HEADER, MONZA_R6_TID_HEADER, _
                     MONZA_R6P_TID_HEADER
                    ' The headers in this case carry a 64-bit serial after the 4 header and model
                    ' words, for 8 words in all.
                    WordLength = 8 '64 bit TIDs
                Case Else
                    WordLength = 4
            End Select
            Return TID.Count = WordLength
        End Function

        ''' <summary>
        ''' Computes the number of words (2-bytes) required to express the specified number of bits
        ''' </summary>
        ''' <include file='docs.xml' path='doc/functions/function[@name="TDS.Functions.WordsForNumBits"]/*'/>
        Public Function WordsForNumBits(ByVal NumBits As Integer) As Integer
            ' Rounds up to whole 16-bit words: 96 bits gives 6, 97 gives 7, and 0 gives 0.
            Return (NumBits + 15) \ 16
        End Function


        ''' <summary>
        ''' Returns the allocation class identifier (AllocClass) from a TID
        ''' </summary>
        ''' <param name="TID">Serialized TID memory value</param>
        ''' <remarks>
        ''' Allocation class is typically the most significant 8 bits of a serialized TID
        ''' </remarks>
        ''' <seealso cref="GetTagMaskDesignerIdFromTID(UInt32)"/>
        ''' <include file='docs.xml' path='doc/functions/function[@name="TDS.Functions.GetAllocClassIdFromTID"]/*'/>
        Public Function GetAllocClassIdFromTID(ByVal TID As UInt32) As Byte
            ' This is bits 31 to 24. For &HE2801100 it gives &HE2.
            Return CByte((TID >> 24) And &HFF)
        End Function
        ''' <summary>
        ''' Only the first two words are read, and an array with fewer than two throws
        ''' IndexOutOfRangeException. Shift binds tighter than Or, so word 0 becomes the high half.
        ''' </summary>
        Public Function GetAllocClassIdFromTID(ByVal TID16 As UInt16()) As Byte
            Dim TID As UInt32 = (CType(TID16(0), UInt32) << 16 Or TID16(1))
            Return GetAllocClassIdFromTID(TID)
        End Function

        ''' <summary>
        ''' Returns the tag manufacturer ID (or Masked Designer) for the specified tag from the TID
        ''' </summary>
        ''' <param name="TID">Serialized TID memory value</param>
        ''' <remarks>Masked Designer is the 12-bits following the allocation class of the serialized TID</remarks>
        ''' <seealso cref="GetAllocClassIdFromTID(UInt32)"/>
        ''' <include file='docs.xml' path='doc/functions/function[@name="TDS.Functions.GetTagMaskDesignerIdFromTID"]/*'/>
        Public Function GetTagMaskDesignerIdFromTID(ByVal TID As UInt32) As UInt16
            ' This is bits 23 to 12. For &HE2801100 it gives &H801.
            Return CUShort((TID >> 12) And &HFFF)
        End Function 'GetMDFromTID
        ''' <summary>
        ''' Like the other array overloads, this uses only words 0 and 1 and needs at least two of
        ''' them.
        ''' </summary>
        Public Function GetTagMaskDesignerIdFromTID(ByVal TID16 As UInt16()) As UInt16
            Dim TID As UInt32 = (CType(TID16(0), UInt32) << 16 Or TID16(1))
            Return GetTagMaskDesignerIdFromTID(TID)
        End Function 'GetMDFromTID

        ''' <summary>
        ''' Returns the tag model number for the specified tag from the TID
        ''' </summary>
        ''' <param name="TID">Serialized TID memory value</param>
        ''' <remarks>Model number is the 12-bits following the Masked Designer of the serialized TID</remarks>
        ''' <include file='docs.xml' path='doc/functions/function[@name="TDS.Functions.GetTagModelNumberTID"]/*'/>
        Public Function GetTagModelNumberTID(ByVal TID As UInt32) As UInt16
            ' This is bits 11 to 0. For &HE2801100 it gives &H100.
            Return CUShort(TID And &HFFF)
        End Function
        ''' <summary>
        ''' Like the other array overloads, this uses only words 0 and 1 and needs at least two of
        ''' them.
        ''' </summary>
        Public Function GetTagModelNumberTID(ByVal TID16 As UInt16()) As UInt16
            Dim TID As UInt32 = (CType(TID16(0), UInt32) << 16 Or TID16(1))
            Return GetTagModelNumberTID(TID)
        End Function


        ''' <summary>
        ''' Encodes PC value out of different bit fields
        ''' </summary>
        ''' <param name="NumWords">Number of Words EPC</param>
        ''' <param name="NSIToggleBit">If false UMI is valid, ture if XPC and W1 indicator are valid</param>
        ''' <param name="AFI">4 bit AFI</param>
        ''' <returns>PC field</returns>
        ''' <remarks>Please note AFI is only 4 bit and the NSIToggleBit determins if XPC has an impact or not</remarks>
        ''' <include file='docs.xml' path='doc/functions/function[@name="TDS.Functions.EncodeProtocolControl"]/*'/>
        Public Function EncodeProtocolControl(ByVal NumWords As Integer, ByVal NSIToggleBit As Boolean, ByVal AFI As Byte) As UInt16
            Dim UMIandXChipValidInd As UInt16 = 0
            Dim AFIField As UInt16 = 0
            Dim XPCChipValidInd As UInt16 = 0

            ' CType throws OverflowException for a negative NumWords or one above 65535. Otherwise
            ' the UInt16 shift keeps only the low 5 bits, so 6 words gives &H3000 and 32 words
            ' gives 0.
            Dim NumWordsField As UInt16 = CType(NumWords, UInt16) << 11 'length
            ' Bit 8 (Gen2's numbering-system toggle) is set only when NSIToggleBit is True.
            Dim NSIField As UInt16 = CType(IIf(NSIToggleBit, 1, 0), UInt16) << 8 'NSI Toggle bit
            ' AFI fills bits 7-0 only when NSIToggleBit is True, and is forced to 0 otherwise. For
            ' 6 words, True and AFI 8, the result is &H3000 Or &H100 Or &H08 = &H3108.
            AFIField = CType(IIf(NSIToggleBit, AFI, 0), UInt16)
            Return CType(NumWordsField, UInt16) Or UMIandXChipValidInd Or XPCChipValidInd Or NSIField Or AFIField

        End Function

        Public Function GetNumWordsFromPC(ByVal PC As UInt16) As Integer
            ' The top 5 bits, so the result is always 0 to 31. For &H3440 it gives 6.
            Return CType(PC >> 11, UInt16)
        End Function

        Public Function GetUMIBitFromPC(ByVal PC As UInt16) As Boolean
            ' Bit 10.
            Return CType(CType(PC >> 10, UInt16) And 1, Integer) = 1
        End Function

        Public Function GetXPCW1IndBitFromPC(ByVal PC As UInt16) As Boolean
            ' Bit 9.
            Return CType(CType(PC >> 9, UInt16) And 1, Integer) = 1
        End Function

        Public Function GetNSIToggleBitFromPC(ByVal PC As UInt16) As Boolean
            ' Bit 8, the same bit EncodeProtocolControl sets from NSIToggleBit.
            ' NonEPCTagFactory.Create requires it to be set.
            Return CType(CType(PC >> 8, UInt16) And 1, Integer) = 1
        End Function

        Public Function GetAFIFromPC(ByVal PC As UInt16) As Byte
            Return CType(PC And &HFF, Byte)
        End Function

        Public Const BITS_PER_WORD As Integer = Constants.NumBitsPerWord
        ''' <summary>Between the PC and the EPC words in a full hex string (HexRegexPatternLong).</summary>
        Public Const DefaultEPCDataSeparator As String = "."
        Public Const EPCDataSeparator As String = DefaultEPCDataSeparator
        ''' <summary>Raw URI "urn:epc:raw:BITS.xAFI.xDATA": the bit count follows the last colon,
        ''' then the dot-separated fields, each hex field after its "x".</summary>
        Public Const LENGTH_SEPARATOR As String = "."
        Public ReadOnly LENGTH_SEPARATOR_ARRAY As Char() = {":"c}
        Public ReadOnly EPC_DATA_SEPARATOR_ARRAY As Char() = {"."c}
        Public Const LEGACY_AFI_URI_PREFIX As String = "x"
        Public Const LEGACY_DATA_URI_PREFIX As String = "x"
        ''' <summary>The PC bits that compare: UMI (10), the toggle (8) and the AFI (7-0).</summary>
        Public Const PCUMINSIToggleAFIMask As UInt16 = &H5FF
        Public Const ReturnValueEquals As Integer = 0

    End Module
#End Region
End Namespace

Namespace LLRP

    ''' <summary>
    ''' Specifies the communication standard used to transmit and receive data
    ''' through the media interface
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.CommunicationsStandard"]/*'/>
    Public Enum CommunicationsStandard As UInt16
        ''' <summary>
        ''' The values are fixed numeric codes and run 0 to 34 without gaps, so members must not be
        ''' renumbered or reordered. Names begin with an underscore where the text would otherwise
        ''' start with a digit, since a VB identifier cannot.
        ''' </summary>
        Unspecified = 0
        US_FCC_Part_15 = 1
        ETSI_302_208 = 2
        ETSI_300_220 = 3
        Australia_LIPD_1W = 4
        Australia_LIPD_4W = 5
        Japan_ARIB_STD_T89 = 6
        Hong_Kong_OFTA_1049 = 7
        Taiwan_DGT_LP0002 = 8
        Korea_MIC_Article_5_2 = 9
        _902_928_MHz_4W_Freq_Hop = 10
        ETSI_302_208_2W_without_LBT = 11
        Brazil_902_907_5_MHz_4W_Freq_Hop = 12
        China_840_5_844_5_MHz_2W_Freq_Hop = 13
        China_920_5_924_5_MHz_2W_Freq_Hop = 14
        Hong_Kong_China_920_925_MHz_4W = 15
        Israel_915_917_MHz = 16
        Japan_952_954_MHz_4W_LBT = 17
        Japan_952_955_MHz_20mW_LBT = 18
        _865_868_MHz_0_5W = 19
        Korea_Rep_917_920_8_MHz_4W_HFSS_or_LBT = 20
        Korea_Rep_917_923_5_MHz_200mW_HFSS_or_LBT = 21
        Malaysia_866_869_MHz = 22
        Malaysia_919_923_MHz_2W = 23
        New_Zealand_864_868_MHz_4W = 24
        Singapore_866_869_MHz_0_5W = 25
        Singapore_920_925_MHz_2W = 26
        South_Africa_915_4_919_MHz_4W_Freq_Hop = 27
        South_Africa_919_2_921_MHz_4W_nonmodulated = 28
        Taiwan_922_928_MHz_1W_Freq_Hop = 29
        Taiwan_922_928_MHz_0_5W_Freq_Hop = 30
        Thailand_920_925_MHz_4W_Freq_Hop = 31
        Venezula_922_928_MHz = 32
        Vietnam_866_869_MHz_0_5W = 33
        Vietnam_920_925_MHz_2W = 34
    End Enum


    ''' <summary>
    ''' Specifies the types of events which trigger the reader
    ''' to issue a <see><cref>AISpecEventParameter</cref></see>
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.AISpecEventType"]/*'/>
    Public Enum AISpecEventType As Byte
        End_Of_AISpec = 0
        'Ending_Sequence 1..127
        'Vendor_Extension(s) 128..255
    End Enum

    ''' <summary>
    ''' Specifies the types of triggers which trigger the reader
    ''' to conclude the execution of an <see><cref>AISpec</cref></see>.
    ''' When the stop triggers are encountered, the reader shall
    ''' generate an <see><cref>AISpecEventType</cref></see>.
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.AISpecStopTriggerType"]/*'/>
    Public Enum AISpecStopTriggerType As Byte
        'If this stop trigger is encountered during a repeat operation, then 
        'reader ceases repeating (if necessary), stops the 
        'execution of this AISpec and stops the execution of the containing RO 
        'Spec. When the AISpec is terminated the reader issues an 
        'AISpecEvent (End_Of_AISpec). When the ROSpec is terminated the reader 
        'issues a ROSpecEvent (End_Of_ROSpec).
        Null = 0
        ''' <summary>
        ''' Numeric codes. Null is 0, so a default-initialised field reads as Null.
        ''' </summary>
        Duration = 1
        GPI_With_Timeout = 2
        Tag_Observation = 3
    End Enum

    ''' <summary>
    ''' The state of the <see><cref>AccessSpec</cref></see>
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.AccessSpecState"]/*'/>
    Public Enum AccessSpecState As Byte
        ''' <summary>The <see><cref>AccessSpec</cref></see> is disabled and will not be executed by the reader.</summary>
        Disabled = 0
        ''' <summary>The <see><cref>AccessSpec</cref></see> is enabled and will be executed by the reader.</summary>
        Active = 1
    End Enum

    ''' <summary>
    ''' Parameters in a <see><cref>AccessSpec</cref></see> specify the 
    ''' <see><cref>AccessSpecStopTriggerTypes</cref></see>.
    ''' ThisStop trigger conditions specify when the reader ceases execution of the 
    ''' <see><cref>AccessSpec</cref></see>.
    ''' <seealso><cref>AccessSpecStopTrigger</cref></seealso>
    ''' <seealso><cref>AccessCommand</cref></seealso>
    ''' <seealso><cref>ClientRequestOpSpecResultParameter</cref></seealso>
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.AccessSpecStopTriggerType"]/*'/>
    Public Enum AccessSpecStopTriggerType As Byte
        ''' <summary>
        ''' Null
        ''' </summary>
        ''' <remarks>OperationCountValue is not used.</remarks>
        Null = 0
        ''' <summary>
        ''' Execution of an <see><cref>AccessSpec</cref></see> by a reader terminates if the reader is
        ''' unable to execute the specified <see><cref>AccessCommand</cref></see> N times.
        ''' This allows either the reader to automatically disable the <see><cref>AccessSpec</cref></see>
        ''' after N unsuccessful tries or the client to wait N times and then delete the <see><cref>AccessSpec</cref></see>.
        ''' </summary>
        ''' <remarks>OperationCountValue is the number of times to try.</remarks>
        Operation_Count = 1
    End Enum

    ''' <summary>
    ''' This parameter values implies the data type of AirProtocols field in 
    ''' <see><cref>C1G2EPCMemorySelector</cref></see> parameter of an <see><cref>AccessSpec</cref></see>
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.AirProtocols"]/*'/>
    Public Enum AirProtocols As Byte
        ''' <summary>
        ''' The only defined protocol is 1. Any other value falls outside this enum, and VB still
        ''' allows it to be stored through a cast.
        ''' </summary>
        Unspecified = 0
        EPCGlobalClass1Gen2 = 1
        'Values above 1 are reserved for future use by EPCGlobal
    End Enum

    ''' <summary>
    ''' Specifies the types of events which trigger the reader
    ''' to issue a <see><cref>ROReportParameter</cref></see>
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.AccessReportTriggerType"]/*'/>
    Public Enum AccessReportTriggerType As Byte
        ''' <summary>
        ''' Reader issues an <see><cref>ROAccessReportMessage</cref></see> whenever
        ''' an <see><cref>ROAccessReportMessage</cref></see> is generated from an
        '''<see><cref>AccessSpec</cref></see> operation. 
        ''' </summary>
        Whenever_ROReport_Is_Generated = 0
        End_Of_AccessSpec = 1
        'Ending_Sequence 2..127
        'Vendor_Extension(s) 128..255
    End Enum

    ''' <summary>
    ''' Specifies the states of General Purpose Input (GPI) port
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.GPIPortState"]/*'/>
    Public Enum GPIPortState As Byte
        ''' <summary>
        ''' Unknown is a third state, so a port is not simply Low when it is not High.
        ''' </summary>
        Low = 0
        High = 1
        Unknown = 2
    End Enum

    ''' <summary>
    ''' Specifies the types of events which trigger the sending
    ''' of a Keep Alive in state diagrams
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.KeepaliveTriggerType"]/*'/>
    Public Enum KeepaliveTriggerType As Byte
        ''' <summary>
        ''' Null.  No Keep Alive messagess are generated
        ''' </summary>
        Null = 0
        ''' <summary>
        ''' Reader sends Keep Alives automatically while the reader is connected to the client.
        ''' </summary>
        Periodic = 1
    End Enum

    ''' <summary>
    ''' Specifies the types of events which trigger the Antenna Invetory Spec (AISpec)
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.AntennaEventType"]/*'/>
    Public Enum AntennaEventType As Byte
        Antenna_Disconnected = 0
        Antenna_Connected = 1
    End Enum

    Public Enum IdentificationType As Byte
        ''' <summary>
        ''' These are stored as a Byte. A new kind must take the next free value, not shift existing
        ''' ones.
        ''' </summary>
        MAC_Address = 0
        EPC = 1
    End Enum

    Public Enum GetReaderConfigRequestedData As Byte
        ''' <summary>
        ''' All is 0, which is also the default for an uninitialised field, so an unset request asks
        ''' for everything.
        ''' </summary>
        All = 0
        Identification = 1
        AntennaProperties = 2
        AntennaConfiguration = 3
        ROReportSpec = 4
        ReaderEventNotificationSpec = 5
        AccessReportSpec = 6
        LLRPConfigurationStateValue = 7
        KeepaliveSpec = 8
        GPIPortCurrentState = 9
        GPOWriteData = 10
        EventsAndReports = 11
    End Enum

    Public Enum GetReaderCapabilitiesRequestedData As Byte
        ''' <summary>
        ''' All is 0, which is also the default for an uninitialised field, so an unset request asks
        ''' for everything.
        ''' </summary>
        All = 0
        General_Device_Capabilities = 1
        LLRP_Capabilities = 2
        Regulatory_Capabilities = 3
        LLRP_Air_Protocol_Capabilities = 4
    End Enum

    ''' <summary>
    ''' Specifies the status of connection attempt encoding
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.ConnectionAttemptStatusType"]/*'/>
    Public Enum ConnectionAttemptStatusType As UInt16
        ''' <summary>
        ''' Success is 0. Every non-zero value is a failure or a notice of another attempt.
        ''' </summary>
        Success = 0
        Failed_A_Reader_Initiated_Connection_Already_Exists = 1
        Failed_A_Client_Initiated_Connection_Already_Exists = 2
        Failed_Reason_Other_Than_A_Connection_Already_Exists = 3
        Another_Connection_Attempted = 4
    End Enum

    ''' <summary>
    ''' Spectral mask indicator for the air protocol EPCGlobal Class1 Gen2
    ''' </summary>
    Public Enum C1G2SpectralMaskIndicator As Byte
        Unknown = 0
        SI = 1
        MI = 2
        DI = 3
    End Enum

    ''' <summary>
    ''' Indicates state parameters for a tag for the air protocol EPCGlobal Class1 Gen2
    ''' </summary>
    Public Enum C1G2TagInventoryStateAwareI As Byte
        State_A = 0
        State_B = 1
    End Enum

    ''' <summary>
    ''' Indicates state parameters for a tag for the air protocol EPCGlobal Class1 Gen2
    ''' </summary>
    Public Enum C1G2TagInventoryStateAwareS As Byte
        SL = 0
        Not_SL = 1
    End Enum

    Public Enum C1G2TruncateAction As Byte
        Unspecified = 0
        Do_Not_Truncate = 1
        Truncate = 2
    End Enum

    ''' <summary>
    ''' Memory bank on an EPCGlobal Class1 Gen2 tag to select for tag filtering
    ''' </summary>
    Public Enum C1G2MemoryBank As Byte
        ''' <summary>
        ''' The values are the bank numbers themselves, 0 to 3, so the member order must match them.
        ''' </summary>
        Reserved = 0
        EPC = 1
        TID = 2
        UserMemory = 3
    End Enum

    ''' <summary>
    ''' Specifies how a tag generates RF due to behavior caused by the air protocol
    ''' EPCGlobal Class1 Gen2 specification when it backscatters due to an interrogation
    ''' by a reader
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2DRValue"]/*'/>
    Public Enum C1G2DRValue As Byte
        DRV_8 = 0
        DRV_64_3 = 1
    End Enum

    ''' <summary>
    ''' Specifies how a tag generates RF due to behavior caused by the air protocol
    ''' EPCGlobal Class1 Gen2 specification when it backscatters due to an interrogation
    ''' by a reader
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2MValue"]/*'/>
    Public Enum C1G2MValue As Byte
        MV_FM0 = 0
        MV_2 = 1
        MV_4 = 2
        MV_8 = 3
    End Enum

    ''' <summary>
    ''' Specifies how a tag modulates radio waves due to behavior caused by the air 
    ''' protocol  EPCGlobal Class1 Gen2 specification when it backscatters due to an 
    ''' interrogation by a reader
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2ForwardLinkModulation"]/*'/>
    Public Enum C1G2ForwardLinkModulation As Byte
        PR_ASK = 0
        SSB_ASK = 1
        DSB_ASK = 2
    End Enum

    ''' <summary>
    ''' Specifies the action the tags should perform based on their state
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2StateAwareAction"]/*'/>
    Public Enum C1G2StateAwareAction As Byte
        ''' <summary>
        ''' Each member names two actions joined by an underscore. The 0 to 7 values are the codes,
        ''' not flags, and cannot be combined.
        ''' </summary>
        AssertSLOrA_DeassertSLOrB = 0
        AssertSLOrA_Noop = 1
        Noop_DeassertSLOrB = 2
        NegateSLOrABBA_Noop = 3
        DeassertSLOrB_AssertSLOrA = 4
        DeassertSLOrB_Noop = 5
        Noop_AssertSLOrA = 6
        Noop_NegateSLOrABBA = 7
    End Enum

    ''' <summary>
    ''' Specifies the target state the tags should adopt if the selection matches based
    ''' on the state of the tag.
    ''' </summary>
    Public Enum C1G2StateAwareTarget As Byte
        ''' <summary>
        ''' The S0 to S3 sessions sit at 1 to 4, so session n is value n + 1, with SL taking 0.
        ''' </summary>
        SL = 0
        Inventoried_State_For_Session_S0 = 1
        Inventoried_State_For_Session_S1 = 2
        Inventoried_State_For_Session_S2 = 3
        Inventoried_State_For_Session_S3 = 4
    End Enum

    ''' <summary>
    ''' Specifies the action the tags should perform based on whether they match
    ''' or don't match the selection criteria
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2StateUnawareAction"]/*'/>
    Public Enum C1G2StateUnawareAction As Byte
        ''' <summary>
        ''' The 0 to 5 values are codes, not flags, and the pairs cannot be combined.
        ''' </summary>
        Select_Unselect = 0
        Select_DoNothing = 1
        DoNothing_Unselect = 2
        Unselect_DoNothing = 3
        Unselect_Select = 4
        DoNothing_Select = 5
    End Enum

    ''' <summary>
    ''' Specifies the fields in a tag that a reader can lock 
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2LockDataField"]/*'/>
    Public Enum C1G2LockDataField As Byte
        ''' <summary>
        ''' Fixed numeric codes for each lockable field. Reordering changes which field a stored
        ''' value means.
        ''' </summary>
        Kill_Password = 0
        Access_Password = 1
        EPC_Memory = 2
        TID_Memory = 3
        User_Memory = 4
    End Enum

    ''' <summary>
    ''' Specifies the availabe privileges for locking a data field on a tag
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2LockPrivilege"]/*'/>
    Public Enum C1G2LockPrivilege As Byte
        ''' <summary>
        ''' Fixed numeric codes. Perma_Lock and Perma_Unlock are 1 and 2, not adjacent to their
        ''' non-permanent counterparts.
        ''' </summary>
        Read_Write = 0
        Perma_Lock = 1
        Perma_Unlock = 2
        Unlock = 3
    End Enum

    ''' <summary>
    ''' Specifies the result type of the C1G2KillOpSpecResult
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2KillResultType"]/*'/>
    Public Enum C1G2KillResultType As Byte
        ''' <summary>
        ''' Result codes differ between result types: Insufficient_Power is 2 here, 1 for lock and 3
        ''' for write. Never convert one result enum to another by numeric value.
        ''' </summary>
        Success = 0
        Zero_Kill_Password_Error = 1
        Insufficient_Power = 2
        Nonspecific_Tag_Error = 3
        No_Response_From_Tag = 4
        Nonspecific_Reader_Error = 5
    End Enum

    ''' <summary>
    ''' Specifies the result type of the C1G2LockOpSpecResult
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2LockResultType"]/*'/>
    Public Enum C1G2LockResultType As Byte
        ''' <summary>
        ''' Shares member names with the kill result type but has different values, since it lacks
        ''' Zero_Kill_Password_Error.
        ''' </summary>
        Success = 0
        Insufficient_Power = 1
        Nonspecific_Tag_Error = 2
        No_Response_From_Tag = 3
        Nonspecific_Reader_Error = 4
    End Enum

    ''' <summary>
    ''' Specifies the result type of the C1G2ReadOpSpecResult
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2ReadResultType"]/*'/>
    Public Enum C1G2ReadResultType As Byte
        ''' <summary>
        ''' Has no power or memory errors, so Nonspecific_Tag_Error is 1 here.
        ''' </summary>
        Success = 0
        Nonspecific_Tag_Error = 1
        No_Response_From_Tag = 2
        Nonspecific_Reader_Error = 3
    End Enum

    ''' <summary>
    ''' Specifies the result type of the C1G2WriteOpSpecResult
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2WriteResultType"]/*'/>
    Public Enum C1G2WriteResultType As Byte
        ''' <summary>
        ''' Write, block write and block erase share the same names and values 0 to 6. Only these
        ''' three can be mapped onto each other by value.
        ''' </summary>
        Success = 0
        Tag_Memory_Overrun_Error = 1
        Tag_Memory_Locked_Error = 2
        Insufficient_Power = 3
        Nonspecific_Tag_Error = 4
        No_Response_From_Tag = 5
        Nonspecific_Reader_Error = 6
    End Enum

    ''' <summary>
    ''' Specifies the result type of the C1G2BlockWriteOpSpecResult
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2BlockWriteResultType"]/*'/>
    Public Enum C1G2BlockWriteResultType As Byte
        Success = 0
        Tag_Memory_Overrun_Error = 1
        Tag_Memory_Locked_Error = 2
        Insufficient_Power = 3
        Nonspecific_Tag_Error = 4
        No_Response_From_Tag = 5
        Nonspecific_Reader_Error = 6
    End Enum

    ''' <summary>
    ''' Specifies the result type of the C1G2BlockEraseOpSpecResult
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.C1G2BlockEraseResultType"]/*'/>
    Public Enum C1G2BlockEraseResultType As Byte
        Success = 0
        Tag_Memory_Overrun_Error = 1
        Tag_Memory_Locked_Error = 2
        Insufficient_Power = 3
        Nonspecific_Tag_Error = 4
        No_Response_From_Tag = 5
        Nonspecific_Reader_Error = 6
    End Enum

    ''' <summary>
    ''' Specifies the types of messages exchanged between a reader and a client
    ''' </summary>
    ''' <include file='docs.xml' path='doc/enumerations/enumeration[@name="LLRP.MessageType"]/*'/>
    Public Enum MessageType As UInt16
        ''' <summary>
        ''' The codes are not in numeric order. A response is usually its request plus 10, for
        ''' example 20 to 30 and 62 to 72. CLOSE_CONNECTION (14) answers with 4, so never derive one
        ''' code from the other.
        ''' </summary>
        GET_SUPPORTED_VERSION = 46
        GET_SUPPORTED_VERSION_RESPONSE = 56

        GET_READER_CAPABILITIES = 1
        GET_READER_CAPABILITIES_RESPONSE = 11

        ADD_ROSPEC = 20
        ADD_ROSPEC_RESPONSE = 30
        DELETE_ROSPEC = 21
        DELETE_ROSPEC_RESPONSE = 31
        START_ROSPEC = 22
        START_ROSPEC_RESPONSE = 32
        STOP_ROSPEC = 23
        STOP_ROSPEC_RESPONSE = 33
        ENABLE_ROSPEC = 24
        ENABLE_ROSPEC_RESPONSE = 34
        DISABLE_ROSPEC = 25
        DISABLE_ROSPEC_RESPONSE = 35
        GET_ROSPECS = 26
        GET_ROSPECS_RESPONSE = 36

        ADD_ACCESSSPEC = 40
        ADD_ACCESSSPEC_RESPONSE = 50
        DELETE_ACCESSSPEC = 41
        DELETE_ACCESSSPEC_RESPONSE = 51
        ENABLE_ACCESSSPEC = 42
        ENABLE_ACCESSSPEC_RESPONSE = 52
        DISABLE_ACCESSSPEC = 43
        DISABLE_ACCESSSPEC_RESPONSE = 53
        GET_ACCESSSPECS = 44
        GET_ACCESSSPECS_RESPONSE = 54
        CLIENT_REQUEST_OP = 45
        CLIENT_REQUEST_OP_RESPONSE = 55

        GET_READER_CONFIG = 2
        GET_READER_CONFIG_RESPONSE = 12
        SET_READER_CONFIG = 3
        SET_READER_CONFIG_RESPONSE = 13
        CLOSE_CONNECTION = 14
        CLOSE_CONNECTION_RESPONSE = 4
        GET_REPORT = 60
        RO_ACCESS_REPORT = 61
        READER_EVENT_NOTIFICATION = 63
        KEEPALIVE = 62
        KEEPALIVE_ACK = 72
        ENABLE_EVENTS_AND_REPORTS = 64
        ''' <summary>
        ''' 1023 is the highest value that fits in 10 bits.
        ''' </summary>
        CUSTOM_MESSAGE = 1023
        ERROR_MESSAGE = 100
    End Enum

    ' LLRP 1.0.1's codes for the reader operation, report, event and status fields.
    Public Enum ROSpecState As Byte
        Disabled = 0
        Inactive = 1
        Active = 2
    End Enum

    Public Enum ROSpecStartTriggerType As Byte
        Null = 0
        Immediate = 1
        Periodic = 2
        GPI = 3
    End Enum

    Public Enum ROSpecStopTriggerType As Byte
        Null = 0
        Duration = 1
        GPItrigger = 2
    End Enum

    Public Enum TagObservationTriggerType As Byte
        Upon_Seeing_N_Tags_Or_Timeout = 0
        Upon_Seeing_No_More_New_Tags_For_Tms_Or_Timeout = 1
        N_Attempts_To_See_All_Tags_In_FOV_Or_Timeout = 2
    End Enum

    Public Enum RFSurveySpecStopTriggerType As Byte
        Null = 0
        Duration = 1
        N_Iterations_Through_Frequency_Range = 2
    End Enum

    Public Enum NotificationEventType As UInt16
        Upon_Hopping_To_Next_Channel = 0
        GPI_Event = 1
        ROSpec_Event = 2
        Report_Buffer_Fill_Warning = 3
        Reader_Exception_Event = 4
        RFSurvey_Event = 5
        AISpec_Event = 6
        AISpec_Event_With_Details = 7
        Antenna_Event = 8
    End Enum

    Public Enum ROSpecEventType As Byte
        Start_Of_ROSpec = 0
        End_Of_ROSpec = 1
        Preemption_Of_ROSpec = 2
    End Enum

    Public Enum RFSurveyEventType As Byte
        Start_Of_RFSurvey = 0
        End_Of_RFSurvey = 1
    End Enum

    Public Enum ROReportTriggerType As Byte
        None = 0
        Upon_N_Tags_Or_End_Of_AISpec = 1
        Upon_N_Tags_Or_End_Of_ROSpec = 2
    End Enum

    Public Enum StatusCode As UInt16
        M_Success = 0
        M_ParameterError = 100
        M_FieldError = 101
        M_UnexpectedParameter = 102
        M_MissingParameter = 103
        M_DuplicateParameter = 104
        M_OverflowParameter = 105
        M_OverflowField = 106
        M_UnknownParameter = 107
        M_UnknownField = 108
        M_UnsupportedMessage = 109
        M_UnsupportedVersion = 110
        M_UnsupportedParameter = 111
        P_ParameterError = 200
        P_FieldError = 201
        P_UnexpectedParameter = 202
        P_MissingParameter = 203
        P_DuplicateParameter = 204
        P_OverflowParameter = 205
        P_OverflowField = 206
        P_UnknownParameter = 207
        P_UnknownField = 208
        P_UnsupportedParameter = 209
        A_Invalid = 300
        A_OutOfRange = 301
        R_DeviceError = 401
    End Enum

    Public Enum ParameterType As UInt16
        AntennaID = 1
        FirstSeenTimestampUTC_Microseconds = 2
        FirstSeenTimestampUptime_Microseconds = 3
        LastSeenTimestampUTC_Microseconds = 4
        LastSeenTimestampUptime_Microseconds = 5
        PeakRSSI = 6
        ChannelIndex = 7
        TagSeenCount = 8
        ROSpecID = 9
        InventoryParameterSpecID = 10
        C1G2CRC = 11
        C1G2PC = 12
        EPC_96 = 13
        SpecIndex = 14
        ClientRequestOpSpecResult = 15
        AccessSpecID = 16
        OpSpecID = 17
        C1G2SingulationDetails = 18
        UTCTimestamp = 128
        Uptime = 129
        GeneralDeviceCapabilities = 137
        ReceiveSensitivityTableEntry = 139
        PerAntennaAirProtocol = 140
        GPIOCapabilities = 141
        LLRPCapabilities = 142
        RegulatoryCapabilities = 143
        UHFBandCapabilities = 144
        TransmitPowerLevelTableEntry = 145
        FrequencyInformation = 146
        FrequencyHopTable = 147
        FixedFrequencyTable = 148
        PerAntennaReceiveSensitivityRange = 149
        ROSpec = 177
        ROBoundarySpec = 178
        ROSpecStartTrigger = 179
        PeriodicTriggerValue = 180
        GPITriggerValue = 181
        ROSpecStopTrigger = 182
        AISpec = 183
        AISpecStopTrigger = 184
        TagObservationTrigger = 185
        InventoryParameterSpec = 186
        RFSurveySpec = 187
        RFSurveySpecStopTrigger = 188
        AccessSpec = 207
        AccessSpecStopTrigger = 208
        AccessCommand = 209
        ClientRequestOpSpec = 210
        ClientRequestResponse = 211
        LLRPConfigurationStateValue = 217
        Identification = 218
        GPOWriteData = 219
        KeepaliveSpec = 220
        AntennaProperties = 221
        AntennaConfiguration = 222
        RFReceiver = 223
        RFTransmitter = 224
        GPIPortCurrentState = 225
        EventsAndReports = 226
        ROReportSpec = 237
        TagReportContentSelector = 238
        AccessReportSpec = 239
        TagReportData = 240
        EPCData = 241
        RFSurveyReportData = 242
        FrequencyRSSILevelEntry = 243
        ReaderEventNotificationSpec = 244
        EventNotificationState = 245
        ReaderEventNotificationData = 246
        HoppingEvent = 247
        GPIEvent = 248
        ROSpecEvent = 249
        ReportBufferLevelWarningEvent = 250
        ReportBufferOverflowErrorEvent = 251
        ReaderExceptionEvent = 252
        RFSurveyEvent = 253
        AISpecEvent = 254
        AntennaEvent = 255
        ConnectionAttemptEvent = 256
        ConnectionCloseEvent = 257
        LLRPStatus = 287
        FieldError = 288
        ParameterError = 289
        C1G2LLRPCapabilities = 327
        C1G2UHFRFModeTable = 328
        C1G2UHFRFModeTableEntry = 329
        C1G2InventoryCommand = 330
        C1G2Filter = 331
        C1G2TagInventoryMask = 332
        C1G2TagInventoryStateAwareFilterAction = 333
        C1G2TagInventoryStateUnawareFilterAction = 334
        C1G2RFControl = 335
        C1G2SingulationControl = 336
        C1G2TagInventoryStateAwareSingulationAction = 337
        C1G2TagSpec = 338
        C1G2TargetTag = 339
        C1G2Read = 341
        C1G2Write = 342
        C1G2Kill = 343
        C1G2Lock = 344
        C1G2LockPayload = 345
        C1G2BlockErase = 346
        C1G2BlockWrite = 347
        C1G2EPCMemorySelector = 348
        C1G2ReadOpSpecResult = 349
        C1G2WriteOpSpecResult = 350
        C1G2KillOpSpecResult = 351
        C1G2LockOpSpecResult = 352
        C1G2BlockEraseOpSpecResult = 353
        C1G2BlockWriteOpSpecResult = 354
        Custom = 1023
    End Enum
End Namespace
