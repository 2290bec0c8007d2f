Imports System
Imports System.Reflection

Namespace RenroNor.Reflection
	''' <summary>
	''' Represents the class build with the interface <see cref="IReflectMethod"/>, <see cref="IReflectField"/>, <see cref="IReflectProperty"/> and <see cref="IReflectEvent"/>
	'''	to get and invoke the resolving object members form a specified object or type that did not declared in current code context.
	''' </summary>
	<Serializable()> _
	Friend Class Resolver
		Inherits ResolverBase
		Implements IReflectMethod
		Implements IReflectProperty
		Implements IReflectField
		Implements IReflectEvent

		''' <summary>
		''' Creates a new instance of <see cref="Resolver"/> class.
		''' </summary>
		Protected Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' These flags and this binder are used for every lookup and every invoke made by this
		''' instance.
		''' </summary>
		Public Sub New(ByVal invokeAttr As BindingFlags, ByVal binder As Binder)
			MyBase.New()

			Me.InvokeAttributes = invokeAttr
			Me.Binder = binder
		End Sub

		''' <summary>
		''' Matches members of any kind by name, ignoring case under the invariant culture, with the
		''' resolver's BindingFlags. This is only a pre-check, so a True result does not mean the
		''' later typed lookup finds a match.
		''' </summary>
		Public Overrides Function ContainsTargetMember(ByVal memberName As String, ByVal type As Type) As Boolean
			Dim members As System.Reflection.MemberInfo()

			members = type.GetMembers(Me.InvokeAttributes)

			For Each member As System.Reflection.MemberInfo In members
				If String.Compare(member.Name, memberName, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then Return True
			Next

			Return False
		End Function

		''' <summary>
		''' memberName must not be empty. When targetType is Nothing it is taken from target, so a
		''' static call needs targetType and an instance call may omit it.
		''' </summary>
		Private Function InvokeObjectMethodInternal(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal parameters As Object()) As Object Implements IReflectMethod.Invoke
			If memberName Is Nothing Then Throw New ArgumentNullException("memberName")
			If memberName = String.Empty Then Throw New ArgumentException("The member name is not specified.", "memberName")

			If target IsNot Nothing AndAlso targetType Is Nothing Then targetType = target.GetType()

			' The key is built from target, type, name and argument types, so each overload gets an
			' entry of its own.
			Dim signature As String = Resolver.CreateCacheKey(target, targetType, memberName, parameters)
			Dim methodMember As MemberInfo = Nothing

			Try
				' TryCast gives Nothing when the entry is not a MemberInfo, and the call then
				' takes the lookup path.
				methodMember = TryCast(Resolver.ReflectionInfoCache(signature), MemberInfo)

				If methodMember IsNot Nothing Then
					' A cache hit invokes directly and skips the name pre-check.
					Return DirectCast(methodMember, MethodInfo).Invoke(target, Me.InvokeAttributes, Me.Binder, parameters, Nothing)
				Else

					' Thrown inside the Try, so the caller receives it as the InnerException of a
					' ResolverException.
					If Not Me.ContainsTargetMember(memberName, targetType) Then Throw New InvalidOperationException("The specified object type does not contain method signature.")

					' If there is no failing before, try again to find a matched system member.
					methodMember = targetType.GetMethod(memberName, Me.InvokeAttributes, Me.Binder, GetTypeArray(parameters), Nothing)

					' Nothing here means the name exists but no overload takes these argument
					' types, and execution falls through to the final throw.
					If methodMember IsNot Nothing Then
						' Checking first keeps an entry already cached under this key instead of
						' replacing or duplicating it.
						If Not Resolver.ReflectionInfoCache.ContainsKey(signature) Then Resolver.ReflectionInfoCache.Add(signature, methodMember)

						Return DirectCast(methodMember, MethodInfo).Invoke(target, Me.InvokeAttributes, Me.Binder, parameters, Nothing)
					End If

				End If

			Catch e As Exception
				' Every failure is rewrapped, including exceptions thrown by the invoked member
				' itself, so callers read InnerException to find the cause.
				Throw New ResolverException("The resolver executive method failed.", e)
			End Try

			' Reached only when the typed lookup returned Nothing.
			Throw New ResolverException("The required reflection info has not been founded in the current domain.")
		End Function

		''' <summary>
		''' Static form: target is Nothing, so targetType must be given.
		''' </summary>
		Private Function InvokeObjectMethodInternal(ByVal memberName As String, ByVal targetType As Type, ByVal parameters As Object()) As Object Implements IReflectMethod.Invoke
			Return Me.InvokeObjectMethodInternal(memberName, Nothing, targetType, parameters)
		End Function

		Private Function GetProperty(ByVal memberName As String, ByVal targetType As Type, ByVal index As Object()) As Object Implements IReflectProperty.GetProperty
			Return Me.GetOrSetObjectPropertyInternal(memberName, Nothing, targetType, index, PropertySection.GetAccessor, Nothing)
		End Function

		Private Function GetProperty(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal index As Object()) As Object Implements IReflectProperty.GetProperty
			Return Me.GetOrSetObjectPropertyInternal(memberName, target, targetType, index, PropertySection.GetAccessor, Nothing)
		End Function

		Private Sub SetProperty(ByVal memberName As String, ByVal targetType As Type, ByVal index As Object(), ByVal value As Object) Implements IReflectProperty.SetProperty
			GetOrSetObjectPropertyInternal(memberName, Nothing, targetType, index, PropertySection.SetAccessor, value)
		End Sub

		''' <summary>
		''' Sets the value of a property of the specified object.
		''' </summary>
		Private Sub SetProperty(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal index As Object(), ByVal value As Object) Implements IReflectProperty.SetProperty
			GetOrSetObjectPropertyInternal(memberName, target, targetType, index, PropertySection.SetAccessor, value)
		End Sub

		''' <summary>
		''' index holds the indexer arguments, or Nothing for a plain property. section picks the
		''' getter or the setter, and the setter path returns Nothing.
		''' </summary>
		Private Function GetOrSetObjectPropertyInternal(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal index As Object(), ByVal section As PropertySection, ByVal value As Object) As Object
			If memberName Is Nothing Then Throw New ArgumentNullException("memberName")
			If memberName = String.Empty Then Throw New ArgumentException("The member name is not specified.", "memberName")
			If target IsNot Nothing AndAlso targetType Is Nothing Then targetType = target.GetType()

			' Each indexer overload gets an entry of its own, keyed by its index types.
			Dim signature As String = Resolver.CreateCacheKey(target, targetType, memberName, index)
			Dim propertyMember As MemberInfo = Nothing

			Try
				propertyMember = TryCast(Resolver.ReflectionInfoCache(signature), MemberInfo)

				If propertyMember IsNot Nothing Then
					Select Case section
						Case PropertySection.GetAccessor
							Return DirectCast(propertyMember, PropertyInfo).GetValue(target, Me.InvokeAttributes, Me.Binder, index, Nothing)

						Case PropertySection.SetAccessor
							DirectCast(propertyMember, PropertyInfo).SetValue(target, value, Me.InvokeAttributes, Me.Binder, index, Nothing)

							Return Nothing

					End Select
				End If

				If Not Me.ContainsTargetMember(memberName, targetType) Then Throw New InvalidOperationException("The specified object type does not contain method signature.")

				' If there is no failing before, try again to find a matched system member.
				propertyMember = targetType.GetProperty(memberName, Me.InvokeAttributes, Me.Binder, Nothing, GetTypeArray(index), Nothing)

				' The lookup above matched on name and index types only, with the return type left
				' as Nothing. A match is cached under the same key form as methods.
				If propertyMember IsNot Nothing Then
					If Not Resolver.ReflectionInfoCache.ContainsKey(signature) Then Resolver.ReflectionInfoCache.Add(signature, propertyMember)

					Select Case section
						Case PropertySection.GetAccessor
							Return DirectCast(propertyMember, PropertyInfo).GetValue(target, Me.InvokeAttributes, Me.Binder, index, Nothing)

						Case PropertySection.SetAccessor
							DirectCast(propertyMember, PropertyInfo).SetValue(target, value, Me.InvokeAttributes, Me.Binder, index, Nothing)

							Return Nothing
					End Select

				End If

			Catch e As Exception
				Throw New ResolverException("The resolver executive method failed.", e)
			End Try

			Throw New ResolverException("The required reflection info has not been founded in the current domain.")
		End Function

		Private Function GetField(ByVal memberName As String, ByVal targetType As Type) As Object Implements IReflectField.GetField
			Return Me.GetOrSetObjectFieldInternal(memberName, Nothing, targetType, FieldMode.Get, Nothing)
		End Function

		Private Function GetField(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type) As Object Implements IReflectField.GetField
			Return Me.GetOrSetObjectFieldInternal(memberName, target, targetType, FieldMode.Get, Nothing)
		End Function

		''' <summary>
		''' Sets the value to a field of the type.
		''' </summary>
		Private Sub SetField(ByVal memberName As String, ByVal targetType As Type, ByVal value As Object) Implements IReflectField.SetField
			Me.GetOrSetObjectFieldInternal(memberName, Nothing, targetType, FieldMode.Set, value)
		End Sub

		''' <summary>
		''' Sets the value to a field of the specified object.
		''' </summary>
		''' <param name="target">The explicit source target that has to be resolved.</param>
		Private Sub SetField(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal value As Object) Implements IReflectField.SetField
			GetOrSetObjectFieldInternal(memberName, target, targetType, FieldMode.Set, value)
		End Sub

		''' <summary>
		''' Sets or gets the value from or to a field of the specified object.
		''' </summary>
		''' <param name="target">The explicit source target that has to be resolved.</param>
		Private Function GetOrSetObjectFieldInternal(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal mode As FieldMode, ByVal value As Object) As Object
			' Fields are found by name and flags only, so each key maps to one FieldInfo. mode
			' picks read or write, and a write returns Nothing.
			If target IsNot Nothing AndAlso targetType Is Nothing Then targetType = target.GetType()

			Dim signature As String = Resolver.CreateCacheKey(target, targetType, memberName)
			Dim fieldMember As MemberInfo = Nothing

			Try
				fieldMember = TryCast(Resolver.ReflectionInfoCache(signature), MemberInfo)

				If fieldMember IsNot Nothing Then
					Select Case mode
						Case FieldMode.Get
							' GetValue takes only the target, so the binder and flags play no part
							' in reads.
							Return DirectCast(fieldMember, FieldInfo).GetValue(target)

						Case FieldMode.Set
							DirectCast(fieldMember, FieldInfo).SetValue(target, value, Me.InvokeAttributes, Me.Binder, Nothing)

							Return Nothing
					End Select
				End If

				If Not Me.ContainsTargetMember(memberName, targetType) Then Throw New InvalidOperationException("The specified object type does not contain field signature.")

				' If there is no failing before, try again to find a matched system member.
				fieldMember = targetType.GetField(memberName, Me.InvokeAttributes)

				If fieldMember IsNot Nothing Then
					If Not Resolver.ReflectionInfoCache.ContainsKey(signature) Then Resolver.ReflectionInfoCache.Add(signature, fieldMember)

					Select Case mode
						Case FieldMode.Get
							Return DirectCast(fieldMember, FieldInfo).GetValue(target)

						Case FieldMode.Set
							DirectCast(fieldMember, FieldInfo).SetValue(target, value, Me.InvokeAttributes, Me.Binder, Nothing)

							Return Nothing
					End Select
				End If

			Catch e As Exception
				Throw New ResolverException("The resolver executive method failed.", e)
			End Try

			Throw New ResolverException("The required reflection info has not been founded in the current domain.")
		End Function

		''' <summary>
		''' Adds or removes the specified delegate to or from the invocation list of an event in the type context over the resolver instance.
		''' </summary>
		Private Sub HandleEvent(ByVal memberName As String, ByVal targetType As Type, ByVal parameters As Object(), ByVal section As EventSection) Implements IReflectEvent.HandleEvent
			Me.GetOrSetObjectEventInternal(memberName, Nothing, targetType, parameters, section)
		End Sub

		''' <summary>
		''' Adds or removes the specified delegate to or from the invocation list of an event in the target context over the resolver instance.
		''' </summary>
		Private Sub HandleEvent(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal parameters As Object(), ByVal section As EventSection) Implements IReflectEvent.HandleEvent
			Me.GetOrSetObjectEventInternal(memberName, target, targetType, parameters, section)
		End Sub

		''' <summary>
		''' Invokes the add or remove method of the event defined in the current resolver context using the specified target and event name.
		''' </summary>
		Private Function GetOrSetObjectEventInternal(ByVal memberName As String, ByVal target As Object, ByVal targetType As Type, ByVal parameters As Object(), ByVal section As EventSection) As Object
			' Rejected before any lookup, because only the add and remove accessors are resolved.
			If (section = EventSection.RaiseMethod) Then Throw New NotSupportedException("The search for and invocation of an event raise method is not supported by this call.")

			If target IsNot Nothing AndAlso targetType Is Nothing Then targetType = target.GetType()

			Dim eventMember As EventInfo
			' The add and remove accessors are cached apart.
			Dim signature As String = Resolver.CreateCacheKey(target, targetType, memberName & ":" & section.ToString())
			Dim reflectionInfo As MemberInfo = Nothing

			Try
				reflectionInfo = TryCast(Resolver.ReflectionInfoCache(signature), MemberInfo)

				If reflectionInfo IsNot Nothing Then
					' The cache holds the accessor MethodInfo, not the EventInfo, and the
					' arguments are rebuilt through CreateEventParameterArray on every call.
					Return DirectCast(reflectionInfo, MethodInfo).Invoke(target, Me.InvokeAttributes, Me.Binder, Me.CreateEventParameterArray(target, targetType, parameters, section, ("On" & memberName)), Nothing)
				Else
					' There is no name pre-check here: an unknown event leaves eventMember as
					' Nothing and ends at the final throw.
					eventMember = targetType.GetEvent(memberName, Me.InvokeAttributes)

					Select Case section
						Case EventSection.AddMethod
							' True makes non-public accessors count as well.
							reflectionInfo = If((eventMember IsNot Nothing), eventMember.GetAddMethod(True), Nothing)

						Case EventSection.RemoveMethod
							reflectionInfo = If((eventMember IsNot Nothing), eventMember.GetRemoveMethod(True), Nothing)

					End Select

					If reflectionInfo IsNot Nothing Then
						If Not Resolver.ReflectionInfoCache.ContainsKey(signature) Then Resolver.ReflectionInfoCache.Add(signature, reflectionInfo)

						Return DirectCast(reflectionInfo, MethodInfo).Invoke(target, Me.InvokeAttributes, Me.Binder, Me.CreateEventParameterArray(target, targetType, parameters, section, ("On" & memberName)), Nothing)
					End If

				End If

			Catch e As Exception
				Throw New ResolverException("The resolver executive method failed.", e)
			End Try

			Throw New ResolverException("The required reflection info has not been founded in the current domain.")
		End Function

	End Class

End Namespace
