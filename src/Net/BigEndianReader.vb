Option Explicit On
Option Strict On

Imports System.Text
Imports System.IO

Namespace RenroNor.Net

    ''' <summary>
    ''' Represents a reader wich facilitates binary data which writen with big-endian order by 
    ''' using a specific format.
    ''' </summary>
    Class BigEndianReader
        Implements IDisposable

        ''' <summary>
        ''' A stream to wich writes and reads will be performed.
        ''' </summary>
        Private m_stream As IO.Stream

        ''' <summary>
        ''' An internal buffer to reduce number of read operations from the stream.
        ''' </summary>
        Private m_buffer() As Byte

        ''' <summary>
        ''' The decoder is created once per reader and reused by every ReadString call, so a
        ''' multibyte character split across two 128-byte blocks is completed when the next block is
        ''' decoded.
        ''' </summary>
        Private m_decoder As Decoder

        ''' <summary>
        ''' Byte and char scratch buffers for ReadString; they are allocated on the first non-empty
        ''' string and then reused.
        ''' </summary>
        Private m_charBytes() As Byte

        Private m_charBuffer() As Char

        ''' <summary>
        ''' Upper bound on the bytes read and decoded in one ReadString block.
        ''' </summary>
        Private Const MaxCharBytesSize As Int32 = 128

        ''' <summary>
        ''' The memory stream is a read-only view of the caller's array, so Offset counts from
        ''' index, not from the start of buffer.
        ''' </summary>
        Public Sub New(ByVal buffer() As Byte, ByVal index As Int32, ByVal count As Int32)
            MyClass.New(New MemoryStream(buffer, index, count, False))
        End Sub


        ''' <summary>
        ''' Strings are decoded as UTF-8 unless an encoding is given.
        ''' </summary>
        Public Sub New(ByVal input As IO.Stream)
            MyClass.New(input, New UTF8Encoding)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="BigEndianReader" /> class.
        ''' </summary>
        ''' <param name="input">The stream to wich reads will be performed.</param>
        ''' <param name="encoding">The encoding that will be used in string decoding.</param>
        ''' <exception cref="ArgumentNullException">
        ''' When at least one of arguments was <c>null</c> reference.
        ''' </exception>
        Public Sub New(ByVal input As IO.Stream, ByVal encoding As Encoding)
            If (input Is Nothing) Then Throw New ArgumentNullException("input")
            If (encoding Is Nothing) Then Throw New ArgumentNullException("encoding")

            If (Not input.CanRead) Then
                Throw New ArgumentException("The current stream does not support reading.")
            End If

            m_stream = input

            ' The scratch buffer must hold the widest fixed-size value. Its size is the larger of
            ' 16 and the encoding's maximum bytes for one character, so the 8-byte reads always
            ' fit.
            Dim length As Int32 = encoding.GetMaxByteCount(1)

            If (length < 16) Then
                length = 16
            End If

            '' Initialize the the decoder that allow to read 
            '' characters according to the given encoding.
            m_decoder = encoding.GetDecoder()

            ''Initialize the the internal buffer.
            m_buffer = New Byte(length - 1) {}
        End Sub

        ''' <summary>
        ''' Position is converted with CInt, so a position beyond Int32.MaxValue raises
        ''' OverflowException here.
        ''' </summary>
        Public Overridable ReadOnly Property Offset() As Int32
            Get
                Return CInt(m_stream.Position)
            End Get
        End Property

        ''' <summary>
        ''' Closes the current instance and releases all resource associated with that instance, 
        ''' including the underlying stream.
        ''' </summary>
        Overridable Sub Close()
            Dispose(True)
        End Sub


        ''' <summary>
        ''' The stream is closed only when disposing is True. Clearing both fields is what makes
        ''' later calls see a closed reader, since the read methods check m_stream for Nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If (disposing AndAlso Not IsNothing(m_stream)) Then
                m_stream.Close()
            End If

            m_stream = Nothing : m_buffer = Nothing
        End Sub

        Private Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

        ''' <summary>
        ''' Moves the position without reading. This needs a seekable stream, because setting
        ''' Position on other streams raises NotSupportedException.
        ''' </summary>
        Overridable Sub Advance()
            If (m_stream Is Nothing) Then
                Throw New ObjectDisposedException(Nothing, "The current stream instance is closed.")
            End If

            m_stream.Position += 1
        End Sub

        ''' <summary>
        ''' A negative step moves the position back.
        ''' </summary>
        Overridable Sub Advance(ByVal [step] As Int32)
            If (m_stream Is Nothing) Then
                Throw New ObjectDisposedException(Nothing, "The current stream instance is closed.")
            End If

            m_stream.Position += [step]
        End Sub

        ''' <summary>
        ''' Reads the specified count of bytes from the stream into the byte array and returns that 
        ''' array.
        ''' </summary>
        ''' <param name="count">The quantity of bytes being read.</param>
        ''' <returns>The array of bytes that was bytesRead.</returns>
        ''' <exception cref="ArgumentOutOfRangeException">
        ''' The value for the quantity of bytesRead bytes was out of range.
        ''' </exception>
        ''' <exception cref="ObjectDisposedException">
        ''' The operation cannot be performed because the current stream was closed.
        ''' </exception>
        Overridable Function ReadBytes(ByVal count As Int32) As Byte()
            If (count < 0) Then Throw New ArgumentOutOfRangeException("count")
            If (m_stream Is Nothing) Then
                Throw New ObjectDisposedException(Nothing, "The current stream instance is closed.")
            End If

            ' With count = 0 the first Read returns 0 and an empty array is returned.
            Dim result() As Byte = New Byte(count - 1) {}
            Dim offset As Int32 = 0

            Dim bytesRead As Int32
            Do
                ' Read may return fewer bytes than asked, so reading goes on until count is met or
                ' the stream ends.
                bytesRead = m_stream.Read(result, offset, count)
                If (bytesRead = 0) Then Exit Do
                offset += bytesRead : count -= bytesRead
            Loop While (count > 0)

            ' At the end of the stream the result is trimmed instead of raising an error; asking
            ' for 10 bytes with 4 left returns a 4-byte array.
            If (offset <> result.Length) Then
                Dim copy(offset - 1) As Byte
                System.Buffer.BlockCopy(result, 0, copy, 0, offset)
                result = copy
            End If

            Return result
        End Function

        ''' <summary>
        ''' Any nonzero byte reads as True.
        ''' </summary>
        Overridable Function ReadBoolean() As Boolean
            FillBuffer(1)
            Return (m_buffer(0) <> 0)
        End Function


        Overridable Function ReadUInt8() As Byte
            FillBuffer(1)
            Return m_buffer(0)
        End Function


        <CLSCompliant(False)> _
        Overridable Function ReadInt8() As SByte
            FillBuffer(1)
            Return CType((CInt(m_buffer(0)) << 24) >> 24, SByte)
        End Function


        Overridable Function ReadInt16() As Int16
            FillBuffer(2)

            '' Convert array of byte to the 16-bit integer value and 
            '' transform the value from network order.
            Dim value As Int16 = CType((m_buffer(0) And &HFF) _
                 Or ((CInt(m_buffer(1)) << 24) >> 16), Int16)
            Return ByteOrderTransform.NetworkToHostOrder(value)
        End Function


        <CLSCompliant(False)> _
        Overridable Function ReadUInt16() As UInt16
            FillBuffer(2)

            '' Convert array of byte to the 16-bit unsigned integer value and 
            '' transform the value from network order.
            Dim value As UInt16 = CType((m_buffer(0) And &HFF) _
                 Or (CInt(m_buffer(1)) << 8), UInt16)
            Return BitConverter.ToUInt16(BitConverter.GetBytes(ByteOrderTransform.NetworkToHostOrder( _
                 BitConverter.ToInt16(BitConverter.GetBytes(value), 0))), 0)
        End Function


        Overridable Function ReadInt32() As Int32
            FillBuffer(4)

            '' Convert array of byte to the 32-bit integer value and 
            '' transform the value from network order.
            Dim value As Int32 = (m_buffer(0) And &HFF) _
                 Or (CInt(m_buffer(1)) << 8) _
                 Or (CInt(m_buffer(2)) << 16) _
                 Or (CInt(m_buffer(3)) << 24)
            ' The value is assembled with the first stream byte in the lowest bits, then handed to
            ' ByteOrderTransform for the network-order conversion.
            Return ByteOrderTransform.NetworkToHostOrder(value)
        End Function


        <CLSCompliant(False)> _
        Overridable Function ReadUInt32() As UInt32
            FillBuffer(4)

            '' Convert array of byte to the 32-bit unsigned integer value and 
            '' transform the value from network order.
            Dim value As UInt32 = m_buffer(0) _
                 Or CUInt(m_buffer(1)) << 8 _
                 Or CUInt(m_buffer(2)) << 16 _
                 Or CUInt(m_buffer(3)) << 24
            Return BitConverter.ToUInt32(BitConverter.GetBytes(ByteOrderTransform.NetworkToHostOrder( _
                 BitConverter.ToInt32(BitConverter.GetBytes(value), 0))), 0)
        End Function


        Overridable Function ReadInt64() As Int64
            FillBuffer(8)

            '' Convert array of bytes to the four-byte elements of 64-bit 
            '' integer value.
            Dim firstPart As UInt32 = m_buffer(0) _
                 Or CUInt(m_buffer(1)) << 8 _
                 Or CUInt(m_buffer(2)) << 16 _
                 Or CUInt(m_buffer(3)) << 24

            Dim secondPart As UInt32 = m_buffer(4) _
                 Or CUInt(m_buffer(5)) << 8 _
                 Or CUInt(m_buffer(6)) << 16 _
                 Or CUInt(m_buffer(7)) << 24

            '' Convert the four-byte parts to the 64-bit integer value and 
            '' transform the value from network order.
            Dim value As Int64 = CLng(secondPart) << 32 Or firstPart
            ' Bytes 0 to 3 form the low half and bytes 4 to 7 the high half. CLng widens
            ' secondPart before the shift so its bits are not lost.
            Return ByteOrderTransform.NetworkToHostOrder(value)
        End Function


        <CLSCompliant(False)> _
        Overridable Function ReadUInt64() As UInt64
            FillBuffer(8)

            '' Convert array of bytes to the four-byte elements of 64-bit 
            '' unsigned integer value.
            Dim firstPart As UInt32 = m_buffer(0) _
                 Or CUInt(m_buffer(1)) << 8 _
                 Or CUInt(m_buffer(2)) << 16 _
                 Or CUInt(m_buffer(3)) << 24

            Dim secondPart As UInt32 = m_buffer(4) _
                 Or CUInt(m_buffer(5)) << 8 _
                 Or CUInt(m_buffer(6)) << 16 _
                 Or CUInt(m_buffer(7)) << 24

            '' Convert the four-byte parts to the 64-bit unsigned integer 
            '' value and transform the value from network order.
            Dim value As Int64 = CLng(secondPart) << 32 Or firstPart
            ' The Int64 bit pattern is reinterpreted as UInt64 through BitConverter, so values
            ' above Int64.MaxValue pass without an overflow check.
            Return BitConverter.ToUInt64(BitConverter.GetBytes( _
                 ByteOrderTransform.NetworkToHostOrder(value)), 0)
        End Function

        ''' <summary>
        ''' Fills m_buffer from index 0 with exactly numBytes bytes or throws EndOfStreamException.
        ''' numBytes must not exceed the buffer length, which is at least 16.
        ''' </summary>
        Protected Overridable Sub FillBuffer(ByVal numBytes As Int32)
            Dim offset As Int32 = 0
            Dim number As Int32 = 0

            '' Check whether current stream was closed.
            If (m_stream Is Nothing) Then
                Throw New ObjectDisposedException(Nothing, "The current stream instance is closed.")
            End If

            ' A single byte goes through ReadByte, where -1 marks the end of the stream.
            If (numBytes = 1) Then
                number = m_stream.ReadByte()

                If (number = -1) Then
                    '' No byte left in the stream.
                    Throw New EndOfStreamException( _
                         "Unable to read beyond the end of the stream.")
                End If

                m_buffer(0) = CType(number, Byte)
            Else
                Do
                    '' Read required quantity of bytes from the 
                    '' stream and update offset of local buffer.
                    number = m_stream.Read(m_buffer, offset, numBytes - offset)

                    If (number = 0) Then
                        '' No data was bytesRead from the stream.
                        Throw New EndOfStreamException( _
                             "Unable to read beyond the end of the stream.")
                    End If

                    offset += number
                Loop Until (offset >= numBytes)
            End If
        End Sub

        ''' <summary>
        ''' Format: a 7-bit encoded byte length (not a character count), followed by that many
        ''' encoded bytes. A zero length returns String.Empty without allocating the buffers.
        ''' </summary>
        Overridable Function ReadString() As String
            Dim currPos As Int32 = 0

            '' Check whether current stream was closed.
            If (m_stream Is Nothing) Then
                ' A closed reader raises IOException here rather than ObjectDisposedException.
                Throw New IOException()
            End If

            '' Read in the length of the string.
            Dim strLength As Int32 = Read7BitEncodedInt()
            ' A negative decoded length is rejected.
            If (strLength < 0) Then
                Throw New IOException()
            ElseIf (strLength = 0) Then
                Return String.Empty
            End If

            If (m_charBytes Is Nothing) Then
                m_charBytes = New Byte(MaxCharBytesSize - 1) {}
            End If

            If (m_charBuffer Is Nothing) Then
                m_charBuffer = New Char(MaxCharBytesSize - 1) {}
            End If

            Dim builder As Text.StringBuilder = Nothing

            '' We have a string of non-zero length. Now create to do 
            '' the actual reading.

            Do
                '' Need to know how many bytes to read.
                Dim readLength As Int32 _
                     = If(((strLength - currPos) > MaxCharBytesSize), _
                     MaxCharBytesSize, (strLength - currPos))

                '' Now read in the number of bytes required for this block.
                Dim toRead As Int32 = m_stream.Read(m_charBytes, 0, readLength)
                ' A stream that ends before strLength bytes have been read raises
                ' EndOfStreamException.
                If (toRead = 0) Then Throw New EndOfStreamException()

                '' Decode the characters in the byte array; bytes left in the decoder from the
                '' block before can make more chars than bytes.
                Dim needed As Int32 = m_decoder.GetCharCount(m_charBytes, 0, toRead)
                If (needed > m_charBuffer.Length) Then m_charBuffer = New Char(needed - 1) {}
                Dim numRead As Int32 = m_decoder.GetChars( _
                     m_charBytes, 0, toRead, m_charBuffer, 0)

                ' When the whole string was read in one block 
                ' return it directly.
                If ((currPos = 0) AndAlso (toRead = strLength)) _
                     Then Return New String(m_charBuffer, 0, numRead)

                '' We've already read data, this will require the 
                '' string builder type route.
                If (builder Is Nothing) Then
                    builder = New Text.StringBuilder(strLength)
                End If

                builder.Append(m_charBuffer, 0, numRead)
                ' currPos counts bytes consumed, not characters, because it is compared with the
                ' byte length.
                currPos += toRead
            Loop Until (currPos >= strLength)
            Return builder.ToString
        End Function

        ''' <summary>
        ''' Each byte carries 7 value bits, lowest group first, and a set high bit means another
        ''' byte follows. Example: bytes AC 02 give 0x2C + (2 &lt;&lt; 7) = 300.
        ''' </summary>
        Protected Friend Function Read7BitEncodedInt() As Int32
            Dim result As Int32 = 0, shift As Int32 = 0
            Dim current As Byte

            '' Read the 7-bit integer byte by byte.
            Do
                '' Read the encoded int's next byte.
                current = ReadUInt8()

                '' Add its lower 7 bits into the result.
                result = result Or (current And 127) << shift
                shift += 7
            Loop While ((current And 128) <> 0)

            Return result
        End Function

    End Class

End Namespace
