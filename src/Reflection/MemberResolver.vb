' Calls a method chosen by name on a type through reflection, reusing MethodInfo objects from a
' shared cache. MethodResolver holds the method name, its declaring type, the binding flags and
' the binder. Its public Invoke overloads all funnel into the explicit IReflectMethod
' implementation. That implementation validates the name and tries the cache; on a miss it checks
' for a member of that name, resolves the method from the argument types, caches it and calls it.
' SingleMethodResolver reads the name and type from a MethodDescriptorAttribute on a given type,
' and MutableMethodResolver reads them from such an attribute on one of that type's methods.
Imports System.Reflection

Namespace RenroNor.Reflection

    Public MustInherit Class MethodResolver : Inherits ResolverBase : Implements IReflectMethod

#Region "Private fields"
        Private m_MethodName As String
        Private m_MethodImplementorType As Type
#End Region

#Region "Ctors"
        Protected Sub New()
            ' Public is not among these flags, so by default lookups find only non-public static
            ' and instance methods; a Nothing binder makes reflection use its default binder.
            Me.InvokeAttributes = BindingFlags.NonPublic Or _
                                  BindingFlags.Static Or _
                                  BindingFlags.Instance
            Me.Binder = Nothing
        End Sub

        Protected Sub New(ByVal invokeAttr As System.Reflection.BindingFlags, _
                         ByVal binder As System.Reflection.Binder)
            Me.InvokeAttributes = invokeAttr
            Me.Binder = binder
        End Sub

        Public Sub New(ByVal invokeAttr As BindingFlags, ByVal binder As Binder, _
                       ByVal parentType As Type)
            Me.InvokeAttributes = invokeAttr
            Me.Binder = binder
        End Sub
