Namespace TDS
    ''' <summary>Defines constants used by the EPC Tag Data Standard</summary>
    <HideModuleName()> _
    <CLSCompliant(False)> _
    Public Module Constants

        ''' <summary>
        ''' Tag memory is read and written as 16-bit words, matching the UShort arrays the factory
        ''' accepts. Bit lengths are always derived as word count times this value. For example, a
        ''' PC reporting 6 EPC words gives 96 bits and 12 words gives 192. Changing it would
        ''' silently rescale every derived length and the NumBits fallback in EPCTagFactory.Create.
        ''' </summary>
        Public Const NumBitsPerWord As Integer = 16

#Region "EPC Encoding Scheme Header Bytes"

#End Region

#Region "TID Encoding Information"

        ''' <summary>Bits 23-16 are defined by EPCglobal.</summary>
        Public Const TIDAllocClassId As Byte = &HE2

        ''' <summary>EPCglobal TID allocation class identifier data</summary>
        Public Const TIDAllocClassIdData As UInteger = &HE2000000UI

        ''' <summary>Bit mask for the EPCglobal TID allocation class identifier stored in the upper 8 bits</summary>
        Public Const TIDAllocClassIdMask As UInteger = &HFF000000UI

        ''' <summary>Bit mask for the tag designer ID (manu. id) in bits 23-0</summary>
        Public Const TIDTagMaskDesignerIdMask As UInteger = &HFFF000

        ''' <summary>Bit mask of len 12 for the model number</summary>
        Public Const TIDTagModelNumberMask As UInteger = &HFFF

#End Region

#Region "Kill, Access, EPC, TID, and User Memory Lock Data"
        ''' <summary>Mask data bit for the Kill Password Read/Write Lock</summary>
        Public Const LockKillMaskPwdReadWrite As UInteger = &H80000

        ''' <summary>Mask data bit for the Kill Password Permalock</summary>
        Public Const LockKillMaskPermaLock As UInteger = &H40000

        ''' <summary>Mask data bit for the Access Password Read/Write Lock</summary>
        Public Const LockAccessMaskPwdReadWrite As UInteger = &H20000

        ''' <summary>Mask data bit for the Access Password Permalock</summary>
        Public Const LockAccessMaskPermaLock As UInteger = &H10000

        ''' <summary>Mask data bit for the EPC Memory Write Lock</summary>
        Public Const LockEPCMemoryMaskPwdWrite As UInteger = &H8000

        ''' <summary>Mask data bit for the EPC Memory Permalock</summary>
        Public Const LockEPCMemoryMaskPermaLock As UInteger = &H4000

        ''' <summary>Mask data bit for the TID Memory Write Lock</summary>
        Public Const LockTIDMemoryMaskPwdWrite As UInteger = &H2000

        ''' <summary>Mask data bit for the TID Memory Permalock</summary>
        Public Const LockTIDMemoryMaskPermaLock As UInteger = &H1000

        ''' <summary>Mask data bit for the User Memory Write Lock</summary>
        Public Const LockUserMemoryMaskPwdWrite As UInteger = &H800

        ''' <summary>Mask data bit for the User Memory Permalock</summary>
        Public Const LockUserMemoryMaskPermaLock As UInteger = &H400

        ''' <summary>Action data bit for the Kill Password Read/Write Lock</summary>
        Public Const LockKillActionPwdReadWrite As UInteger = &H200

        ''' <summary>Action data bit for the Kill Password Permalock</summary>
        Public Const LockKillActionPermaLock As UInteger = &H100

        ''' <summary>Action data bit for the Access Password Read/Write Lock</summary>
        Public Const LockAccessActionPwdReadWrite As UInteger = &H80

        ''' <summary>Action data bit for the Access Password Permalock</summary>
        Public Const LockAccessActionPermaLock As UInteger = &H40

        ''' <summary>Action data bit for the EPC Memory Write Lock</summary>
        Public Const LockEPCMemoryActionPwdWrite As UInteger = &H20

        ''' <summary>Action data bit for the EPC Memory Permalock</summary>
        Public Const LockEPCMemoryActionPermaLock As UInteger = &H10

        ''' <summary>Action data bit for the TID Memory Write Lock</summary>
        Public Const LockTIDMemoryActionPwdWrite As UInteger = &H8

        ''' <summary>Action data bit for the TID Memory Permalock</summary>
        Public Const LockTIDMemoryActionPermaLock As UInteger = &H4

        ''' <summary>Action data bit for the User Memory Write Lock</summary>
        Public Const LockUserMemoryActionPwdWrite As UInteger = &H2

        ''' <summary>Action data bit for the User Memory Permalock</summary>
        Public Const LockUserMemoryActionPermaLock As UInteger = &H1
#End Region

    End Module
End Namespace
