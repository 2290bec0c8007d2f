Option Explicit On
Option Strict On

Imports System

Namespace RenroNor

    ''' <summary>
    ''' Wraps an array of bytes so that two arrays can be compared by value 
    ''' and used as a key in a hashtable or similar collections.
    ''' </summary>
    <Serializable()> _
    Friend Class ByteArrayWrapper
        '' Field that represents a reference to array of bytes.
        Private m_bytes() As Byte

        ''' <summary>
        ''' Prevents a default instance of the <see cref="ByteArrayWrapper" /> class. 
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Prevents a default instance of the <see cref="ByteArrayWrapper" /> class
        ''' with an array of bytes specification.
        ''' </summary>
        Private Sub New(ByVal bytes() As Byte)
            ' The array is kept by reference, not copied. Changing its first 16 bytes while the
            ' wrapper is a hashtable key changes its hash code, and the entry can no longer be
            ' found.
            Me.m_bytes = bytes
        End Sub


        ''' <summary>
        ''' Returns a new instance of <see cref="ByteArrayWrapper" /> 
        ''' that has been initialized with a new array of bytes.
        ''' </summary>
        ''' <param name="bytes">Any array of bytes.</param>
        ''' <returns>
        ''' An instance of <see cref="ByteArrayWrapper" /> class.
        ''' </returns>
        Public Shared Function Initialize(ByVal bytes() As Byte) As ByteArrayWrapper
            ' The only way to create a wrapper; Nothing is accepted.
            Return New ByteArrayWrapper(bytes)
        End Function

        ''' <summary>
        ''' Returns a reference to the array which was passed on the 
        ''' <see cref="Initialize"></see> method.
        ''' </summary>
        Public ReadOnly Property Bytes() As Byte()
            Get
                Return Me.m_bytes
            End Get
        End Property

        ''' <summary>
        ''' Compare the actual array to the specified object.
        ''' </summary>
        ''' <param name="obj">Another array object.</param>
        ''' <returns>
        ''' Determines whether the specified object is a byte array wrapper with equal bytes.
        ''' </returns>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Two wrappers around Nothing compare equal and both hash to 0.
            If (obj Is Nothing OrElse obj.GetType IsNot GetType(ByteArrayWrapper)) Then Return False
            Return ArrayHelper.ArraysEqual(Me.m_bytes, _
                CType(obj, ByteArrayWrapper).Bytes)
        End Function

        ''' <summary>
        ''' Generates the 32-bit integer hash code for the current array.
        ''' </summary>
        ''' <returns>
        ''' For more informations view <see cref="ArrayHelper.GenerateHashCode(System.Byte[])" />.
        ''' </returns>
        Public Overrides Function GetHashCode() As Int32
            Return ArrayHelper.GenerateHashCode(Me.m_bytes)
        End Function

    End Class

End Namespace
