Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports RenroNor.Windows.Forms

Public Class MachineBrowserTests

    <Fact>
    Public Sub ShowDialogSelectsThisMachine()
        Using dialog As New MachineBrowserDialog()
            dialog.Description = "Pick one"
            ' The dialog is expected to return OK and select this machine. The names are compared
            ' without regard to case.
            Assert.Equal(DialogResult.OK, dialog.ShowDialog())
            Assert.Equal(Environment.MachineName, dialog.SelectedMachine, StringComparer.OrdinalIgnoreCase)
        End Using
    End Sub

    <Fact>
    Public Sub SelectedMachineGetsTheLeadingBackslashes()
        Using dialog As New MachineBrowserDialog()
            ' A bare name gains two leading backslashes. A name that already has them is kept as
            ' given rather than doubled.
            dialog.SelectedMachine = "srv01"
            Assert.Equal("\\srv01", dialog.SelectedMachine)
            dialog.SelectedMachine = "\\srv02"
            Assert.Equal("\\srv02", dialog.SelectedMachine)
        End Using
    End Sub

    ''' <summary>A property grid shown first makes Mono load a library of its own with a HeapAlloc
    ''' in it; the shell stand-in must still reach its own.</summary>
    <Fact>
    Public Sub SelectedMachineEditorReturnsAMachineAfterAPropertyGrid()
        Using form As New Form(), grid As New PropertyGrid()
            grid.SelectedObject = form
            form.Controls.Add(grid)
            form.Show()
            Application.DoEvents()
        End Using
        ' The editor is fetched through the property's descriptor, the same way a property grid
        ' would get it. EditValue is expected to discard "old" and return this machine's name, and
        ' the loop checks that a second call also works.
        Dim editor = CType(TypeDescriptor.GetProperties(GetType(MachineBrowserDialog))("SelectedMachine").GetEditor(GetType(UITypeEditor)), UITypeEditor)
        Assert.Equal(UITypeEditorEditStyle.Modal, editor.GetEditStyle(Nothing))
        For i As Integer = 1 To 2
            Assert.Equal(Environment.MachineName, CStr(editor.EditValue(Nothing, Nothing, "old")), StringComparer.OrdinalIgnoreCase)
        Next
    End Sub
End Class
