Option Explicit On
Option Strict On

Imports System.Text
Imports System.IO

Namespace RenroNor.Net

    ''' <summary>
    ''' Represents writer wich facilitates binary data in big endian order by using a specific format.
    ''' </summary>
    <Serializable()> _
    Class BigEndianWriter
        Implements IDisposable

        ''' <summary>
        ''' The size of the buffer used to encode strings.
        ''' </summary>
        Private Const LARGE_BYTE_BUFFER_SIZE As Int32 = 256

        ''' <summary>
        ''' Backs the shared Null instance; writes go to Stream.Null and are discarded.
        ''' </summary>
        Protected Sub New()
            OutStream = IO.Stream.Null

            ''Initialize the the internal buffer.
            m_Buffer = New Byte(15) {}
            m_Encoding = Encoding.ASCII
        End Sub

        ''' <summary>
        ''' Strings and chars are encoded as ASCII unless an encoding is given.
        ''' </summary>
        Public Sub New(ByVal output As IO.Stream)
            MyClass.New(output, Text.Encoding.ASCII)
        End Sub

        Public Sub New(ByVal output As IO.Stream, ByVal encoding As Encoding)
            If (output Is Nothing) Then Throw New ArgumentNullException("output")
            If (encoding Is Nothing) Then Throw New ArgumentNullException("encoding")

            If (Not output.CanWrite) Then
                Throw New ArgumentException( _
                     "The current stream does not support writing.")
            End If

            ' The writer keeps the stream it was given and closes it on Close or Dispose.
            Me.OutStream = output

            ''Initialize the the internal buffer.
            m_Buffer = New Byte(15) {}
            m_Encoding = encoding
        End Sub

        Overridable ReadOnly Property Offset() As Int32
            Get
                Return CInt(Me.OutStream.Position)
            End Get
        End Property

        ''' <summary>
        ''' Skips one byte without writing it; this needs a seekable stream.
        ''' </summary>
        Overridable Sub Advance()
            If (Me.OutStream Is Nothing) Then
                Throw New ObjectDisposedException(Nothing, "The current stream instance is closed.")
            End If

            Me.OutStream.Position += 1
        End Sub

        Overridable Sub Advance(ByVal [step] As Int32)
            If (Me.OutStream Is Nothing) Then
                Throw New ObjectDisposedException(Nothing, "The current stream instance is closed.")
            End If

            Me.OutStream.Position += [step]
        End Sub

        ''' <summary>
        ''' Closes the current instance and releases all resource associated with that instance, 
        ''' including the underlying stream.
        ''' </summary>
        Overridable Sub Close()
            Dispose(True)
        End Sub

        ''' <summary>
        ''' Close and Dispose both close the underlying stream.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If (disposing) Then Me.OutStream.Close()
        End Sub

        Private Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

        ''' <summary>
        ''' Gets a reference to the current stream expression.
        ''' </summary>
        Overridable ReadOnly Property BaseStream() As IO.Stream
            Get
                ' Flushing first means a caller that works with the stream directly sees
                ' everything written so far.
                Flush()
                Return Me.OutStream
            End Get
        End Property

        ''' <summary>
        ''' Clears all buffers for the current binary writer unit and causes any buffered data to 
        ''' be written to the underlying device.
        ''' </summary>
        Overridable Sub Flush()
            Me.OutStream.Flush()
        End Sub

        ''' <summary>
        ''' Sets the position within the underlying stream.
        ''' </summary>
        ''' <param name="offset">
        ''' A value, measured in bytes, which represents the shift within the underlying stream.
        ''' </param>
        ''' <param name="origin">
        ''' The starting point from which shift will begin.
        ''' </param>
        ''' <returns>
        ''' The new position within the underlying stream
        ''' </returns>
        Overridable Function Seek(ByVal offset As Int32, ByVal origin As SeekOrigin) As Int64
            Return Me.OutStream.Seek(offset, origin)
        End Function

        Overridable Sub Write(ByVal value As Boolean)
            ' Booleans are written as a single byte, 1 or 0.
            m_Buffer(0) = CType(IIf(value, 1, 0), Byte)
            Me.OutStream.Write(m_Buffer, 0, 1)
        End Sub

        Overridable Sub Write(ByVal value As Byte)
            Me.OutStream.WriteByte(value)
        End Sub

        <CLSCompliant(False)> _
        Overridable Sub Write(ByVal value As SByte)
            Me.OutStream.WriteByte(CType(value And &HFF, Byte))
        End Sub

        ''' <summary>
        ''' The array is written as is, with no length prefix.
        ''' </summary>
        Overridable Sub Write(ByVal buffer() As Byte)
            If (buffer Is Nothing) Then Throw New ArgumentNullException("buffer")

            Me.OutStream.Write(buffer, 0, buffer.Length)
        End Sub

        Overridable Sub Write(ByVal buffer() As Byte, ByVal index As Int32, ByVal count As Int32)
            Me.OutStream.Write(buffer, index, count)
        End Sub

        Overridable Sub Write(ByVal ch As Char)
            m_TmpOneCharBuffer(0) = ch
            Dim length As Int32 = m_Encoding.GetBytes( _
                 m_TmpOneCharBuffer, 0, 1, m_Buffer, 0)
            Me.OutStream.Write(m_Buffer, 0, length)
        End Sub

        Overridable Sub Write(ByVal chars() As Char)
            If (chars Is Nothing) Then Throw New ArgumentNullException("chars")

            Dim buffer() As Byte = m_Encoding.GetBytes(chars, 0, chars.Length)
            Me.OutStream.Write(buffer, 0, buffer.Length)
        End Sub


        Overridable Sub Write(ByVal chars() As Char, ByVal index As Int32, ByVal count As Int32)
            Dim buffer() As Byte = m_Encoding.GetBytes(chars, index, count)
            Me.OutStream.Write(buffer, 0, buffer.Length)
        End Sub

        Overridable Sub Write(ByVal value As Int16)
            Dim originValue As Int16 = _
                 ByteOrderTransform.HostToNetworkOrder(value)
            BitConverter.GetBytes(originValue).CopyTo(m_Buffer, 0)
            Me.OutStream.Write(m_Buffer, 0, 2)
        End Sub

        <CLSCompliant(False)> _
        Overridable Sub Write(ByVal value As UInt16)
            Dim originValue As Int16 = ByteOrderTransform.HostToNetworkOrder( _
                 BitConverter.ToInt16(BitConverter.GetBytes(value), 0))
            BitConverter.GetBytes(originValue).CopyTo(m_Buffer, 0)
            Me.OutStream.Write(m_Buffer, 0, 2)
        End Sub

        Overridable Sub Write(ByVal value As Int32)
            Dim originValue As Int32 = ByteOrderTransform.HostToNetworkOrder(value)
            BitConverter.GetBytes(originValue).CopyTo(m_Buffer, 0)
            Me.OutStream.Write(m_Buffer, 0, 4)
        End Sub

        <CLSCompliant(False)> _
        Overridable Sub Write(ByVal value As UInt32)
            Dim originValue As Int32 = ByteOrderTransform.HostToNetworkOrder( _
                 BitConverter.ToInt32(BitConverter.GetBytes(value), 0))
            BitConverter.GetBytes(originValue).CopyTo(m_Buffer, 0)
            Me.OutStream.Write(m_Buffer, 0, 4)
        End Sub

        Overridable Sub Write(ByVal value As Int64)
            Dim originValue As Int64 = _
                 ByteOrderTransform.HostToNetworkOrder(value)
            BitConverter.GetBytes(originValue).CopyTo(m_Buffer, 0)
            Me.OutStream.Write(m_Buffer, 0, 8)
        End Sub

        <CLSCompliant(False)> _
        Overridable Sub Write(ByVal value As UInt64)
            Dim originValue As Int64 = _
                 ByteOrderTransform.HostToNetworkOrder(BitConverter.ToInt64(BitConverter.GetBytes(value), 0))
            BitConverter.GetBytes(originValue).CopyTo(m_Buffer, 0)
            Me.OutStream.Write(m_Buffer, 0, 8)
        End Sub

        ''' <summary>
        ''' The format matches ReadString: a 7-bit encoded byte count, then the encoded bytes. A
        ''' null string throws rather than being written as empty.
        ''' </summary>
        Overridable Sub Write(ByVal value As String)
            If (value Is Nothing) Then Throw New ArgumentNullException("value")

            '' Count bytes was needed to encode given string (not characters count).
            Dim length As Int32 = m_Encoding.GetByteCount(value)
            Write7BitEncodedInt(length)

            '' Encode the string through the large buffer and write 
            '' it into the stream.
            If (m_LargeByteBuffer Is Nothing) Then
                m_LargeByteBuffer = New Byte(LARGE_BYTE_BUFFER_SIZE - 1) {}
                ' m_MaxChars is how many chars always fit in 256 bytes. For example, if
                ' GetMaxByteCount(1) returns 4, 64 chars are encoded per chunk.
                m_MaxChars = LARGE_BYTE_BUFFER_SIZE \ m_Encoding.GetMaxByteCount(1)
            End If

            ' A string whose encoded length fits the 256-byte buffer is encoded in a single call.
            If (length <= LARGE_BYTE_BUFFER_SIZE) Then
                m_Encoding.GetBytes(value, 0, value.Length, m_LargeByteBuffer, 0)
                Me.OutStream.Write(m_LargeByteBuffer, 0, length)
            Else
                Dim offset As Int32 = 0
                Dim remain As Int32 = value.Length
                Dim toEncode As Int32

                Dim toWrite As Int32

                While (remain > 0)
                    toEncode = If((remain > m_MaxChars), _
                         m_MaxChars, remain)
                    ' A chunk never ends between the two halves of a surrogate pair.
                    If (toEncode < remain AndAlso Char.IsHighSurrogate(value(offset + toEncode - 1))) Then toEncode -= 1
                    toWrite = m_Encoding.GetBytes( _
                         value, offset, toEncode, m_LargeByteBuffer, 0)
                    Me.OutStream.Write(m_LargeByteBuffer, 0, toWrite)
                    ' offset and remain count chars, not bytes.
                    offset += toEncode : remain -= toEncode
                End While
            End If
        End Sub


        ''' <summary>
        ''' Writes the low 7 bits first and sets the high bit on every byte but the last. Example:
        ''' 300 is written as AC 02, and any value below 128 takes one byte.
        ''' </summary>
        Protected Friend Sub Write7BitEncodedInt(ByVal value As Int32)
            '' Write out an int 7 bits at a time. The high bit of the byte, 
            '' when on, tells reader to continue reading more bytes.
            While (value >= &H80)

                '' Write next 7 bits and set high bit to indicate 
                '' more of value to be encoded.
                Write(CType((value Or &H80) And &HFF, Byte))

                value >>= 7
            End While

            '' Write last 7 bits.
            Write(CType(value, Byte))
        End Sub

#Region "Private Fields."

        Private m_Buffer() As Byte

        Private m_LargeByteBuffer() As Byte

        Private m_MaxChars As Int32

        Protected OutStream As IO.Stream

        Private m_Encoding As Encoding

        Private m_TmpOneCharBuffer(0) As Char

#End Region

        ''' <summary>
        ''' Specifies a <see cref="BigEndianWriter" /> object that writes to 
        ''' <see cref="IO.Stream.Null" />. This field is read-only.
        ''' </summary>
        Public Shared ReadOnly [Null] As BigEndianWriter = New BigEndianWriter

    End Class

End Namespace
