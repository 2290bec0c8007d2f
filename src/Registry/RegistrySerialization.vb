Namespace RenroNor.Registry

    ''' <summary>
    ''' Outbound while a snapshot is captured from the registry, Inbound while it is written to the
    ''' registry or to a sequence writer.
    ''' </summary>
    Public Enum RegistrySerializationDirection
        Inbound
        Outbound
    End Enum

    Public Delegate Sub RegistrySerializationProcessEventHandler(ByVal sender As Object, ByVal e As RegistrySerializationProcessingEventArgs)
    Public Delegate Sub RegistryWriteExceptionEventHandler(ByVal sender As Object, ByVal e As RegistryWriteExceptionEventArgs)
    Public Delegate Sub RegistryReadExceptionEventHandler(ByVal sender As Object, ByVal e As RegistryReadExceptionEventArgs)

    ''' <summary>
    ''' Builds registry paths.
    ''' </summary>
    Public NotInheritable Class RegistryPathBuilder

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Joins two parts of a path with a backslash; an empty part gives the other.
        ''' </summary>
        Public Shared Function Combine(ByVal parent As String, ByVal child As String) As String
            If String.IsNullOrEmpty(parent) Then Return child
            If String.IsNullOrEmpty(child) Then Return parent
            Return parent & "\" & child
        End Function

        ''' <summary>
        ''' The full path of a key below a hive, such as HKEY_CURRENT_USER\Software.
        ''' </summary>
        Public Shared Function CreatePath(ByVal baseKey As RegistryHive, ByVal subKeyName As String) As String
            Return Combine(RegistryDatabase.HiveKeyNames(baseKey), subKeyName)
        End Function

    End Class

    ''' <summary>
    ''' Checks machine names.
    ''' </summary>
    Public NotInheritable Class SyntaxValidator

        Private Sub New()
        End Sub

        ''' <summary>
        ''' True when the name already has the leading \\.
        ''' </summary>
        Public Shared Function CheckMachineName(ByVal machineName As String) As Boolean
            Return machineName IsNot Nothing AndAlso machineName.StartsWith("\\")
        End Function

        ''' <summary>
        ''' False for Nothing, empty, "." and this machine's own name, with or without \\.
        ''' </summary>
        Public Shared Function IsRemoteMachine(ByVal machineName As String) As Boolean
            If String.IsNullOrEmpty(machineName) OrElse machineName = "." Then Return False
            Return Not String.Equals(machineName.TrimStart("\"c), System.Environment.MachineName, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
