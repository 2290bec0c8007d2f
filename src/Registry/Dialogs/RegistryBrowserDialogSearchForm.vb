#Region "using..."
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
#End Region

Namespace RenroNor.Registry.Dialogs
	''' <summary>
	''' Represents a form for searching purposes.
	''' </summary>
	Public Class RegistryBrowserDialogSearchForm

#Region "members: internals..."
		Private baseDialog As RegistryDialogBase
#End Region

		Protected Sub New()
			MyBase.New()

			InitializeComponent()
		End Sub

		''' <summary>
		''' Creates a new instance of a <b>RegistryBrowserDialogSearchForm</b> class.
		''' </summary>
		''' <remarks>The constructor is internal.</remarks>
		Friend Sub New(ByVal baseDialog As RegistryDialogBase)
			Me.New()
			Me.baseDialog = baseDialog
		End Sub

		''' <summary>
		''' Enables the Find button, if the input contains a text.
		''' </summary>
		Protected Overridable Sub OnInputChanged(ByVal sender As Object, ByVal e As EventArgs)

			Me.btnFind.Enabled = txtInput.Text.Length > 0

		End Sub

		Protected Overridable Sub OnFindItemClicked(ByVal sender As Object, ByVal e As EventArgs)
			' Escaped so the input matches literally: "a.b" matches only "a.b", not "axb".
			Dim pattern As String = Regex.Escape(txtInput.Text)
			' The anchors make the whole name or data equal the input, ignoring case.
			pattern = If(Me.chkCondition.Checked, "^" + pattern + "$", pattern)

			baseDialog.registrySearcher.Pattern = New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
			baseDialog.registrySearcher.ExcludeSiblingNodes = False
			' Key, Value and Data select keys, values and data: the boxes ticked for this search.
			baseDialog.registrySearcher.Filter = CType(If(Me.chkKeys.Checked, SearchFilters.Key, 0), SearchFilters)
			baseDialog.registrySearcher.Filter = CType(CInt(baseDialog.registrySearcher.Filter) Or If(Me.chkValues.Checked, SearchFilters.Value, 0), SearchFilters)
			baseDialog.registrySearcher.Filter = CType(CInt(baseDialog.registrySearcher.Filter) Or If(Me.chkData.Checked, SearchFilters.Data, 0), SearchFilters)

			' Queued with BeginInvoke, so the search dialog opens after this handler returns and
			' this form has closed.
			baseDialog.BeginInvoke(New MethodInvoker(AddressOf baseDialog.ShowSearchDialog))

			Me.Close()
		End Sub

		Protected Overridable Sub OnCancelClicked(ByVal sender As Object, ByVal e As EventArgs)
			Me.Close()
		End Sub

		''' <summary>
		''' Puts the caret in the input every time the form is activated.
		''' </summary>
		Protected Overridable Sub OnActivated(ByVal sender As Object, ByVal e As EventArgs)
			Me.txtInput.Focus()
		End Sub

		Protected Overridable Sub OnKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)

			' Setting Handled stops the TextBox from processing Enter, and Enter then runs the
			' same code as Find Next.
			If e.KeyChar = Chr(Keys.Enter) Then
				e.Handled = True
				OnFindItemClicked(Me, EventArgs.Empty)
			End If

		End Sub
	End Class

End Namespace
