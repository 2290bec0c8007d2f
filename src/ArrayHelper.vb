Option Explicit On
Option Strict On

Imports System

Namespace RenroNor

    ''' <summary>
    ''' Represents a helper object that represent a various operations that provide resolving 
    ''' different data into arrays implementation.
    ''' </summary>
    Class ArrayHelper

        ''' <summary>
        ''' Determines whether the specified arrays contains the same values.
        ''' </summary>
        ''' <param name="array1">The first array being compared.</param>
        ''' <param name="array2">The second array being compared.</param>
        ''' <returns>
        ''' <c>true</c> when the first array is equals to the second array; 
        ''' otherwise <c>false</c>. 
        ''' </returns>
        Public Shared Function ArraysEqual( _
            ByVal array1 As Array, ByVal array2 As Array) As Boolean

            ' The same reference, including both being Nothing, counts as equal.
            If (array1 Is array2) Then Return True
            If (array1 Is Nothing OrElse array2 Is Nothing) Then Return False

            If (Not array1.Equals(array2)) Then
                If (array1.Length <> array2.Length) Then Return False

                ' Elements are compared with Object.Equals, so boxed values compare by value.
                ' GetValue with a single index expects one-dimensional arrays.
                For index As Int32 = 0 To array1.Length - 1
                    If (Not Object.Equals(array1.GetValue(index), array2.GetValue(index))) Then
                        Return False
                    End If
                Next
            End If

            Return True
        End Function

        ''' <summary>
        ''' Generates the 32-bit integer hash code for the specific array of bytes.
        ''' </summary>
        ''' <param name="data">The array of bytes to be used as data.</param>
        ''' <returns>
        ''' The hash code of the specific array of bytes.
        ''' </returns>
        Public Shared Function GenerateHashCode(ByVal data() As Byte) As Int32
            ' Nothing and empty arrays both hash to 0.
            If (data Is Nothing) Then Return 0

            ' Only the first 16 bytes count, read from the last of them down to index 0, so arrays
            ' sharing those bytes always collide. Example: {1, 2} gives 2, then 2 * 65599 + 1 =
            ' 131199.
            Dim index As Int32 = Math.Min(data.Length, 16) - 1, result As Int32 = 0
            While (index > -1)
                ' It is just the simplest hash over at most the first 
                ' 16 bytes with a prime multiplier; only the low 32 
                ' bits of the result are kept.
                result = CInt(((CLng(result) * &H1003F + data(index)) << 32) >> 32)
                index -= 1
            End While

            Return result
        End Function

    End Class

End Namespace
