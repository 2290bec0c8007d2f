Namespace RenroNor.Windows.Forms

    Partial Public Class AsyncInvokerForm
        Inherits System.Windows.Forms.Form

        ''' <summary>
        ''' Required designer variable.
        ''' </summary>
        Private components As System.ComponentModel.Container = Nothing

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If (disposing) Then
                If (Not Me.components Is Nothing) Then
                    Me.components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        '' Required method for Designer support - do not modify 
        '' the contents of this method with the code editor.
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container
            Me.Size = New System.Drawing.Size(300, 300)
            Me.Text = "AsyncInvokerForm"
        End Sub

    End Class

End Namespace
