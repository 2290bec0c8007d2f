Option Explicit On
Option Strict On

Imports System
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

Namespace RenroNor.ComponentModel.Design

    ''' <summary>
    ''' Provides a <see cref="UITypeEditor">drop down editor</see> for flagged enumeration type.
    ''' </summary>
    Friend Class FlaggedEnumEditor
        Inherits BaseDropDownListTypeEditor


        ' For flagged enums all you have to do is to overload this and use a 
        ' list box with multiple selection. The rest is the same as simple enums.

        ''' <summary>
        ''' Edits the specified value.
        ''' </summary>
        ''' <param name="context">
        ''' A <see cref="ITypeDescriptorContext">type descriptor context</see> can be used to gain additional  
        ''' context information.
        ''' </param>
        ''' <param name="provider">
        ''' An <see cref="IServiceProvider">IServiceProvider</see> through which editing services can be obtained.
        ''' </param>
        ''' <param name="value">
        ''' A <see cref="Object">new</see> value of object being edited.
        ''' </param>
        ''' <returns>Currently selected value of the object being edited or <see langword="null"/> for no editing services.</returns>
        Public Overrides Function EditValue( _
            ByVal context As ITypeDescriptorContext, _
            ByVal provider As IServiceProvider, _
            ByVal value As Object) As Object

            ' Only enum-typed properties get the checked list; any other value is returned
            ' unchanged.
            If (Not context Is Nothing AndAlso Not context.Instance Is Nothing AndAlso Not provider Is Nothing AndAlso context.PropertyDescriptor.PropertyType.IsEnum) Then
                Try
                    Me.m_editorService = CType(provider.GetService(GetType( _
                         System.Windows.Forms.Design.IWindowsFormsEditorService)), _
                            System.Windows.Forms.Design.IWindowsFormsEditorService)

                    Using editorControl As New CheckedListBox
                        editorControl.BorderStyle = System.Windows.Forms.BorderStyle.None

                        ' Clicks only toggle flags, so several can be changed in one drop-down.
                        editorControl.CheckOnClick = True
                        editorControl.Sorted = True

                        Dim returnType As System.Type = context.PropertyDescriptor.PropertyType

                        '' Fill in the list box with available enum values and correct flags set.
                        Dim enumNames() As String = System.Enum.GetNames(returnType)
                        For Each enumName As String In enumNames
                            ' A name is checked when all its bits are in value. For value 3, a
                            ' member worth 2 is checked (3 And 2 = 2), one worth 6 is not, and a
                            ' zero-valued member is never checked.
                            Dim member As Int32 = CInt(System.Enum.Parse(returnType, enumName))
                            Dim isChecked As Boolean = member <> 0 AndAlso (CInt(value) And member) = member
                            editorControl.Items.Add(enumName, isChecked)
                        Next

                        ''Show the drop down.
                        Me.m_editorService.DropDownControl(editorControl)

                        '' Get the new flags.
                        Dim finalValue As Int32 = 0
                        For Each enumName As String In editorControl.CheckedItems
                            ' The result is the OR of the checked members, and 0 when none are
                            ' checked.
                            finalValue = finalValue Or CInt(System.Enum.Parse(returnType, enumName))
                        Next

                        Return System.Enum.ToObject(returnType, finalValue)
                    End Using
                Finally
                    Me.m_editorService = Nothing
                End Try
            End If

            Return value
        End Function

        ''' <summary>
        ''' Populates the control.
        ''' </summary>
        ''' <param name="context"></param>
        ''' <param name="provider"></param>
        ''' <param name="control"></param>
        Protected Overrides Sub PopulateControl( _
             ByVal context As ITypeDescriptorContext, _
             ByVal provider As IServiceProvider, _
             ByVal control As Control)
        End Sub

    End Class

End Namespace
