' Edits a regular expression pattern and its RegexOptions for a value in a design host.
' SetValuesInternal seeds the pattern and the shared options object before the dialog is shown.
' ShowEditorDialog copies the pattern into the text box and shows the form through the editor
' service. The Load handler binds the property grid to that same options object, so grid edits
' land on it directly. OK writes the text back and Cancel clears it; the caller then reads
' RegularExpression, which combines the stored pattern and options.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.Design

Namespace RenroNor.ComponentModel.Design

    ''' <summary>
    ''' Designer dialog for a pattern and its RegexOptions. The options are edited in a property
    ''' grid bound to m_regexSetting.
    ''' </summary>
    Friend Class RegexEditorDialog

        ''' <summary>
        ''' Pattern text kept between calls; it stays Nothing until SetValuesInternal or an OK or
        ''' Cancel click assigns it.
        ''' </summary>
        Private m_regularExpression As String
        Private m_regexSetting As New RegexSetting

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

        End Sub

        Protected Friend Overridable Function ShowEditorDialog(ByVal edSvc As IWindowsFormsEditorService) As DialogResult
            ' A Nothing or empty stored pattern leaves the text box as it was; the result comes
            ' from the editor service's modal ShowDialog.
            If (Not Me.m_regularExpression Is Nothing) AndAlso Me.m_regularExpression.Length > 0 Then
                Me.txtExpression.Text = Me.m_regularExpression
            End If

            'Return the dialog result form the regex editor.
            Return edSvc.ShowDialog(Me)
        End Function

        Private Sub RegexTypeDialog_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs)
            Me.ShowHelp()
        End Sub

        Private Sub ShowHelp()
            ' Help works only when the form is sited, as in a design host; otherwise the request
            ' is ignored.
            If Me.Site Is Nothing Then Return

            Dim helpService As IHelpService = CType(Me.Site.GetService(GetType(IHelpService)), IHelpService)

            If Not helpService Is Nothing Then
                helpService.ShowHelpFromKeyword("RegularExpressionEditor")
            End If
        End Sub

        Private Sub btnOkey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Me.m_regularExpression = Me.txtExpression.Text
        End Sub

        ''' <summary>
        ''' Only the pattern is reset. Options changed in the grid stay in m_regexSetting, and
        ''' RegularExpression then gives an empty pattern.
        ''' </summary>
        Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Me.m_regularExpression = String.Empty
        End Sub

        Private Sub RegexEditorDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
            ' The grid edits this very instance, so options set earlier by SetValuesInternal
            ' appear in it and changes reach RegularExpression without copying.
            Me.regexGrid.SelectedObject = Me.m_regexSetting
        End Sub

#Region "Properties"
        Public ReadOnly Property RegularExpression() As Regex
            Get
                ' A new Regex is built on every read, and the pattern is checked only here: an
                ' invalid one raises ArgumentException, and one never assigned (Nothing) raises
                ' ArgumentNullException.
                Return New Regex(Me.m_regularExpression, Me.m_regexSetting.Options)
            End Get
        End Property
#End Region

#Region "Internal methods"
        Public Sub SetValuesInternal(ByVal expression As String, ByVal options As RegexOptions)
            Me.m_regularExpression = expression
            Me.m_regexSetting.Options = options
        End Sub
#End Region

#Region "Support classes"
        <DefaultProperty("Options")> _
        Friend Class RegexSetting
            ''' <summary>
            ''' Nothing for an enum is zero, so options start as RegexOptions.None, matching the
            ''' DefaultValue below.
            ''' </summary>
            Private m_options As RegexOptions = Nothing

            <DefaultValue(GetType(RegexOptions), "None"), Description("Provides enumerated values to use to set regular expression options."), _
            Category("Regex Setting"), Editor(GetType(FlaggedEnumEditor), GetType(System.Drawing.Design.UITypeEditor)), Browsable(True)> _
            Public Property Options() As RegexOptions
                Get
                    Return Me.m_options
                End Get
                Set(ByVal Value As RegexOptions)
                    Me.m_options = Value
                End Set
            End Property

            <Category("Regex Setting"), Description("Specifies that the search will be from right to left instead of from left to right."), _
            Browsable(True)> _
            Public ReadOnly Property RightToLeft() As Boolean
                Get
                    ' True when the RightToLeft bit is set, for example for RightToLeft Or IgnoreCase.
                    Return (Me.m_options And RegexOptions.RightToLeft) <> RegexOptions.None
                End Get
            End Property
        End Class
#End Region

    End Class
End Namespace
