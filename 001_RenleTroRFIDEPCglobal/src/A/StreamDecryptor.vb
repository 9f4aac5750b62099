Imports RenleTro.RFID.EPCglobal
Namespace Global.A
    Friend NotInheritable Class StreamDecryptor

        Private Shared ReadOnly SyncRoot As Object = New Object
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Cuts FullName at the first comma to keep only the simple name, so "MyLib,
        ''' Culture=neutral" gives "MyLib". A name with no comma is returned whole.
        ''' </summary>
        Private Shared Function GetCurrentAssemblyName(ByVal CurrentAssembly As System.Reflection.Assembly) As String
            Dim sAssemblyName As String = CurrentAssembly.FullName
            Dim Idx As Integer = sAssemblyName.IndexOf(","c)
            If Idx >= 0 Then
                sAssemblyName = sAssemblyName.Substring(0, Idx)
            End If
            Return sAssemblyName
        End Function
        Private Const HDR_BYTES_NOT_ENCRYPTED As Int64 = 97
        ''' <summary>
        ''' Shared output buffer that every encrypted DecryptStream call reuses. Its Position is set
        ''' back to 0 before each use, so calls must not overlap, which is why DecryptData takes
        ''' SyncRoot.
        ''' </summary>
        Private Shared ReadOnly MemStreamEncrypting As New IO.MemoryStream(0)
        Private Shared ReadOnly MemStreamDecrypting As New IO.MemoryStream(0)
        Private Shared ReadOnly cryptMaxBytesDecrypt As Int32 = Integer.MaxValue  ' Integer.MaxValue is No Max
        Private Shared ReadOnly cryptMaxBytesEncrypt As Int32 = Integer.MinValue ' Integer.MaxValue is No Max
        Private Shared ReadOnly bDeCrypted As Byte
        ''' <summary>
        ''' Builds an 8-byte DES key from the 16 hex digits that follow PublicKeyToken= in the
        ''' assembly's full name, matching either of the two spellings searched for below.
        ''' </summary>
        Private Shared Function GetCustomKey(ByVal CurrentAssembly As System.Reflection.Assembly) As Byte()
            Try
                Dim sAssembly As String = CurrentAssembly.FullName
                Dim idx As Integer = sAssembly.IndexOf("PublicKeyToken=")
                If idx < 0 Then
                    idx = sAssembly.IndexOf("publickeytoken=")
                End If
                If idx < 0 Then
                    Return Nothing
                Else
                    ' 15 is the length of "PublicKeyToken=", so idx now points at the token's
                    ' first character. An n or N there means the token is null, so there is no
                    ' key.
                    idx += 15
                    If sAssembly.Chars(idx) = "n"c OrElse sAssembly.Chars(idx) = "N"c Then
                        Return Nothing
                    Else
                        Dim sPublicKeyToken As String = sAssembly.Substring(idx, 16)
                        ' Parsing as hex and then reversing BitConverter's little-endian output
                        ' puts the bytes in the order the digits are written, so
                        ' "0102030405060708" gives 01, 02, ..., 08. A first digit above 7 still
                        ' parses, as a negative Int64 with the same bits.
                        Dim LongNum As Long = Int64.Parse(sPublicKeyToken, Globalization.NumberStyles.HexNumber)
                        Dim tmp() As Byte = BitConverter.GetBytes(LongNum)
                        Array.Reverse(tmp)
                        Return tmp
                    End If
                End If
            Catch
            End Try
            ' Also reached when parsing throws, for example when fewer than 16 characters follow
            ' the marker, so any unusable token gives Nothing.
            Return Nothing
        End Function
        ''' <summary>
        ''' Holds SyncRoot for the whole decrypt. ToArray copies the result out of the shared buffer
        ''' before the lock is released.
        ''' </summary>
        Friend Shared Function DecryptData(ByVal sourceStream As IO.Stream) As Byte()
            SyncLock SyncRoot
                Return DecryptStream(HDR_BYTES_NOT_ENCRYPTED, sourceStream)
            End SyncLock
        End Function
        ''' <summary>
        ''' Forwards to the one-argument overload, so it takes the same lock and uses the same
        ''' header constant.
        ''' </summary>
        Friend Shared Function DecryptData(ByVal bytesNotEncrypted As Int64, ByVal sourceStream As IO.Stream) As Byte()
            Return DecryptData(sourceStream)
        End Function
        Friend Shared Function DecryptStream(ByVal bytesNotEncrypted As Int64, ByVal sourceStream As IO.Stream) As Byte()
            Dim workStream As IO.Stream = sourceStream
            Dim retStream As System.IO.MemoryStream = Nothing
            ' The first header byte carries the flags, and only the bit with value 2 is tested
            ' below. For example, 0x03 takes the DES path, while 0x01 returns the rest of the
            ' stream unchanged.
            Dim crc As UShort = CType(sourceStream.ReadByte(), UShort)
            crc = CType(Not crc, UShort)
            crc = CType(Not crc, UShort)
            ' The other three header bytes are read and dropped, so the stream is 4 bytes in
            ' before the IV or the payload.
            For cnt As Integer = 1 To 3
                Dim sFuture As Integer = sourceStream.ReadByte()
            Next
            If (crc And 2) Then
                Dim cryptProvider As New System.Security.Cryptography.DESCryptoServiceProvider
                Dim sIV(7) As Byte
                ' Encrypted layout after the header is an 8-byte IV, then an 8-byte key, then
                ' ciphertext up to the end of the stream.
                Dim iRet As Int32 = sourceStream.Read(sIV, 0, 8)
                cryptProvider.IV = sIV
                Dim sKey(7) As Byte
                sourceStream.Read(sKey, 0, 8)
                ' When every stored key byte is zero, the key comes instead from GetCustomKey on
                ' the executing assembly's public key token.
                Dim checkkey As Boolean = True
                For Each c As Byte In sKey
                    If c Then checkkey = False : Exit For
                Next
                If checkkey Then
                    sKey = GetCustomKey(System.Reflection.Assembly.GetExecutingAssembly)
                End If
                cryptProvider.Key = sKey
                If MemStreamEncrypting Is Nothing Then
                    If cryptMaxBytesDecrypt = Integer.MaxValue Then
                        MemStreamEncrypting.Capacity = CType(sourceStream.Length, Integer)
                    Else
                        MemStreamEncrypting.Capacity = cryptMaxBytesDecrypt
                    End If
                End If
                MemStreamEncrypting.Position = 0
                Dim cryptoEncrypt As System.Security.Cryptography.ICryptoTransform = cryptProvider.CreateDecryptor
                With cryptoEncrypt
                    Dim iInputSize As Integer = cryptoEncrypt.InputBlockSize
                    Dim iOutputSize As Integer = cryptoEncrypt.OutputBlockSize
                    Dim outBuffer(cryptoEncrypt.OutputBlockSize - 1) As Byte
                    Dim inBuffer(cryptoEncrypt.InputBlockSize - 1) As Byte
                    Dim iPtr As Integer
                    Dim iBytes As Integer
                    Dim ilen As Integer
                    iPtr = CType(sourceStream.Position, Integer)
                    ' The strict < always leaves the last block of 1 to 8 bytes for
                    ' TransformFinalBlock, which strips padding. Trace: after 20 header bytes with
                    ' Length 44, the loop steps 20 to 28 to 36, then 36+8<44 is false, so bytes 36
                    ' to 43 go to the final call.
                    Do While iPtr + iInputSize < sourceStream.Length
                        sourceStream.Read(inBuffer, 0, CType(iInputSize, Integer))
                        iBytes = CType(cryptoEncrypt.TransformBlock(inBuffer, 0, iInputSize, outBuffer, 0), Integer)
                        ' Writes iBytes rather than the block size, because a decryptor may hold a
                        ' block back until it sees the next one.
                        MemStreamEncrypting.Write(outBuffer, 0, iBytes)
                        iPtr += iInputSize
                    Loop
                    ilen = sourceStream.Read(inBuffer, 0, CType(sourceStream.Length - iPtr, Integer))
                    ' The final call gets every leftover byte at once and returns only the
                    ' unpadded plaintext, which can be shorter than a block.
                    Dim outBytes() As Byte = cryptoEncrypt.TransformFinalBlock(inBuffer, 0, CType(sourceStream.Length - iPtr, Integer))
                    MemStreamEncrypting.Write(outBytes, 0, outBytes.Length)
                    workStream = MemStreamEncrypting
                    workStream.Position = 0
                    retStream = MemStreamEncrypting
                End With
            End If
            If Not retStream Is Nothing Then
                Return retStream.ToArray
            Else
                ' Plain path: copies every byte left after the 4-byte header.
                Dim Data(CType(sourceStream.Length - sourceStream.Position, Integer) - 1) As Byte
                sourceStream.Read(Data, 0, Data.Length)
                Return Data
            End If
        End Function

    End Class

End Namespace
