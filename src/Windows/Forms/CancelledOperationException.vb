Namespace RenroNor.Windows.Forms

    ''' <summary>
    ''' Represents an exception that occurs when the user cancels a running operation.
    ''' </summary>
    <Serializable()> _
    Public Class CancelledOperationException
        Inherits Exception

        ''' <summary>
        ''' Initializes a new instance of the <see cref="CancelledOperationException" /> class.
        ''' </summary>
        Public Sub New()
            ' This default message is the one raised by AsyncInvokerForm when its dialog closes
            ' before the worker finishes.
            Me.New("The user cancelled running operation.")
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="CancelledOperationException" /> 
        ''' class with a specified error message.
        ''' </summary>
        ''' <param name="message">A message that describes the error.</param>
        Public Sub New(ByVal message As String)
            ' No inner exception is attached.
            Me.New(message, Nothing)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="CancelledOperationException" /> class 
        ''' with a specified serialized data.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
             ByVal context As System.Runtime.Serialization.StreamingContext)

            ' Needed so the serializable exception can be rebuilt when it is deserialized.
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="CancelledOperationException" /> 
        ''' class with a specified error message and a reference to the inner exception.
        ''' </summary>
        ''' <param name="message">The error message that explains the reason for the exception.</param>
        ''' <param name="innerException">The exception that is the cause of the current exception.</param>
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

End Namespace
