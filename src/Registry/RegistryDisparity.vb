Namespace RenroNor.Registry

    ''' <summary>
    ''' The kind of a change that ComparableRegistryKey reports. The Name states are about the
    ''' name-value pairs of a key, the Value states about its subkeys, as EvaluateIsEquals reports
    ''' them.
    ''' </summary>
    Public Enum RegistryDisparityState
        ''' <summary>The data of a value changed; old and new are the value entries.</summary>
        ValueChanged
        ''' <summary>A value is gone; old is its entry.</summary>
        NameDeparted
        ''' <summary>A subkey is gone; old is its name.</summary>
        ValueDeparted
        ''' <summary>A value was added; new is its entry.</summary>
        NewName
        ''' <summary>A subkey was added; new is its name.</summary>
        NewValue
        ''' <summary>A value is found under another name; old and new are the names.</summary>
        NameRenamed
        ''' <summary>A subkey is found under another name; old and new are the names.</summary>
        ValueRenamed
    End Enum

    ''' <summary>
    ''' Receives each change that ComparableRegistryKey.EvaluateIsEquals finds.
    ''' </summary>
    Public Delegate Sub RegistryChangedStateCallback(ByVal disparity As RegistryDisparity, ByVal state As Object)

    ''' <summary>
    ''' One change found in a key since it was captured.
    ''' </summary>
    <Serializable()> Public Class RegistryDisparity

        Private m_lastWriteTime As DateTime
        Private m_baseKey As RegistryHive
        Private m_keyName As String
        Private m_state As RegistryDisparityState
        Private m_oldValue As Object
        Private m_newValue As Object

        Public Sub New(ByVal lastWriteTime As DateTime, ByVal baseKey As RegistryHive, ByVal keyName As String, ByVal state As RegistryDisparityState, ByVal oldValue As Object, ByVal newValue As Object)
            m_lastWriteTime = lastWriteTime
            m_baseKey = baseKey
            m_keyName = keyName
            m_state = state
            m_oldValue = oldValue
            m_newValue = newValue
        End Sub

        ''' <summary>
        ''' When the key last changed.
        ''' </summary>
        Public ReadOnly Property LastWriteTime() As DateTime
            Get
                Return m_lastWriteTime
            End Get
        End Property

        Public ReadOnly Property BaseKey() As RegistryHive
            Get
                Return m_baseKey
            End Get
        End Property

        ''' <summary>
        ''' The path below the hive of the key that changed.
        ''' </summary>
        Public ReadOnly Property KeyName() As String
            Get
                Return m_keyName
            End Get
        End Property

        Public ReadOnly Property State() As RegistryDisparityState
            Get
                Return m_state
            End Get
        End Property

        Public ReadOnly Property OldValue() As Object
            Get
                Return m_oldValue
            End Get
        End Property

        Public ReadOnly Property NewValue() As Object
            Get
                Return m_newValue
            End Get
        End Property

    End Class

End Namespace
