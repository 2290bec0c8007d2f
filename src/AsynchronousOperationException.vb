Option Explicit On
Option Strict On

Imports System

Namespace RenroNor

    ''' <summary>
    ''' Represents an exception that occurs within an asynchronous operation.
    ''' </summary>
    <Serializable()> _
    Public Class AsynchronousOperationException
        Inherits Exception

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AsynchronousOperationException">
        ''' </see> class with a default error message.
        ''' </summary>
        Public Sub New()
            ' Message used when no details are given.
            MyBase.New("An unspecified exception occurs within an asynchronous " & _
                "operation.")
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AsynchronousOperationException" /> 
        ''' class with a specified error message.
        ''' </summary>
        ''' <param name="message">A message that describes the error.</param>
        Public Sub New(ByVal message As String)
            ' No inner exception is attached.
            MyBase.New(message, Nothing)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AsynchronousOperationException" /> 
        ''' class with a specified error message and a reference to the inner exception that 
        ''' is the cause of this exception.
        ''' </summary>
        ''' <param name="message">The error message that explains the reason for the exception.</param>
        ''' <param name="innerException">
        ''' The exception that is the cause of the current exception. If the <paramref name="innerException" /> 
        ''' parameter is not a <c>null</c> reference, the current exception is raised in a catch block 
        ''' that handles the inner exception.
        ''' </param>
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AsynchronousOperationException" /> class 
        ''' with a specified serialized data.
        ''' </summary>
        ''' <param name="info">
        ''' The <see cref="Runtime.Serialization.SerializationInfo">information</see> object 
        ''' that contains all the serialized objects data about the exception being thrown.
        ''' </param>
        ''' <param name="context">
        ''' The <see cref="Runtime.Serialization.StreamingContext">information</see> that 
        ''' contains contextual information about the source or destination.
        ''' </param>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
             ByVal context As System.Runtime.Serialization.StreamingContext)

            ' Required so the serializable exception can be rebuilt on deserialization, for
            ' example when it crosses an application domain boundary.
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace
