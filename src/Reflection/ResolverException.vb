Imports System
Imports System.Runtime.Serialization

Namespace RenroNor.Reflection
	''' <summary>
	''' Represents the exception that will be thrown in the case the resolving object members has failed.
	''' </summary>
	<Serializable> _
	Public Class ResolverException
		Inherits Exception

		''' <summary>
		''' Supplies a fixed default message when none is given.
		''' </summary>
		Public Sub New()
			MyBase.New("An unspecified exception occurs within resolving.")
		End Sub

		Public Sub New(ByVal message As String)
			MyBase.New(message)
		End Sub

		Public Sub New(ByVal message As String, ByVal inner As Exception)
			MyBase.New(message, inner)
		End Sub

		''' <summary>
		''' Needed so the exception can be deserialized, since the type is marked Serializable.
		''' </summary>
		Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			MyBase.New(info, context)
		End Sub

	End Class

End Namespace
