''' <summary>
''' Edits the lines of a track information layout (TrackDetailOptions): one row per line with its
''' prompt and its field template. Load shows a layout; Save writes the rows back into the same
''' layout object. A line whose template is cleared is stored as an empty rule array.
''' </summary>
Friend NotInheritable Class TrackInformationFieldsPanel
    Inherits Controls.DesignerPanel

    Private Const LineCount As Integer = 7
    Private ReadOnly showPrompts As Boolean
    Private ReadOnly promptHeader As New Controls.Label
    Private ReadOnly fieldsHeader As New Controls.Label
    Private ReadOnly linePrompt(LineCount - 1) As Controls.TextBox
    Private ReadOnly lineTemplate(LineCount - 1) As Controls.TemplateBuilderTextBox
    Private options As TrackDetailOptions

    ''' <summary>
    ''' Without prompts only the field templates are shown, across the whole width.
    ''' </summary>
    Public Sub New(ByVal showPrompts As Boolean)
        MyBase.New()
        Me.showPrompts = showPrompts
        Dim templateLeft As Integer = If(showPrompts, 96, 0)
        Me.promptHeader.Text = Localisation.GetTranslation("TrIn.msg.prompt", "prompt:")
        Me.promptHeader.Location = New Point(0, 0)
        Me.promptHeader.Visible = showPrompts
        Me.fieldsHeader.Text = Localisation.GetTranslation("TrIn.msg.fields", "fields:")
        Me.fieldsHeader.Location = New Point(templateLeft, 0)
        Me.Controls.AddRange(New Control() {Me.promptHeader, Me.fieldsHeader})
        For i As Integer = 0 To LineCount - 1
            Dim top As Integer = 18 + i * 24
            Me.linePrompt(i) = New Controls.TextBox
            Me.linePrompt(i).Bounds = New Rectangle(0, top, 90, 19)
            Me.linePrompt(i).Visible = showPrompts
            Me.lineTemplate(i) = New Controls.TemplateBuilderTextBox
            Me.lineTemplate(i).Bounds = New Rectangle(templateLeft, top, 380 - templateLeft, 19)
            Me.lineTemplate(i).Padding = New Padding(2, 2, 20, 2)
            Me.Controls.AddRange(New Control() {Me.linePrompt(i), Me.lineTemplate(i)})
            Me.linePrompt(i).Initialise()
            Me.lineTemplate(i).Initialise(MusicBee.Controls.NamingTemplateFlags.AllTags)
        Next
        Me.Size = New Size(380, 18 + LineCount * 24)
        Me.ScaleToFont()
    End Sub

    Public Overloads Sub Load(ByVal options As TrackDetailOptions)
        Me.options = options
        For i As Integer = 0 To LineCount - 1
            Me.linePrompt(i).Text = If(options.Prompt(i), "")
            Me.lineTemplate(i).Text = NamingConvention.ToString(options.Line(i), True)
        Next
    End Sub

    Public Sub Save()
        If Me.options Is Nothing Then Return
        For i As Integer = 0 To LineCount - 1
            If Me.showPrompts Then Me.options.Prompt(i) = Me.linePrompt(i).Text.Trim
            Dim template As String = Me.lineTemplate(i).Text.Trim
            Me.options.Line(i) = If(template.Length = 0, New NamingRule() {}, NamingConvention.GetRules(template))
        Next
    End Sub

End Class
