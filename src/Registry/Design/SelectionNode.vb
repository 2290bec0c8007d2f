' Describes a registry location (machine, hive and subkey path) as a small value object and lets
' the Windows Forms designer edit and persist it. SelectionNode holds the three parts, compares
' and hashes on all three, parses text of the form "hive\path" and prints the same form back.
' SelectionNodeConverter turns typed text into a node through Parse and turns a node into an
' InstanceDescriptor, so designer-generated code rebuilds it with the three-argument constructor
' or refers to the shared Empty field. RegexTypeConverter persists Regex values the same way.
Imports System.ComponentModel
Imports System.ComponentModel.Design.Serialization
Imports System.Runtime.Serialization

Namespace RenroNor.Registry.Design

    ''' <summary>
    ''' Binary serialization goes through the ISerializable pair below, GetObjectData and the
    ''' SerializationInfo constructor, which must keep using the same three entry names, BaseKey,
    ''' SubKey and Machine.
    ''' </summary>
    <Serializable()> <TypeConverter(GetType(SelectionNodeConverter))> Public NotInheritable Class SelectionNode
        Implements ISerializable

        Private m_baseKey As RegistryHive
        Private m_subKeyName As String
        Private m_machine As String

        ''' <summary>
        ''' Hive 0 with Nothing for machine and subkey. IsEmpty compares against this shared
        ''' instance, and Parse and both converter directions return or refer to it, so setting its
        ''' properties would change what every one of them treats as empty.
        ''' </summary>
        Public Shared ReadOnly Empty As New SelectionNode

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Always targets the local machine, written as ".".
        ''' </summary>
        Public Sub New(ByVal baseKey As RegistryHive, ByVal subKeyName As String)
            Me.New(".", baseKey, subKeyName)
        End Sub

        Public Sub New(ByVal machine As String, ByVal baseKey As RegistryHive, ByVal subKeyName As String)
            MyBase.New()
            m_machine = machine
            m_baseKey = baseKey
            m_subKeyName = subKeyName
        End Sub

        ''' <summary>
        ''' Reads back the three entries that GetObjectData writes.
        ''' </summary>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            m_baseKey = CType(info.GetValue("BaseKey", GetType(RegistryHive)), RegistryHive)
            m_subKeyName = CStr(info.GetValue("SubKey", GetType(String)))
            m_machine = CStr(info.GetValue("Machine", GetType(String)))
        End Sub

        <System.ComponentModel.Browsable(False)> Public ReadOnly Property IsEmpty() As Boolean
            Get
                ' This is value comparison, not identity. VB string equality treats Nothing and ""
                ' as equal, so a node with hive 0, machine "" and subkey "" also reports empty.
                Return Equals(Empty)
            End Get
        End Property

        ''' <summary>
        ''' ReadOnly(True) locks the property in the property grid only; code can still assign it.
        ''' </summary>
        <System.ComponentModel.ReadOnly(True)> Public Property MachineName() As String
            Get
                Return m_machine
            End Get
            Set(ByVal value As String)
                m_machine = value
            End Set
        End Property

        <System.ComponentModel.ReadOnly(True)> Public Property BaseKey() As RegistryHive
            Get
                Return m_baseKey
            End Get
            Set(ByVal Value As RegistryHive)
                m_baseKey = Value
            End Set
        End Property

        <System.ComponentModel.ReadOnly(True)> Public Property SubKeyName() As String
            Get
                Return m_subKeyName
            End Get
            Set(ByVal value As String)
                m_subKeyName = value
            End Set
        End Property

        ''' <summary>
        ''' Private, so it is reachable only through the ISerializable interface, which is how the
        ''' formatter calls it.
        ''' </summary>
        Private Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            If info Is Nothing Then Throw New ArgumentNullException("info")
            info.AddValue("BaseKey", BaseKey, GetType(RegistryHive))
            info.AddValue("SubKey", SubKeyName, GetType(String))
            info.AddValue("Machine", MachineName, GetType(String))
        End Sub

        ''' <summary>
        ''' Taken from the machine, hive and subkey, as Equals is.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return If(MachineName, String.Empty).GetHashCode() Xor BaseKey.GetHashCode() Xor If(SubKeyName, String.Empty).GetHashCode()
        End Function

        Public Overrides Function Equals(ByVal value As Object) As Boolean
            Dim other As SelectionNode

            If value Is Nothing OrElse Not Me.GetType Is value.GetType Then Return False
            other = CType(value, SelectionNode)

            ' Uses VB string =, so Nothing and "" match here, in step with the If(...,
            ' String.Empty) mapping in GetHashCode.
            Return other.MachineName = MachineName AndAlso _
                   other.BaseKey = BaseKey AndAlso _
                   other.SubKeyName = SubKeyName

        End Function

        ''' <summary>
        ''' Splits at the first backslash. The part before it is looked up as a hive name through
        ''' RegistryDatabase.HiveKeyNames, and the rest, including any further backslashes, becomes
        ''' the subkey path. For example, "HIVE\A\B" gives the hive for "HIVE" and the path "A\B".
        ''' The result always uses the local machine.
        ''' </summary>
        Public Shared Function Parse(ByVal value As String) As SelectionNode
            If value Is Nothing Then Throw New ArgumentNullException("value")

            Dim i As Integer = value.IndexOf("\"c)
            Dim hiveKey As RegistryHive = 0
            Dim keyPath As String = String.Empty

            ' Only the exact empty string maps to Empty; whitespace is not trimmed here, because
            ' the converter trims before calling.
            If i = -1 AndAlso value = String.Empty Then Return Empty

            If i = -1 AndAlso value <> String.Empty Then
                hiveKey = RegistryDatabase.HiveKeyNames(value)
                Return New SelectionNode(hiveKey, keyPath)
            End If

            ' A trailing backslash, as in "HIVE\", yields an empty path.
            hiveKey = RegistryDatabase.HiveKeyNames(value.Substring(0, i))
            keyPath = value.Substring(i + 1)
            Return New SelectionNode(hiveKey, keyPath)

        End Function

        ''' <summary>
        ''' The machine name is not printed, so Parse on this text gives a node on "." even when the
        ''' node was remote. "(None)" appears only when the hive is 0 and the subkey is Nothing or
        ''' empty.
        ''' </summary>
        Public Overrides Function ToString() As String
            If m_baseKey = 0 Then
                If (m_subKeyName Is Nothing OrElse m_subKeyName = String.Empty) Then Return "(None)"
            End If
            Return RegistryPathBuilder.Combine(RegistryDatabase.HiveKeyNames(m_baseKey), m_subKeyName)
        End Function
    End Class

    ''' <summary>
    ''' Lets the property grid expand a node into its three properties and accept typed "hive\path"
    ''' text.
    ''' </summary>
    Friend Class SelectionNodeConverter
        Inherits System.ComponentModel.ExpandableObjectConverter

        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(InstanceDescriptor) Then Return True
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

        ''' <summary>
        ''' A node with a nonzero hive becomes a call to New(machine, hive, subkey). Any other node
        ''' becomes a reference to SelectionNode.Empty, so a hive-0 node whose subkey is set is
        ''' persisted as Empty. The True argument marks the descriptor as complete.
        ''' </summary>
        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            If destinationType Is Nothing Then
                Throw New ArgumentNullException("destinationType")
            End If

            If (destinationType Is GetType(InstanceDescriptor) AndAlso TypeOf value Is SelectionNode) Then
                Dim node As SelectionNode = CType(value, SelectionNode)
                Dim types() As System.Type
                Dim member As System.Reflection.MemberInfo
                Dim args() As Object

                types = New Type() {GetType(String), GetType(RegistryHive), GetType(String)}
                member = GetType(SelectionNode).GetConstructor(types)

                If Not member Is Nothing AndAlso Not node Is Nothing AndAlso node.BaseKey <> 0 Then
                    args = New Object() {node.MachineName, node.BaseKey, node.SubKeyName}
                    Return New InstanceDescriptor(member, args, True)
                Else
                    member = GetType(SelectionNode).GetField("Empty")
                    Return New InstanceDescriptor(member, Nothing, True)
                End If
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
            If sourceType Is GetType(String) Then Return True
            Return MyBase.CanConvertFrom(context, sourceType)
        End Function

        ''' <summary>
        ''' Text is trimmed first, and blank text gives Empty rather than an error. Any exception
        ''' from Parse is rethrown as a FormatException that keeps the original as its inner
        ''' exception.
        ''' </summary>
        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is String Then
                Dim s As String = CType(value, String)

                If s Is Nothing Then Return SelectionNode.Empty

                s = s.Trim()

                If s.Length = 0 Then Return SelectionNode.Empty

                Try
                    Return SelectionNode.Parse(s)
                Catch ex As Exception
                    Throw New FormatException(String.Format("The string does not represent a value to create {0} instance from.", GetType(SelectionNode).FullName), ex)
                End Try
            Else
                Return MyBase.ConvertFrom(context, culture, value)
            End If
        End Function

    End Class

    Friend Class RegistryTreeViewDesigner
        Inherits System.Windows.Forms.Design.ControlDesigner

    End Class

    Friend Class RegistryComponentDesigner
        Inherits System.ComponentModel.Design.ComponentDesigner

    End Class

    ''' <summary>
    ''' Persists a Regex in designer code as New Regex(pattern, options), taking the pattern from
    ''' Regex.ToString and the options from Regex.Options.
    ''' </summary>
    Friend Class RegexTypeConverter
        Inherits TypeConverter

        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(InstanceDescriptor) Then Return True
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            If destinationType Is Nothing Then
                Throw New ArgumentNullException("destinationType")
            End If

            If destinationType Is GetType(InstanceDescriptor) AndAlso TypeOf value Is System.Text.RegularExpressions.Regex Then
                Dim regex As System.Text.RegularExpressions.Regex = CType(value, System.Text.RegularExpressions.Regex)
                Dim types() As System.Type = New Type() {GetType(String), GetType(System.Text.RegularExpressions.RegexOptions)}
                Dim member As System.Reflection.MemberInfo = GetType(System.Text.RegularExpressions.Regex).GetConstructor(types)
                Dim args() As Object = New Object() {regex.ToString, regex.Options}
                Return New InstanceDescriptor(member, args, True)
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

End Namespace
