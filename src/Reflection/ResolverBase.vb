Imports System.Reflection

Namespace RenroNor.Reflection

    ''' <summary>
    ''' The kind of member an AccessibleAttribute gives access to.
    ''' </summary>
    Public Enum ResolverTarget
        Method
        [Property]
        Field
    End Enum

    ''' <summary>
    ''' The accessor of an event that a resolver calls.
    ''' </summary>
    Public Enum EventSection
        AddMethod
        RemoveMethod
        RaiseMethod
    End Enum

    ''' <summary>
    ''' The accessor of a property that a resolver calls.
    ''' </summary>
    Public Enum PropertySection
        GetAccessor
        SetAccessor
    End Enum

    ''' <summary>
    ''' Whether a resolver reads or writes a field.
    ''' </summary>
    Public Enum FieldMode
        [Get]
        [Set]
    End Enum

    ''' <summary>
    ''' Calls a method by its name.
    ''' </summary>
    Public Interface IReflectMethod
        Function Invoke(ByVal memberName As String, ByVal type As Type, ByVal parameters() As Object) As Object
        Function Invoke(ByVal memberName As String, ByVal target As Object, ByVal type As Type, ByVal parameters() As Object) As Object
    End Interface

    ''' <summary>
    ''' Reads and writes a property by its name.
    ''' </summary>
    Public Interface IReflectProperty
        Function GetProperty(ByVal memberName As String, ByVal targetType As Type, ByVal index() As Object) As Object
        Function GetProperty(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal index() As Object) As Object
        Sub SetProperty(ByVal memberName As String, ByVal targetType As Type, ByVal index() As Object, ByVal value As Object)
        Sub SetProperty(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal index() As Object, ByVal value As Object)
    End Interface

    ''' <summary>
    ''' Reads and writes a field by its name.
    ''' </summary>
    Public Interface IReflectField
        Function GetField(ByVal memberName As String, ByVal targetType As Type) As Object
        Function GetField(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type) As Object
        Sub SetField(ByVal memberName As String, ByVal targetType As Type, ByVal value As Object)
        Sub SetField(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal value As Object)
    End Interface

    ''' <summary>
    ''' Adds and removes event handlers by the event's name.
    ''' </summary>
    Public Interface IReflectEvent
        Sub HandleEvent(ByVal memberName As String, ByVal targetType As Type, ByVal parameters() As Object, ByVal section As EventSection)
        Sub HandleEvent(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal parameters() As Object, ByVal section As EventSection)
    End Interface

    ''' <summary>
    ''' Names the method that a resolver calls and the type that holds it; put on a type for a
    ''' SingleMethodResolver, on a method for a MutableMethodResolver.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Method, AllowMultiple:=False, Inherited:=True)> _
    Public NotInheritable Class MethodDescriptorAttribute
        Inherits Attribute

        Private ReadOnly m_memberName As String
        Private ReadOnly m_holderType As Type

        Public Sub New(ByVal memberName As String, ByVal holderType As Type)
            m_memberName = memberName
            m_holderType = holderType
        End Sub

        Public ReadOnly Property MemberName() As String
            Get
                Return m_memberName
            End Get
        End Property

        Public ReadOnly Property HolderType() As Type
            Get
                Return m_holderType
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A resolver was made for a type or method without a MethodDescriptorAttribute.
    ''' </summary>
    <Serializable()> Public Class MissingMemberDescriptorAttributeException
        Inherits Exception

        Public Sub New()
            MyBase.New("The type declares no member with a MethodDescriptorAttribute.")
        End Sub

        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

    ''' <summary>
    ''' The base of the resolvers, which reach members through reflection and keep what they found
    ''' in a cache shared by the application domain.
    ''' </summary>
    <Serializable()> Public MustInherit Class ResolverBase

        Private m_invokeAttributes As BindingFlags
        <NonSerialized()> Private m_binder As Binder

        ''' <summary>
        ''' The members found so far, by CreateCacheKey; Nothing for a key not found.
        ''' </summary>
        Protected Friend Shared ReadOnly ReflectionInfoCache As Hashtable = Hashtable.Synchronized(New Hashtable())

        Protected Property InvokeAttributes() As BindingFlags
            Get
                Return m_invokeAttributes
            End Get
            Set(ByVal value As BindingFlags)
                m_invokeAttributes = value
            End Set
        End Property

        Protected Property Binder() As Binder
            Get
                Return m_binder
            End Get
            Set(ByVal value As Binder)
                m_binder = value
            End Set
        End Property

        ''' <summary>
        ''' The cache key of a member: the type that holds it (the target's type when no type is
        ''' given) and its name.
        ''' </summary>
        Protected Friend Shared Function CreateCacheKey(ByVal target As Object, ByVal type As Type, ByVal memberName As String) As String
            If type Is Nothing AndAlso target IsNot Nothing Then type = target.GetType()
            Return If(type Is Nothing, String.Empty, type.AssemblyQualifiedName) & "::" & memberName
        End Function

        ''' <summary>
        ''' The cache key of one overload of a member: its name followed by the types of the
        ''' arguments it is called with.
        ''' </summary>
        Protected Friend Shared Function CreateCacheKey(ByVal target As Object, ByVal type As Type, ByVal memberName As String, ByVal arguments() As Object) As String
            Return CreateCacheKey(target, type, memberName & "(" & String.Join(",", Array.ConvertAll(GetTypeArray(arguments), Function(t) t.FullName)) & ")")
        End Function

        ''' <summary>
        ''' The types of the arguments, Object for a Nothing argument; no types for Nothing.
        ''' </summary>
        Protected Friend Shared Function GetTypeArray(ByVal parameters() As Object) As Type()
            If parameters Is Nothing Then Return Type.EmptyTypes
            Return Array.ConvertAll(parameters, Function(p) If(p Is Nothing, GetType(Object), p.GetType()))
        End Function

        Public MustOverride Function ContainsTargetMember(ByVal memberName As String, ByVal type As Type) As Boolean

        ''' <summary>
        ''' The arguments of an event accessor: the handlers given, or else a handler bound to the
        ''' target's raise method, such as OnClick for Click.
        ''' </summary>
        Public Overridable Function CreateEventParameterArray(ByVal target As Object, ByVal type As Type, ByVal parameters() As Object, ByVal section As EventSection, ByVal raiseMethod As String) As Object()
            If parameters IsNot Nothing AndAlso parameters.Length > 0 Then Return parameters
            If type Is Nothing Then type = target.GetType()
            Dim eventInfo As EventInfo = type.GetEvent(raiseMethod.Substring(2), InvokeAttributes)
            Return New Object() {[Delegate].CreateDelegate(eventInfo.EventHandlerType, target, raiseMethod)}
        End Function

        ''' <summary>
        ''' The attribute of the given type on the member, or Nothing.
        ''' </summary>
        Protected Overridable Function DiscoverCalleeAttribute(ByVal memberInfo As MemberInfo, ByVal attrType As Type) As Attribute
            Return Attribute.GetCustomAttribute(memberInfo, attrType, True)
        End Function

    End Class

End Namespace
