Option Explicit On
Option Strict On

Imports System
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

Namespace RenroNor.ComponentModel.Design

    ''' <summary>
    ''' An internal base class that defines 'drop down' behavior of <see cref="UITypeEditor"></see> based editors.
    ''' </summary>
    Friend MustInherit Class BaseDropDownListTypeEditor
        Inherits UITypeEditor

        ''' <summary>
        ''' Only derived editors can be created.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Gets the editor's style based on the specified typeDescriptorContext.
        ''' </summary>
        ''' <param name="context">
        ''' An I<see cref="ITypeDescriptorContext" /> that can be used to gain additional context information.
        ''' </param>
        ''' <returns>
        ''' The <see cref="UITypeEditorEditStyle">style</see> of editor used by the method.
        ''' </returns>
        Public Overrides Function GetEditStyle( _
            ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle

            ' Without a component instance the base style applies.
            If (Not context Is Nothing AndAlso Not context.Instance Is Nothing) Then
                Return UITypeEditorEditStyle.DropDown
            End If

            Return MyBase.GetEditStyle(context)
        End Function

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

            ' Editing needs a context with an instance and a service provider; otherwise value is
            ' returned unchanged.
            If (Not context Is Nothing AndAlso Not context.Instance Is Nothing AndAlso Not provider Is Nothing) Then
                Try
                    ' Kept in a field so OnControlClick can close the drop-down. It is cleared in
                    ' Finally so the reference does not outlive the edit.
                    Me.m_editorService = CType(provider.GetService(GetType( _
                        System.Windows.Forms.Design.IWindowsFormsEditorService)), _
                            System.Windows.Forms.Design.IWindowsFormsEditorService)

                    Using editorControl As New ListBox
                        editorControl.BorderStyle = System.Windows.Forms.BorderStyle.None

                        AddHandler editorControl.Click, AddressOf Me.OnControlClick

                        ' Items are added before SelectedItem is set, so value can be matched against
                        ' them.
                        Me.PopulateControl(context, provider, editorControl)
                        editorControl.SelectedItem = value
                        ' DropDownControl blocks until the drop-down closes. SelectedItem is Nothing
                        ' when value matched no item and nothing was picked.
                        Me.m_editorService.DropDownControl(editorControl)
                        Return editorControl.SelectedItem
                    End Using
                Finally
                    Me.m_editorService = Nothing
                End Try
            End If

            Return value
        End Function

        ''' <summary>
        ''' Used to hide the drop down interface.
        ''' </summary>
        ''' <remarks>
        ''' The click event handler that provides closing of drop down container when the control is clicked.
        ''' </remarks>
        Protected Sub OnControlClick( _
            ByVal pSender As Object, _
            ByVal e As EventArgs)

            ' Any click in the list closes the drop-down. The method is only usable during
            ' EditValue, while the service field is set.
            Me.m_editorService.CloseDropDown()
        End Sub

        ''' <summary>
        ''' Gets a reference to the <see cref="IWindowsFormsEditorService" />.
        ''' </summary>
        ''' <remarks>
        ''' The <see cref="IWindowsFormsEditorService" /> can use in custom editors to facilitate 
        ''' event-driven communication with a visual designer.
        ''' </remarks>
        Protected m_editorService As IWindowsFormsEditorService

        ''' <summary>
        ''' When implemented in a derived class, populates the control used by the 
        ''' <see cref="UITypeEditor.EditValue(System.ComponentModel.ITypeDescriptorContext, System.IServiceProvider, Object)">drop down UITypeEditor</see> 
        ''' behavior and provided by that <see cref="Control">control</see>.
        ''' </summary>
        ''' <param name="context">
        ''' An <see cref="ITypeDescriptorContext">context</see> interface that represents information 
        ''' about the context of a component.
        ''' </param>
        ''' <param name="provider">
        ''' An <see cref="IServiceProvider">service provider</see> through which <see cref="UITypeEditor">editor</see> 
        ''' services can be obtained.
        ''' </param>
        ''' <param name="control">
        ''' <see cref="Control">Control</see> used by the drop down <see cref="UITypeEditor">editor</see>.
        ''' </param>
        Protected MustOverride Sub PopulateControl( _
            ByVal context As ITypeDescriptorContext, _
            ByVal provider As IServiceProvider, _
            ByVal control As Control)

    End Class

End Namespace
