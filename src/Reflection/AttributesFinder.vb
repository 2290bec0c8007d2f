Option Explicit On
Option Strict On

Imports System
Imports System.Reflection
Imports System.Collections

Namespace RenroNor.Reflection

    ''' <summary>
    ''' Represents a static helper that provides a various operations to resolve cusom 
    ''' attributes into .NET objects.
    ''' </summary>
    Class AttributesFinder

        ''' <summary>
        ''' Obtains all custom attributes of the specific assembly.
        ''' </summary>
        ''' <param name="assembly">
        ''' The instance of <see cref="Assembly" /> that may define custom attributes.
        ''' </param>
        ''' <param name="attrType">
        ''' The <see cref="Type" /> that denotes the attribute type to search.
        ''' </param>
        ''' <returns>
        ''' A list of <see cref="Attribute" /> objects found.
        ''' </returns>
        ''' <exception cref="ArgumentNullException">
        ''' <paramref name="assembly" /> or <paramref name="attrType" /> is a 
        ''' <c>null</c> reference.
        ''' </exception>
        ''' <exception cref="System.Security.SecurityException">
        ''' The caller does not have the required LinkDemand permission.
        ''' </exception>
        Public Shared Function GetAttributesOnAssembly( _
            ByVal assembly As [Assembly], _
            ByVal attrType As [Type]) As [IList]

            ' The list is returned even when empty.
            Dim list As IList = Nothing
            AttributesFinder.GetAttributesOnAssembly(assembly, attrType, list)
            Return list

        End Function

        ''' <summary>
        ''' Obtains all custom attributes of the specific assembly.
        ''' </summary>
        ''' <param name="assembly">
        ''' The instance of <see cref="Assembly" /> that may define custom attributes.
        ''' </param>
        ''' <param name="attrType">
        ''' The <see cref="Type" /> that denotes the attribute type to search.
        ''' </param>
        ''' <param name="attributeList">
        ''' A list of <see cref="Attribute" /> objects found.
        ''' </param>
        ''' <returns>
        ''' <c>true</c> when target object contains any attributes.
        ''' </returns>
        ''' <exception cref="ArgumentNullException">
        ''' <paramref name="assembly" /> or <paramref name="attrType" /> is a 
        ''' <c>null</c> reference.
        ''' </exception>
        ''' <exception cref="System.Security.SecurityException">
        ''' The caller does not have the required LinkDemand permission.
        ''' </exception>
        Public Shared Function GetAttributesOnAssembly( _
             ByVal assembly As [Assembly], _
             ByVal attrType As [Type], _
             ByRef attributeList As IList) As Boolean

            If (assembly Is Nothing) Then Throw New ArgumentNullException("assembly")
            If (attrType Is Nothing) Then Throw New ArgumentNullException("attrType")

            ' The list is created before the search, so once the arguments pass, callers always
            ' receive a list, never Nothing.
            attributeList = New ArrayList

            ' Obtains all custom attributes
            Dim attributes() As Attribute = _
                 Attribute.GetCustomAttributes(assembly, attrType, True)

            ' Only exact type matches are kept; attributes whose type derives from attrType are
            ' dropped even though GetCustomAttributes returns them.
            For Each attr As Attribute In attributes
                ' Choose what we want.
                If (attr.GetType Is attrType) Then _
                 attributeList.Add(attr)
            Next

            ' True only when at least one exact match was found.
            Return (attributeList.Count > 0)

        End Function

        ''' <summary>
        ''' Obtains all custom attributes of the specific type.
        ''' </summary>
        ''' <param name="objectType">
        ''' The <see cref="Type" /> that may define custom attributes.
        ''' </param>
        ''' <param name="attrType">
        ''' The <see cref="Type" /> that denotes the attribute type to search.
        ''' </param>
        ''' <returns>
        ''' A list of <see cref="Attribute" /> objects defined with that total 
        ''' type.
        ''' </returns>
        ''' <exception cref="ArgumentNullException">
        ''' <paramref name="objectType" /> or <paramref name="attrType" /> is a 
        ''' <c>null</c> reference.
        ''' </exception>
        ''' <exception cref="System.Security.SecurityException">
        ''' The caller does not have the required LinkDemand permission.
        ''' </exception>
        Public Shared Function GetAttributesOnType( _
            ByVal objectType As [Type], _
            ByVal attrType As [Type]) As IList

            ' The list is returned even when empty.
            Dim list As IList = Nothing
            AttributesFinder.GetAttributesOnType(objectType, attrType, list)
            Return list

        End Function

        ''' <summary>
        ''' Obtains all custom attributes of the specific type.
        ''' </summary>
        ''' <param name="objectType">
        ''' The <see cref="Type" /> that may define custom attributes.
        ''' </param>
        ''' <param name="attrType">
        ''' The <see cref="Type" /> that denotes the attribute type to search.
        ''' </param>
        ''' <param name="attributeList">
        ''' A list of <see cref="Attribute" /> objects defined with that total 
        ''' type.
        ''' </param>
        ''' <returns>
        ''' <c>true</c> when target object contains any attributes.
        ''' </returns>
        ''' <exception cref="ArgumentNullException">
        ''' <paramref name="objectType" /> or <paramref name="attrType" /> is a 
        ''' <c>null</c> reference.
        ''' </exception>
        ''' <exception cref="System.Security.SecurityException">
        ''' The caller does not have the required LinkDemand permission.
        ''' </exception>
        Public Shared Function GetAttributesOnType( _
            ByVal objectType As [Type], _
            ByVal attrType As [Type], _
            ByRef attributeList As IList) As Boolean

            If (objectType Is Nothing) Then Throw New ArgumentNullException("objectType")
            If (attrType Is Nothing) Then Throw New ArgumentNullException("attrType")

            ' When neither the type nor its base classes define the attribute, the method returns
            ' False with this empty list before reading any attributes.
            attributeList = New ArrayList

            ' Determines whether the attribute is defined on the type.
            If (Not objectType.IsDefined(attrType, True)) Then Return False

            ' Obtains all custom attributes.
            Dim attributes() As Attribute = _
                 Attribute.GetCustomAttributes(objectType, attrType, True)

            ' Attributes inherited from base types are included, but the same exact-type filter
            ' applies.
            For Each attr As Attribute In attributes
                ' Choose what we want.
                If (attr.GetType Is attrType) Then _
                    attributeList.Add(attr)
            Next

            Return (attributeList.Count > 0)

        End Function

    End Class

End Namespace
