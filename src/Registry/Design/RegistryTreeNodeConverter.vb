Imports System.ComponentModel
Imports System.ComponentModel.Design.Serialization

Namespace RenroNor.Registry.Design

    ''' <summary>
    ''' Lets the designer save a RegistryTreeNode as a constructor call.
    ''' </summary>
    Public Class RegistryTreeNodeConverter
        Inherits System.Windows.Forms.TreeNodeConverter

        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            If destinationType Is GetType(InstanceDescriptor) Then Return True
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object

            If destinationType Is Nothing Then
                Throw New ArgumentNullException("destinationType")
            End If

            ' Only RegistryTreeNode values are handled here. Everything else goes to
            ' TreeNodeConverter.
            If (destinationType Is GetType(InstanceDescriptor)) AndAlso (TypeOf value Is RegistryTreeNode) Then
                Dim node As RegistryTreeNode = CType(value, RegistryTreeNode)

                Dim memberInfo As System.Reflection.MemberInfo = Nothing
                Dim args() As System.Type = Nothing
                Dim values() As Object = Nothing

                ' Chooses a constructor by two tests: local "." or named machine, and with or
                ' without children. A node with BaseKey 0 falls through to the text-and-images
                ' constructor.
                If node.MachineName = "." AndAlso node.BaseKey <> 0 AndAlso node.Nodes.Count = 0 Then
                    '* We are in the root level of the com machine with no child nodes, so just save the path.

                    args = New Type() {GetType(RegistryHive), GetType(String), GetType(String)}
                    values = New Object() {node.BaseKey, node.SubKeyPath, node.Text}
                    memberInfo = GetType(RegistryTreeNode).GetConstructor(args)

                ElseIf node.MachineName = "." AndAlso node.BaseKey <> 0 AndAlso node.Nodes.Count > 0 Then
                    '* We are in the root level of the com machine and got child nodes, so save the children

                    Dim list(node.Nodes.Count - 1) As RegistryTreeNode
                    ' Copied into a typed array to match the constructor parameter. Every child
                    ' must be a RegistryTreeNode, or the copy throws.
                    node.Nodes.CopyTo(CType(list, Array), 0)
                    args = New Type() {GetType(RegistryHive), GetType(String), GetType(String), GetType(RegistryTreeNode())}
                    values = New Object() {node.BaseKey, node.SubKeyPath, node.Text, list}
                    memberInfo = GetType(RegistryTreeNode).GetConstructor(args)

                ElseIf node.MachineName <> "." AndAlso node.BaseKey <> 0 AndAlso node.Nodes.Count = 0 Then
                    '* We are not into the root level of the com machine and there are no child nodes, so save the
                    '* name of the machine and the path.

                    args = New Type() {GetType(String), GetType(RegistryHive), GetType(String), GetType(String)}
                    values = New Object() {node.MachineName, node.BaseKey, node.SubKeyPath, node.Text}
                    memberInfo = GetType(RegistryTreeNode).GetConstructor(args)

                ElseIf node.MachineName <> "." AndAlso node.BaseKey <> 0 AndAlso node.Nodes.Count > 0 Then
                    '* We are not into the root level and there are child nodes, so save the children

                    Dim list(node.Nodes.Count - 1) As RegistryTreeNode
                    node.Nodes.CopyTo(CType(list, Array), 0)
                    args = New Type() {GetType(String), GetType(RegistryHive), GetType(String), GetType(String), GetType(RegistryTreeNode())}
                    values = New Object() {node.MachineName, node.BaseKey, node.SubKeyPath, node.Text, list}
                    memberInfo = GetType(RegistryTreeNode).GetConstructor(args)

                Else
                    '* So, the node is a extension one, so just copy placeholder.

                    args = New Type() {GetType(String), GetType(Int32), GetType(Int32)}
                    values = New Object() {node.Text, node.ImageIndex, node.SelectedImageIndex}
                    memberInfo = GetType(RegistryTreeNode).GetConstructor(args)

                End If

                ' When no public constructor matches the argument types, GetConstructor returns
                ' Nothing and the base conversion is used.
                If Not memberInfo Is Nothing Then
                    Return New InstanceDescriptor(memberInfo, values)
                End If
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

    End Class

End Namespace
