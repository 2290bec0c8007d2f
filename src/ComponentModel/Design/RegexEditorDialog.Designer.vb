Namespace RenroNor.ComponentModel.Design

    Partial Class RegexEditorDialog
        Inherits System.Windows.Forms.Form

        Protected Friend btnCancel As System.Windows.Forms.Button
        Protected Friend btnOkey As System.Windows.Forms.Button
        Private dockingPanel As System.Windows.Forms.Panel
        Private txtExpression As System.Windows.Forms.TextBox
        Private splitter1 As System.Windows.Forms.Splitter
        Private innerPanel As System.Windows.Forms.Panel
        Private regexGrid As System.Windows.Forms.PropertyGrid

        Private components As System.ComponentModel.Container = Nothing

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

#Region " Windows Form Designer generated code "

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        Private Sub InitializeComponent()
            Me.btnOkey = New System.Windows.Forms.Button
            Me.btnCancel = New System.Windows.Forms.Button
            Me.dockingPanel = New System.Windows.Forms.Panel
            Me.innerPanel = New System.Windows.Forms.Panel
            Me.regexGrid = New System.Windows.Forms.PropertyGrid
            Me.splitter1 = New System.Windows.Forms.Splitter
            Me.txtExpression = New System.Windows.Forms.TextBox
            Me.dockingPanel.SuspendLayout()
            Me.innerPanel.SuspendLayout()
            Me.SuspendLayout()
            '
            'btnOkey
            '
            Me.btnOkey.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
            Me.btnOkey.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.btnOkey.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.btnOkey.Location = New System.Drawing.Point(364, 244)
            Me.btnOkey.Name = "btnOkey"
            Me.btnOkey.TabIndex = 0
            Me.btnOkey.Text = "&OK"
            AddHandler Me.btnOkey.Click, AddressOf Me.btnOkey_Click
            '
            'btnCancel
            '
            Me.btnCancel.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)
            Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
            Me.btnCancel.Location = New System.Drawing.Point(448, 244)
            Me.btnCancel.Name = "btnCancel"
            Me.btnCancel.TabIndex = 1
            Me.btnCancel.Text = "&Cancel"
            AddHandler Me.btnCancel.Click, AddressOf Me.btnCancel_Click
            '
            'dockingPanel
            '
            Me.dockingPanel.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right))
            Me.dockingPanel.Controls.Add(Me.innerPanel)
            Me.dockingPanel.Controls.Add(Me.splitter1)
            Me.dockingPanel.Controls.Add(Me.txtExpression)
            Me.dockingPanel.DockPadding.Bottom = 3
            Me.dockingPanel.DockPadding.Left = 3
            Me.dockingPanel.DockPadding.Right = 4
            Me.dockingPanel.DockPadding.Top = 3
            Me.dockingPanel.Location = New System.Drawing.Point(4, 4)
            Me.dockingPanel.Name = "dockingPanel"
            Me.dockingPanel.Size = New System.Drawing.Size(536, 236)
            Me.dockingPanel.TabIndex = 2
            '
            'innerPanel
            '
            Me.innerPanel.Controls.Add(Me.regexGrid)
            Me.innerPanel.Dock = System.Windows.Forms.DockStyle.Fill
            Me.innerPanel.DockPadding.Left = 3
            Me.innerPanel.Location = New System.Drawing.Point(288, 3)
            Me.innerPanel.Name = "innerPanel"
            Me.innerPanel.Size = New System.Drawing.Size(244, 230)
            Me.innerPanel.TabIndex = 6
            '
            'regexGrid
            '
            Me.regexGrid.CommandsVisibleIfAvailable = True
            Me.regexGrid.Dock = System.Windows.Forms.DockStyle.Fill
            Me.regexGrid.LargeButtons = False
            Me.regexGrid.LineColor = System.Drawing.SystemColors.ScrollBar
            Me.regexGrid.Location = New System.Drawing.Point(3, 0)
            Me.regexGrid.Name = "regexGrid"
            Me.regexGrid.Size = New System.Drawing.Size(241, 230)
            Me.regexGrid.TabIndex = 0
            Me.regexGrid.Text = "propertyGrid1"
            Me.regexGrid.ViewBackColor = System.Drawing.SystemColors.Window
            Me.regexGrid.ViewForeColor = System.Drawing.SystemColors.WindowText
            '
            'splitter1
            '
            Me.splitter1.Location = New System.Drawing.Point(284, 3)
            Me.splitter1.Name = "splitter1"
            Me.splitter1.Size = New System.Drawing.Size(4, 230)
            Me.splitter1.TabIndex = 5
            Me.splitter1.TabStop = False
            '
            'txtExpression
            '
            Me.txtExpression.Dock = System.Windows.Forms.DockStyle.Left
            Me.txtExpression.Location = New System.Drawing.Point(3, 3)
            Me.txtExpression.Multiline = True
            Me.txtExpression.Name = "txtExpression"
            Me.txtExpression.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.txtExpression.Size = New System.Drawing.Size(281, 230)
            Me.txtExpression.TabIndex = 3
            Me.txtExpression.Text = ""
            '
            'RegexEditorDialog
            '
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.ClientSize = New System.Drawing.Size(544, 273)
            Me.Controls.Add(Me.dockingPanel)
            Me.Controls.Add(Me.btnCancel)
            Me.Controls.Add(Me.btnOkey)
            Me.HelpButton = True
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "RegexEditorDialog"
            Me.ShowInTaskbar = False
            Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.Text = "Regular Expression Editor Dialog"
            AddHandler Me.Load, AddressOf Me.RegexEditorDialog_Load
            AddHandler Me.HelpRequested, AddressOf Me.RegexTypeDialog_HelpRequested
            Me.dockingPanel.ResumeLayout(False)
            Me.innerPanel.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

#End Region

    End Class
End Namespace
