' Gives each MachineBrowserDialog newly placed on a design surface a default prompt in its
' Description.
Imports System
Imports System.ComponentModel.Design
Imports RenroNor.Windows.Forms

Namespace RenroNor.Windows.Forms.Design

    Friend Class MachineBrowserDialogDesigner
        Inherits ComponentDesigner

        Public Overrides Sub OnSetComponentDefaults()
            Dim designee As MachineBrowserDialog = DirectCast(Me.Component, MachineBrowserDialog)
            designee.Description = "Select a network machine"
        End Sub

    End Class

End Namespace
