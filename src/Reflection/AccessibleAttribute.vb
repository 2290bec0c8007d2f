Option Explicit On
Option Strict On

Imports System.ComponentModel

Namespace RenroNor.Reflection

    ''' <summary>
    ''' Represents a base class attribute for attributes describing a class member that provides access 
    ''' to other class members.
    ''' </summary>
    <Serializable()> _
    <AttributeUsage(AttributeTargets.All)> _
    Public MustInherit Class AccessibleAttribute
        Inherits Attribute

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AccessibleAttribute"></see> class.
        ''' </summary>
        Protected Sub New()
        End Sub


        ''' <summary>
        ''' Uses BindingFlags.Default and no parameters.
        ''' </summary>
        Public Sub New(ByVal typeName As String, ByVal targetType As ResolverTarget, ByVal targetName As String)
            Me.New(typeName, targetType, targetName, System.Reflection.BindingFlags.Default)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AccessibleAttribute"></see> class with invocation 
        ''' flags for invokes a specific class member.
        ''' </summary>
        ''' <param name="typeName">The name of the class where that member was declared.</param>
        ''' <param name="targetType">The type of class member.</param>
        ''' <param name="targetName">The method name, property name or field name.</param>
        ''' <param name="invokeAttr">The invocation flags.</param>
        Public Sub New(ByVal typeName As String, ByVal targetType As ResolverTarget, ByVal targetName As String, ByVal invokeAttr As System.Reflection.BindingFlags)
            Me.New(typeName, targetType, targetName, invokeAttr, Nothing)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="AccessibleAttribute"></see> class with invocation flags 
        ''' and parameters.
        ''' </summary>
        ''' <param name="typeName">The name of the class where that member was declared.</param>
        ''' <param name="targetType">The type of class member.</param>
        ''' <param name="targetName">The method name, property name or field name.</param>
        ''' <param name="invokeAttr">The invocation flags.</param>
        ''' <param name="parameters">The array of method's, property's or field's parameters.</param>
        ''' <exception cref="ArgumentNullException">
        ''' The argument was a <see langword="null"/> reference.
        ''' </exception>
        ''' <exception cref="ArgumentException">
        ''' The argument was not valid.
        ''' </exception>
        Public Sub New(ByVal typeName As String, ByVal targetType As ResolverTarget, ByVal targetName As String, _
                       ByVal invokeAttr As System.Reflection.BindingFlags, _
                       ByVal parameters() As Object)

            ' Validation order: type name, then target name, then targetType, which must be a
            ' named ResolverTarget member. The type name is not checked against existing types.
            If (typeName Is Nothing) Then Throw New ArgumentNullException("typeName")
            If (typeName = String.Empty) Then Throw New ArgumentException( _
                 "The type name is not specified or is empty.", "typeName")
            If (targetName Is Nothing) Then Throw New ArgumentNullException("targetName")
            If (targetName = String.Empty) Then Throw New ArgumentException( _
                 "The target name is not specified or is empty..", "targetName")

            ''Is the value a legal member of the ResolverTarget enum?
            If (Not System.Enum.IsDefined(GetType(ResolverTarget), targetType)) Then _
                 Throw New InvalidEnumArgumentException("targetType", CInt(targetType), _
                 GetType(ResolverTarget))

            ' The parameters array is stored by reference, not copied, and Nothing is accepted.
            m_TypeName = typeName
            m_TargetType = targetType
            m_TargetName = targetName
            m_InvokeAttributes = invokeAttr
            m_Parameters = parameters

        End Sub

        ''' <summary>
        ''' Gets or sets full name on the typeof declaring class.
        ''' </summary>
        Public Property TypeName() As String
            Get
                Return m_TypeName
            End Get
            Set(ByVal value As String)
                ' Unlike the constructor, this setter accepts Nothing or an empty string.
                m_TypeName = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the array of the method's, property's or field's parameters.
        ''' </summary>
        Public Property Parameters() As Object()
            Get
                Return m_Parameters
            End Get
            Set(ByVal value() As Object)
                ' The array is kept by reference, so later changes to it are seen through this
                ' property.
                m_Parameters = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the invoke attributes that represents how the value is being obtained.
        ''' </summary>
        Public Property InvokeAttributes() As System.Reflection.BindingFlags
            Get
                Return m_InvokeAttributes
            End Get
            Set(ByVal value As System.Reflection.BindingFlags)
                m_InvokeAttributes = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the name of method's, property's or field's.
        ''' </summary>
        ''' <exception cref="ArgumentNullException">
        ''' <paramref name="value " /> is a null reference.
        ''' </exception>
        Public Property TargetName() As String
            Get
                Return m_TargetName
            End Get
            Set(ByVal value As String)
                ' This setter keeps the constructor's rule: Nothing and empty names are rejected.
                If (value Is Nothing) Then Throw New ArgumentNullException("value")
                If (value = String.Empty) Then Throw New ArgumentException( _
                       "The target name is not specified or is empty.", "value")
                m_TargetName = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets value that determines type of declaring member.
        ''' </summary>
        Public Property TargetType() As ResolverTarget
            Get
                Return m_TargetType
            End Get
            Set(ByVal value As ResolverTarget)
                ' Same check as the constructor: only named ResolverTarget values are accepted, so
                ' undefined numeric values throw.
                If (Not System.Enum.IsDefined(GetType(ResolverTarget), value)) Then _
                    Throw New InvalidEnumArgumentException("value", CInt(value), GetType(ResolverTarget))
                m_TargetType = value
            End Set
        End Property

        Private m_TypeName As String

        Private m_TargetName As String

        Private m_TargetType As ResolverTarget

        Private m_InvokeAttributes As System.Reflection.BindingFlags

        Private m_Parameters() As Object
    End Class

End Namespace
