' Event argument types raised while a registry key tree is captured, written or exported. One type
' carries the direction of the processing step. An abstract base, with read and write subclasses,
' carries the exception that stopped work on one key. All of them hand hive, subkey and machine to
' RegistryEventArgs.
Namespace RenroNor.Registry

    <Serializable()> Public Class RegistrySerializationProcessingEventArgs
        Inherits RegistryEventArgs

        Private m_direction As RegistrySerializationDirection

        ''' <summary>
        ''' Private, so callers outside the class must always supply a direction.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal baseKey As RegistryHive, ByVal subKeyName As String, ByVal direction As RegistrySerializationDirection)
            Me.New(baseKey, subKeyName, ".", direction)
        End Sub

        ''' <summary>
        ''' Here machine comes after subkey, while the exception arguments below take machine first;
        ''' both forward to the base as (hive, subkey, machine).
        ''' </summary>
        Public Sub New(ByVal baseKey As RegistryHive, ByVal subKeyName As String, ByVal machineName As String, ByVal direction As RegistrySerializationDirection)
            MyBase.New(baseKey, subKeyName, machineName)
            m_direction = direction
        End Sub

        Public ReadOnly Property Direction() As RegistrySerializationDirection
            Get
                Return m_direction
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Abstract, so a handler receives either the read or the write subclass and can tell from the
    ''' type which direction failed.
    ''' </summary>
    <Serializable()> Public MustInherit Class RegistryExceptionEventArgs
        Inherits RegistryEventArgs

        Private m_exception As System.Exception

        Public Sub New(ByVal machineName As String, ByVal baseKey As RegistryHive, ByVal subKeyName As String, ByVal exception As System.Exception)
            MyBase.New(baseKey, subKeyName, machineName)
            m_exception = exception
        End Sub

        Public Overridable Function GetException() As System.Exception
            Return m_exception
        End Function

    End Class

    <Serializable()> Public Class RegistryWriteExceptionEventArgs
        Inherits RegistryExceptionEventArgs

        Public Sub New(ByVal machineName As String, ByVal baseKey As RegistryHive, ByVal subKeyName As String, ByVal exception As System.Exception)
            MyBase.New(machineName, baseKey, subKeyName, exception)
        End Sub
    End Class

    <Serializable()> Public Class RegistryReadExceptionEventArgs
        Inherits RegistryExceptionEventArgs

        Public Sub New(ByVal machineName As String, ByVal baseKey As RegistryHive, ByVal subKeyName As String, ByVal exception As System.Exception)
            MyBase.New(machineName, baseKey, subKeyName, exception)
        End Sub
    End Class

End Namespace
