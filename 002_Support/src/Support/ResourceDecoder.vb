' Turns a resource stream into a byte array, undoing DES encryption and Deflate compression as the
' stream's first byte asks. Bit 2 of that byte selects decryption with an IV and a key read from
' the next sixteen bytes. Bit 8 selects inflating of either the source or the decrypted bytes, and
' with neither bit set the remaining raw bytes are returned. The decrypt and inflate buffers are
' shared fields reused across calls, so DecodeResource holds a lock on syncRoot for its whole run.
Namespace Support
Friend Class ResourceDecoder

    Private Shared decryptBuffer As System.IO.MemoryStream = Nothing
    Private Shared inflateBuffer As System.IO.MemoryStream = Nothing
    Private Shared syncRoot As Object = New Object
    ''' <summary>
    ''' Int32.MaxValue and Int32.MinValue serve as markers for no set size, and the buffers are then
    ''' sized from the stream length.
    ''' </summary>
    Private Shared decryptCapacity As Int32 = Int32.MaxValue
    Private Shared inflateCapacity As Int32 = Int32.MinValue

    Private Shared Function GetSimpleName(ByVal targetAssembly As System.Reflection.Assembly) As String
        Dim s As String = targetAssembly.FullName
        Dim i As Int32 = s.IndexOf(","c)
        If i >= 0 Then
            s = s.Substring(0, i)
        End If
        Return s
    End Function
    Private Shared Function GetPublicKeyToken(ByVal targetAssembly As System.Reflection.Assembly) As Byte()
        Try
            Dim s As String = targetAssembly.FullName
            Dim i As Int32 = s.IndexOf("PublicKeyToken=")
            If i < 0 Then
                i = s.IndexOf("publickeytoken=")
            End If
            If i < 0 Then
                Return Nothing
            End If

            ' 15 is the length of "PublicKeyToken=", so i now points at the token's first
            ' character; a token of "null" starts with n and yields Nothing.
            i = i + 15
            If s.Chars(i) = "n"c OrElse s.Chars(i) = "N"c Then
                Return Nothing
            End If

            ' The token is 16 hex digits, one pair per byte; any parse or range failure falls to
            ' the Catch and returns Nothing.
            Dim ss As String = s.Substring(i, 16)

            Dim value As Int64 = Int64.Parse(ss, System.Globalization.NumberStyles.HexNumber)
            Dim lvalue As Byte() = BitConverter.GetBytes(value)
            ' BitConverter writes the low byte first on little-endian machines, so reversing puts
            ' the bytes in the order of the hex pairs, e.g. "0102030405060708" becomes 01 through
            ' 08.
            Array.Reverse(lvalue)
            Return lvalue
        Catch
        End Try
        Return Nothing
    End Function

    '
    ' Read encrypted or compressed stream into a byte array.
    '
    Friend Shared Function DecodeResource(ByVal source As System.IO.Stream) As Byte()

        System.Threading.Monitor.Enter(syncRoot)
        Try
            Dim current As System.IO.Stream = source
            Dim resultStream As System.IO.MemoryStream = Nothing
            ' Reading the flags byte consumes it, so every later read starts just after it.
            Dim flags As UShort = CType(source.ReadByte(), UShort)

            If (flags And 2) <> 0 Then
                Dim des As New System.Security.Cryptography.DESCryptoServiceProvider
                Dim iv(7) As Byte
                source.Read(iv, 0, 8)
                des.IV = iv
                Dim key(7) As Byte
                source.Read(key, 0, 8)
                Dim keyIsEmpty As Boolean = True
                For Each keyByte As Byte In key
                    If keyByte <> 0 Then
                        keyIsEmpty = False
                        Exit For
                    End If
                Next keyByte
                If keyIsEmpty Then
                    key = GetPublicKeyToken(System.Reflection.Assembly.GetExecutingAssembly())
                End If
                des.Key = key

                ' The buffer is created on the first call and reused afterwards; resetting
                ' Position to 0 makes new output overwrite from the start.
                If decryptBuffer Is Nothing Then
                    If decryptCapacity = Int32.MaxValue Then
                        decryptBuffer = New System.IO.MemoryStream(CInt(source.Length))
                    Else
                        decryptBuffer = New System.IO.MemoryStream(decryptCapacity)
                    End If
                End If

                decryptBuffer.Position = 0

                Dim decryptor As System.Security.Cryptography.ICryptoTransform = des.CreateDecryptor
                Dim inputBlockSize As Int32 = decryptor.InputBlockSize
                Dim outputBlockSize As [Int32] = decryptor.OutputBlockSize
                Dim outputBlock(outputBlockSize - 1) As Byte
                Dim inputBlock(inputBlockSize - 1) As Byte

                Dim position As Int32 = CInt(source.Position)
                ' Each block but the last goes through TransformBlock, and the strict < keeps one
                ' block back for TransformFinalBlock, which removes the padding. E.g. with length
                ' 33 and position 17 after the flags, IV and key, one block is processed and
                ' position becomes 25; since 33 is not above 33, bytes 25 to 32 form the final
                ' block.
                While position + inputBlockSize < source.Length
                    source.Read(inputBlock, 0, inputBlockSize)
                    Dim written As [Int32] = decryptor.TransformBlock(inputBlock, 0, inputBlockSize, outputBlock, 0)
                    decryptBuffer.Write(outputBlock, 0, written)
                    position += inputBlockSize
                End While
                Dim lastRead As [Int32] = source.Read(inputBlock, 0, CInt(source.Length - position))
                Dim finalBlock As Byte() = decryptor.TransformFinalBlock(inputBlock, 0, CInt(source.Length - position))
                decryptBuffer.Write(finalBlock, 0, finalBlock.Length)
                ' Pointing current at the decrypted bytes makes the inflate step read them instead
                ' of the raw source.
                current = decryptBuffer
                current.Position = 0
                resultStream = decryptBuffer
            End If

            If (flags And 8) <> 0 Then
                Try
                    If inflateBuffer Is Nothing Then
                        If inflateCapacity = Int32.MinValue Then
                            ' Twice the input length is only a starting capacity; MemoryStream
                            ' grows if the inflated data is larger.
                            inflateBuffer = New System.IO.MemoryStream(CInt(current.Length) * 2)
                        Else
                            inflateBuffer = New System.IO.MemoryStream(inflateCapacity)
                        End If
                    End If

                    inflateBuffer.Position = 0

                    Dim inflater As New System.IO.Compression.DeflateStream(current, System.IO.Compression.CompressionMode.Decompress)
                    Dim chunkSize As Int32 = 1000
                    Dim chunk(chunkSize - 1) As Byte
                    Dim bytesRead As Int32

                    Do
                        ' Reading stops at the first read that returns fewer than 1000 bytes,
                        ' which is taken as the end of the data.
                        bytesRead = inflater.Read(chunk, 0, chunkSize)
                        If bytesRead > 0 Then
                            inflateBuffer.Write(chunk, 0, bytesRead)
                        End If
                    Loop While bytesRead >= chunkSize
                    resultStream = inflateBuffer
                Catch
                End Try
            End If

            ' If inflating throws, the empty Catch leaves resultStream unchanged, so the decrypted
            ' bytes, or else the raw remainder below, are returned.
            If resultStream IsNot Nothing Then
                Return resultStream.ToArray()
            End If

            ' This path is reached when neither flag is set, or when inflating failed without
            ' decryption; the rest of source after the flags byte comes back unchanged.
            Dim plain(CInt(source.Length - source.Position) - 1) As Byte
            source.Read(plain, 0, plain.Length)
            Return plain
        Finally
            System.Threading.Monitor.Exit(syncRoot)
        End Try

    End Function
End Class
End Namespace