#End Region

        Protected Property MethodName() As String
            Get
                Return Me.m_MethodName
            End Get
            Set(ByVal Value As String)
                Me.m_MethodName = Value
            End Set
        End Property

        Protected Property MethodImplementorType() As Type
            Get
                Return Me.m_MethodImplementorType
            End Get
            Set(ByVal Value As Type)
                Me.m_MethodImplementorType = Value
            End Set
        End Property

        Public Overridable Function Invoke() As Object
            Return Me.Invoke(Nothing)
        End Function

        Public Overridable Function Invoke(ByVal instance As Object) As Object
            Return Me.Invoke(instance, Nothing)
        End Function

        Public Overridable Function Invoke(ByVal parameters() As Object) As Object
            Return Me.Invoke(Nothing, parameters)
        End Function

        Public Overridable Function Invoke(ByVal instance As Object, ByVal parameters() As Object) As Object
            ' The instance must be exactly of MethodImplementorType or of a derived class: with
            ' Control as that type a Button passes, while an unrelated object throws. IsSubclassOf
            ' is false for interfaces, so an interface type here rejects implementing instances. A
            ' Nothing instance skips the check.
            If Not instance Is Nothing AndAlso _
                (instance.GetType IsNot Me.MethodImplementorType And _
                 Not instance.GetType.IsSubclassOf(Me.MethodImplementorType)) Then

                Throw New InvalidOperationException("The specified instance does not match a specificobject type that implements method.")
            End If

            Return CType(Me, IReflectMethod).Invoke(Me.MethodName, instance, _
                                                    Me.MethodImplementorType, parameters)
        End Function

        Private Function IReflectMethod_Invoke(ByVal memberName As String, ByVal type As Type, _
                                ByVal parameters() As Object) As Object Implements IReflectMethod.Invoke

            Return CType(Me, IReflectMethod).Invoke(memberName, Nothing, type, parameters)
        End Function

        Private Function IReflectMethod_Invoke(ByVal memberName As String, ByVal target As Object, _
                                               ByVal type As Type, ByVal parameters() As Object) As Object _
                                                Implements IReflectMethod.Invoke

            'Parameter consistency...
            If memberName Is Nothing Then Throw New ArgumentNullException("memberName")
            If memberName = String.Empty Then Throw New ArgumentException("The member name is not specified.", "memberName")
            ' With a target but no type, the target's runtime type is searched.
            If Not target Is Nothing AndAlso type Is Nothing Then type = target.GetType()

            ' The key is built from target, type and name only, not from argument types, so a
            ' method cached by one call is reused by later calls with the same key whatever their
            ' arguments.
            Dim cacheKey As String = ResolverBase.CreateCacheKey(target, type, memberName)
            Dim methodMember As MemberInfo = Nothing

            Try
                'Checks for a previous memberinfo instance on application domain.
                methodMember = TryCast(ResolverBase.ReflectionInfoCache(cacheKey), MemberInfo)
                If Not methodMember Is Nothing Then
                    ' A cached MethodInfo is called at once, without the member check or lookup
                    ' below.
                    Return CType(methodMember, MethodInfo).Invoke(target, Me.InvokeAttributes, Me.Binder, parameters, Nothing)

                Else
                    ' A name that matches no member fails here, and the InvalidOperationException
                    ' is then caught and wrapped in ResolverException. The GetMethod lookup below
                    ' also matches the argument types, so a right name with no fitting signature
                    ' leaves methodMember Nothing and reaches the final throw.
                    If Not Me.ContainsTargetMember(memberName, type) Then
                        Throw New InvalidOperationException("The specified object type does not contain method signature.")
                    End If

                    'Need to obtain a new MemberInfo and additionally cache it in memory.
                    methodMember = type.GetMethod(memberName, Me.InvokeAttributes, Me.Binder, ResolverBase.GetTypeArray(parameters), Nothing)

                    'If a memberinfo instance is found in the type definition then cache it before invoke the method.
                    If Not methodMember Is Nothing Then
                        'Add the cached member info instance in the application domain.
                        If Not ResolverBase.ReflectionInfoCache.ContainsKey(cacheKey) Then _
                            ResolverBase.ReflectionInfoCache.Add(cacheKey, methodMember)

                        Return CType(methodMember, MethodInfo).Invoke(target, Me.InvokeAttributes, Me.Binder, parameters, Nothing)
                    End If
                End If

            Catch e As Exception
                ' MethodInfo.Invoke wraps an exception from the called method in
                ' TargetInvocationException, so the inner one is rethrown to surface the callee's
                ' own error. An exception without an inner one, such as the check above, becomes a
                ' ResolverException.
                If Not e.InnerException Is Nothing Then _
                    Throw e.InnerException

                Throw New ResolverException("The resolver executive method failed.", e)
            End Try

            ' Reached only when the name exists on the type but GetMethod found no method fitting
            ' the flags and argument types.
            Throw New ResolverException("The required reflection info has not been founded in the current application domain.")
        End Function

        Public Overrides Function CreateEventParameterArray(ByVal target As Object, _
                                                ByVal type As Type, _
                                                ByVal parameters() As Object, _
                                                ByVal section As EventSection, _
                                                ByVal raiseMethod As String) As Object()

            'Not necesary for methods.
            Throw New NotSupportedException
        End Function

        Public Overrides Function ContainsTargetMember(ByVal memberName As String, _
                                                       ByVal type As Type) As Boolean

            ' Members of every kind are searched, fields and properties included, under the same
            ' binding flags.
            Dim memberList As MemberInfo() = _
                type.GetMembers(Me.InvokeAttributes)

            Dim member As MemberInfo
            For Each member In memberList
                ' The comparison ignores case and culture, so "Foo" matches a member "foo"; the
                ' GetMethod lookup that follows still respects case unless InvokeAttributes
                ' includes IgnoreCase.
                If String.Compare(member.Name, memberName, _
                                  True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then

                    Return True
                End If
            Next

            Return False
        End Function

    End Class

    Public Class SingleMethodResolver : Inherits MethodResolver

#Region "Ctors"
        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The implicit call to the protected base constructor leaves the default flags and binder
        ''' in place.
        ''' </summary>
        Public Sub New(ByVal parentType As Type)
            If parentType Is Nothing Then _
                Throw New ArgumentNullException("parentType")


            ' Because inherit is True, the attribute may sit on the type or on a base type;
            ' without one the constructor fails before reading anything.
            If Not CType(parentType, MemberInfo).IsDefined(GetType(MethodDescriptorAttribute), True) Then
                Throw New MissingMemberDescriptorAttributeException
            End If

            Dim attrList() As Object = _
                CType(parentType, MemberInfo).GetCustomAttributes(GetType(MethodDescriptorAttribute), True)

            Dim o As Object

            ' Only the first MethodDescriptorAttribute returned is used, and its MemberName and
            ' HolderType name the method to call.
            For Each o In attrList
                If TypeOf o Is MethodDescriptorAttribute Then

                    Me.MethodName = CType(o, MethodDescriptorAttribute).MemberName
                    Me.MethodImplementorType = CType(o, MethodDescriptorAttribute).HolderType
                    Exit Sub

                End If
            Next
        End Sub
#End Region

        Protected Overrides Function DiscoverCalleeAttribute(ByVal memberInfo As System.Reflection.MemberInfo, _
                                                             ByVal attrType As System.Type) As System.Attribute

            Throw New NotSupportedException
        End Function

    End Class

    Public Class MutableMethodResolver : Inherits MethodResolver

#Region "Ctors"
        Protected Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal parentType As Type)
            If parentType Is Nothing Then _
                Throw New ArgumentNullException("parentType")

            ' This runs after the implicit base constructor, so the flags are the defaults and
            ' only non-public static and instance methods are scanned.
            Dim methods() As MethodInfo = parentType.GetMethods(Me.InvokeAttributes)
            Dim discoverCount As Integer = 0
            Dim method As MethodInfo

            ' Each attributed method overwrites the name and type set by the one before, so with
            ' several the last one returned wins; GetMethods does not promise any order.
            For Each method In methods
                If CType(method, MemberInfo).IsDefined(GetType(MethodDescriptorAttribute), True) Then
                    discoverCount += 1
                    Me.Initialize(method)
                End If
            Next method

            If discoverCount = 0 Then
                Throw New MissingMemberDescriptorAttributeException
            End If
        End Sub
#End Region

        Protected Overridable Overloads Sub Initialize(ByVal memberInfo As MemberInfo)
            Dim attr As Attribute

            ' DiscoverCalleeAttribute decides which attribute describes the member; any result
            ' that is not a MethodDescriptorAttribute, Nothing included, raises
            ' InvalidOperationException.
            attr = Me.DiscoverCalleeAttribute(memberInfo, GetType(MethodDescriptorAttribute))
            If TypeOf attr Is MethodDescriptorAttribute Then
                Me.MethodName = CType(attr, MethodDescriptorAttribute).MemberName
                Me.MethodImplementorType = CType(attr, MethodDescriptorAttribute).HolderType

            Else
                Throw New InvalidOperationException
            End If

        End Sub
    End Class

End Namespace
