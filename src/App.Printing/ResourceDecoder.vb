' Turns an embedded resource stream into its plain bytes. DecodeStream skips a short header, reads
' a flag byte, and inverts it: bit 2 selects DES decryption and bit 8 selects deflate
' decompression. Each stage writes into a shared static MemoryStream, and the next stage reads
' from that buffer. With neither flag set, the rest of the stream is returned as it is.
' DecodeLocked runs DecodeStream under a lock because the buffers are reused between calls, and
' DecodeWithFallback repeats the decode without the lock if the locked call throws.
Imports System.IO
Imports System.Reflection
Imports System.IO.Compression
Imports System.Security.Cryptography

Friend Class ResourceDecoder
    ''' <summary>
    ''' Returns the assembly name
    ''' </summary>
    Private Shared Function GetAssemblyName(ByVal ass As Assembly) As String
        Dim asn = ass.FullName
        Dim i = asn.IndexOf(","c)
        If (i >= 0) Then
            asn = asn.Substring(0, i)
        End If
        Return asn
    End Function

    ''' <summary>
    ''' Return the public key token from the assembly
    ''' </summary>
    Private Shared Function GetPublicKeyToken(ByVal ass As Assembly) As Byte()
        Try
            Dim asn = ass.FullName
            Dim i = asn.IndexOf("PublicKeyToken=")
            If i < 0 Then
                i = asn.IndexOf("publickeytoken=")
            End If
            If i < 0 Then
                Return Nothing
            End If
            ' 15 is the length of "PublicKeyToken=", so i now points at the token's first
            ' character; an "n" there means the token is "null".
            i += 15
            If asn(i) = "n"c OrElse asn(i) = "N"c Then
                Return Nothing
            End If
            ' The 16 hex digits are parsed as one Long. On a little-endian machine BitConverter
            ' yields the low byte first, so the Reverse puts the bytes back in text order, for
            ' example "0123456789abcdef" gives 01 23 45 67 89 AB CD EF.
            Dim xt = asn.Substring(i, 16)
            Dim lng = Long.Parse(xt, Globalization.NumberStyles.HexNumber)
            Dim bt() = System.BitConverter.GetBytes(lng)
            Array.Reverse(bt)
            Return bt
        Catch
            ' error - return null
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the real data from an embedded resource stream
    ''' </summary>
    Friend Shared Function DecodeLocked(ByVal stm As Stream) As Byte()
        ' ms2 and ms3 are shared by every call, so concurrent decodes must not interleave.
        SyncLock syncRoot
            Return DecodeStream(97, stm)
        End SyncLock
    End Function

    Friend Shared Function DecodeWithFallback(ByVal reserved As Long, ByVal stm As Stream) As Byte()
        ' If the locked decode throws, the stream is decoded again without the lock, starting from
        ' wherever the failed attempt left its position.
        Try
            Return DecodeLocked(stm)
        Catch
        End Try
        Return DecodeStream(97, stm)
    End Function

    ''' <summary>
    ''' Gets the real data from a stream
    ''' </summary>
    Friend Shared Function DecodeStream(ByVal reserved As Long, ByVal source As Object) As Byte()
        ' The source must be a Stream positioned at the start of the header.
        Dim stmb = TryCast(source, Stream)
        Dim stm1 = stmb
        Dim ms1 As MemoryStream = Nothing
        Dim byteIndex = 1
        ' The loop runs for byteIndex 1, 2 and 3, skipping three header bytes.
        While byteIndex < 4
            stmb.ReadByte()
            byteIndex += 1
        End While

        Dim h As UShort = CUShort(stmb.ReadByte())
        ' Not flips all 16 bits, so a stored byte 253 gives low bits 2 (decrypt only), and 245
        ' gives 10 (decrypt, then decompress).
        h = Not h
        If (h And CUShort(2)) <> 0 Then
            ' We are using encryption
            Dim dscp = New DESCryptoServiceProvider()
            ' get IV (8 bytes)
            Dim IV = New Byte(7) {}
            ' After the flag byte come the 8-byte IV and then the 8-byte key, so these two reads
            ' must stay in this order.
            stmb.Read(IV, 0, 8)
            dscp.IV = IV
            ' get the key (8 bytes)
            Dim DESKey = New Byte(7) {}
            stmb.Read(DESKey, 0, 8)
            Dim zeros = True
            For Each v As Byte In DESKey
                If v <> 0 Then
                    zeros = False
                    Exit For
                End If
            Next
            ' A key of all zero bytes is replaced by the executing assembly's public key token.
            If zeros Then
                DESKey = GetPublicKeyToken(Assembly.GetExecutingAssembly())
            End If
            dscp.Key = DESKey
            If ms2 Is Nothing Then
                If decryptCapacity = Integer.MaxValue Then
                    ms2.Capacity = CInt(stmb.Length)
                Else
                    ms2.Capacity = decryptCapacity
                End If
            End If
            ' Clearing the length and position keeps bytes from the previous call out of this
            ' result.
            ms2.SetLength(0)
            ms2.Position = 0
            Dim transform = dscp.CreateDecryptor()
            Dim blockSize = transform.InputBlockSize
            Dim outBlock = New Byte(transform.OutputBlockSize - 1) {}
            Dim inBlock = New Byte(transform.InputBlockSize - 1) {}
            Dim pos = CInt(stmb.Position)
            Dim written As Integer
            ' Full blocks are transformed while more than one block remains. With 8-byte blocks
            ' and 24 bytes left, the loop handles the blocks at 0 and 8, and the block at 16 goes
            ' to TransformFinalBlock, which also strips the padding.
            While pos + blockSize < stmb.Length
                stmb.Read(inBlock, 0, blockSize)
                written = transform.TransformBlock(inBlock, 0, blockSize, outBlock, 0)
                ms2.Write(outBlock, 0, written)
                pos += blockSize
            End While
            stmb.Read(inBlock, 0, CInt(stmb.Length - pos))
            Dim finalBlock = transform.TransformFinalBlock(inBlock, 0, CInt(stmb.Length - pos))
            ms2.Write(finalBlock, 0, finalBlock.Length)
            ' The decrypted buffer is rewound so that decompression, if flagged, reads it from its
            ' start.
            stm1 = ms2
            stm1.Position = 0
            ms1 = ms2
        End If

        If (h And CUShort(8)) <> 0 Then
            ' We are using compression
            If ms3 Is Nothing Then
                If inflateCapacity = Int32.MinValue Then
                    ms3.Capacity = CInt(stm1.Length) * 2
                Else
                    ms3.Capacity = inflateCapacity
                End If
            End If
            ms3.SetLength(0)
            ms3.Position = 0
            ' DeflateStream expects raw deflate data with no gzip or zlib header, read from either
            ' the original stream or the decrypted buffer.
            Dim z = New DeflateStream(stm1, CompressionMode.Decompress)
            Dim bufferSize = 1000
            Dim buffer = New Byte(bufferSize - 1) {}
            Dim bytesRead As Integer
            Do
                bytesRead = z.Read(buffer, 0, bufferSize)
                If bytesRead > 0 Then
                    ms3.Write(buffer, 0, bytesRead)
                End If
            Loop While bytesRead >= bufferSize
            ms1 = ms3
        End If

        ' ms1 is the buffer of the last stage that ran, and ToArray returns a copy, so the
        ' caller's array does not change when the buffer is reused.
        If ms1 IsNot Nothing Then
            Return ms1.ToArray()
        End If
        ' no compression neither encryption:
        Dim dt = New Byte(CInt(stmb.Length - stmb.Position) - 1) {}
        stmb.Read(dt, 0, dt.Length)
        Return dt
    End Function

    ''' <summary>
    ''' Creates the shared buffers and the lock object once, before any decode runs.
    ''' </summary>
    Shared Sub New()
        decryptCapacity = Int32.MaxValue
        inflateCapacity = Int32.MinValue
        ms2 = New MemoryStream(0)
        ms3 = New MemoryStream(0)
        syncRoot = New Object()
    End Sub


    Shared ReadOnly syncRoot As Object
    Shared ReadOnly decryptCapacity As Int32
    Shared ReadOnly inflateCapacity As Int32
    ''' <summary>
    ''' ms2 holds decrypted bytes and ms3 holds inflated bytes; both are overwritten by each call.
    ''' </summary>
    Shared ReadOnly ms2 As MemoryStream = Nothing
    Shared ReadOnly ms3 As MemoryStream = Nothing

    Shared ReadOnly reservedValue As Byte
End Class
