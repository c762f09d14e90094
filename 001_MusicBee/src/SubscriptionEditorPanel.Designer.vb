<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend NotInheritable Class SubscriptionEditorPanel
    Inherits Controls.DesignerPanel

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Me.Abort()
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.password = New MusicBee.Controls.TextBox()
        Me.username = New MusicBee.Controls.TextBox()
        Me.passwordLabel = New MusicBee.Controls.Label()
        Me.usernameLabel = New MusicBee.Controls.Label()
        Me.folderGrouping = New MusicBee.Controls.ComboBox()
        Me.homePage = New MusicBee.Controls.TextBox()
        Me.homePageLabel = New MusicBee.Controls.Label()
        Me.subscriptionAuthor = New MusicBee.Controls.TextBox()
        Me.authorLabel = New MusicBee.Controls.Label()
        Me.replaceEpisodeAuthor = New MusicBee.Controls.CheckBox()
        Me.overrideSaveToFolder = New MusicBee.Controls.CheckBox()
        Me.saveToFolder = New MusicBee.Controls.TextBox()
        Me.loadingLabel = New MusicBee.Controls.Label()
        Me.folderGroupingLabel = New MusicBee.Controls.Label()
        Me.keepEpisodesRule = New MusicBee.Controls.ComboBox()
        Me.keepEpisodesLabel = New MusicBee.Controls.Label()
        Me.newEpisodesRule = New MusicBee.Controls.ComboBox()
        Me.newEpisodesLabel = New MusicBee.Controls.Label()
        Me.customiseRulesCheck = New MusicBee.Controls.CheckBox()
        Me.subscriptionDescription = New MusicBee.Controls.TextBox()
        Me.subscriptionDescriptionLabel = New MusicBee.Controls.Label()
        Me.subscriptionName = New MusicBee.Controls.TextBox()
        Me.subscriptionNameLabel = New MusicBee.Controls.Label()
        Me.subscriptionUrl = New MusicBee.Controls.TextBox()
        Me.urlLabel = New MusicBee.Controls.Label()
        Me.actionButton = New MusicBee.Controls.Button()
        Me.closeButton = New MusicBee.Controls.Button()
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'errorProvider
        '
        Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.errorProvider.ContainerControl = Me
        '
        'password
        '
        Me.password.Location = New System.Drawing.Point(320, 203)
        Me.password.Name = "password"
        Me.password.Size = New System.Drawing.Size(120, 19)
        Me.password.TabIndex = 9
        '
        'username
        '
        Me.username.Location = New System.Drawing.Point(106, 202)
        Me.username.Name = "username"
        Me.username.Size = New System.Drawing.Size(120, 19)
        Me.username.TabIndex = 8
        '
        'passwordLabel
        '
        Me.passwordLabel.Location = New System.Drawing.Point(254, 205)
        Me.passwordLabel.Name = "passwordLabel"
        Me.passwordLabel.Size = New System.Drawing.Size(60, 17)
        Me.passwordLabel.Text = "password:"
        '
        'usernameLabel
        '
        Me.usernameLabel.Location = New System.Drawing.Point(11, 205)
        Me.usernameLabel.Name = "usernameLabel"
        Me.usernameLabel.Size = New System.Drawing.Size(62, 17)
        Me.usernameLabel.Text = "username:"
        '
        'folderGrouping
        '
        Me.folderGrouping.Location = New System.Drawing.Point(106, 179)
        Me.folderGrouping.Name = "folderGrouping"
        Me.folderGrouping.Size = New System.Drawing.Size(334, 19)
        Me.folderGrouping.TabIndex = 7
        '
        'homePage
        '
        Me.homePage.Location = New System.Drawing.Point(106, 106)
        Me.homePage.Name = "homePage"
        Me.homePage.Size = New System.Drawing.Size(334, 19)
        Me.homePage.TabIndex = 5
        '
        'homePageLabel
        '
        Me.homePageLabel.Location = New System.Drawing.Point(11, 107)
        Me.homePageLabel.Name = "homePageLabel"
        Me.homePageLabel.Size = New System.Drawing.Size(70, 17)
        Me.homePageLabel.Text = "home page:"
        '
        'subscriptionAuthor
        '
        Me.subscriptionAuthor.Location = New System.Drawing.Point(106, 62)
        Me.subscriptionAuthor.Name = "subscriptionAuthor"
        Me.subscriptionAuthor.Size = New System.Drawing.Size(334, 19)
        Me.subscriptionAuthor.TabIndex = 3
        '
        'authorLabel
        '
        Me.authorLabel.Location = New System.Drawing.Point(11, 63)
        Me.authorLabel.Name = "authorLabel"
        Me.authorLabel.Size = New System.Drawing.Size(45, 17)
        Me.authorLabel.Text = "author:"
        '
        'replaceEpisodeAuthor
        '
        Me.replaceEpisodeAuthor.Location = New System.Drawing.Point(106, 84)
        Me.replaceEpisodeAuthor.Name = "replaceEpisodeAuthor"
        Me.replaceEpisodeAuthor.Size = New System.Drawing.Size(186, 17)
        Me.replaceEpisodeAuthor.TabIndex = 4
        Me.replaceEpisodeAuthor.Text = "use this author for all episodes"
        '
        'overrideSaveToFolder
        '
        Me.overrideSaveToFolder.Location = New System.Drawing.Point(11, 238)
        Me.overrideSaveToFolder.Name = "overrideSaveToFolder"
        Me.overrideSaveToFolder.Size = New System.Drawing.Size(302, 17)
        Me.overrideSaveToFolder.TabIndex = 20
        Me.overrideSaveToFolder.Text = "override default folder for downloaded podcast files:"
        '
        'saveToFolder
        '
        Me.saveToFolder.EditMask = MusicBee.Controls.StandardEditMask.FilePath
        Me.saveToFolder.Enabled = False
        Me.saveToFolder.Location = New System.Drawing.Point(30, 256)
        Me.saveToFolder.Name = "saveToFolder"
        Me.saveToFolder.Padding = New System.Windows.Forms.Padding(2, 2, 22, 2)
        Me.saveToFolder.Size = New System.Drawing.Size(410, 19)
        Me.saveToFolder.TabIndex = 21
        '
        'loadingLabel
        '
        Me.loadingLabel.Location = New System.Drawing.Point(11, 394)
        Me.loadingLabel.Name = "loadingLabel"
        Me.loadingLabel.Size = New System.Drawing.Size(231, 17)
        Me.loadingLabel.Text = "scanning subscription for episode details..."
        Me.loadingLabel.Visible = False
        '
        'folderGroupingLabel
        '
        Me.folderGroupingLabel.Location = New System.Drawing.Point(11, 182)
        Me.folderGroupingLabel.Name = "folderGroupingLabel"
        Me.folderGroupingLabel.Size = New System.Drawing.Size(59, 17)
        Me.folderGroupingLabel.Text = "grouping:"
        '
        'keepEpisodesRule
        '
        Me.keepEpisodesRule.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.keepEpisodesRule.Enabled = False
        Me.keepEpisodesRule.Location = New System.Drawing.Point(144, 331)
        Me.keepEpisodesRule.MaxDropDownItems = 16
        Me.keepEpisodesRule.Name = "keepEpisodesRule"
        Me.keepEpisodesRule.Size = New System.Drawing.Size(190, 19)
        Me.keepEpisodesRule.TabIndex = 24
        '
        'keepEpisodesLabel
        '
        Me.keepEpisodesLabel.Location = New System.Drawing.Point(30, 333)
        Me.keepEpisodesLabel.Name = "keepEpisodesLabel"
        Me.keepEpisodesLabel.Size = New System.Drawing.Size(35, 17)
        Me.keepEpisodesLabel.Text = "keep:"
        '
        'newEpisodesRule
        '
        Me.newEpisodesRule.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.newEpisodesRule.Enabled = False
        Me.newEpisodesRule.Location = New System.Drawing.Point(144, 309)
        Me.newEpisodesRule.Name = "newEpisodesRule"
        Me.newEpisodesRule.Size = New System.Drawing.Size(190, 19)
        Me.newEpisodesRule.TabIndex = 23
        '
        'newEpisodesLabel
        '
        Me.newEpisodesLabel.Location = New System.Drawing.Point(30, 312)
        Me.newEpisodesLabel.Name = "newEpisodesLabel"
        Me.newEpisodesLabel.Size = New System.Drawing.Size(112, 17)
        Me.newEpisodesLabel.Text = "new episode action:"
        '
        'customiseRulesCheck
        '
        Me.customiseRulesCheck.Location = New System.Drawing.Point(11, 286)
        Me.customiseRulesCheck.Name = "customiseRulesCheck"
        Me.customiseRulesCheck.Size = New System.Drawing.Size(179, 17)
        Me.customiseRulesCheck.TabIndex = 22
        Me.customiseRulesCheck.Text = "customise subscription rules:"
        '
        'subscriptionDescription
        '
        Me.subscriptionDescription.Location = New System.Drawing.Point(106, 129)
        Me.subscriptionDescription.MultiLine = True
        Me.subscriptionDescription.Name = "subscriptionDescription"
        Me.subscriptionDescription.Size = New System.Drawing.Size(334, 47)
        Me.subscriptionDescription.TabIndex = 6
        '
        'subscriptionDescriptionLabel
        '
        Me.subscriptionDescriptionLabel.Location = New System.Drawing.Point(11, 130)
        Me.subscriptionDescriptionLabel.Name = "subscriptionDescriptionLabel"
        Me.subscriptionDescriptionLabel.Size = New System.Drawing.Size(69, 17)
        Me.subscriptionDescriptionLabel.Text = "description:"
        '
        'subscriptionName
        '
        Me.subscriptionName.Location = New System.Drawing.Point(106, 39)
        Me.subscriptionName.Name = "subscriptionName"
        Me.subscriptionName.Size = New System.Drawing.Size(334, 19)
        Me.subscriptionName.TabIndex = 2
        '
        'subscriptionNameLabel
        '
        Me.subscriptionNameLabel.Location = New System.Drawing.Point(11, 40)
        Me.subscriptionNameLabel.Name = "subscriptionNameLabel"
        Me.subscriptionNameLabel.Size = New System.Drawing.Size(40, 17)
        Me.subscriptionNameLabel.Text = "name:"
        '
        'subscriptionUrl
        '
        Me.subscriptionUrl.Location = New System.Drawing.Point(106, 16)
        Me.subscriptionUrl.Name = "subscriptionUrl"
        Me.subscriptionUrl.Size = New System.Drawing.Size(334, 19)
        Me.subscriptionUrl.TabIndex = 1
        '
        'urlLabel
        '
        Me.urlLabel.Location = New System.Drawing.Point(11, 17)
        Me.urlLabel.Name = "urlLabel"
        Me.urlLabel.Size = New System.Drawing.Size(69, 17)
        Me.urlLabel.Text = "podcast url:"
        '
        'actionButton
        '
        Me.actionButton.Location = New System.Drawing.Point(290, 389)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Padding = New System.Windows.Forms.Padding(0)
        Me.actionButton.Size = New System.Drawing.Size(70, 21)
        Me.actionButton.Text = "Save"
        '
        'closeButton
        '
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Location = New System.Drawing.Point(370, 389)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(70, 21)
        Me.closeButton.Text = "Close"
        '
        'mainPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.password)
        Me.Controls.Add(Me.username)
        Me.Controls.Add(Me.passwordLabel)
        Me.Controls.Add(Me.usernameLabel)
        Me.Controls.Add(Me.folderGrouping)
        Me.Controls.Add(Me.homePage)
        Me.Controls.Add(Me.homePageLabel)
        Me.Controls.Add(Me.subscriptionAuthor)
        Me.Controls.Add(Me.authorLabel)
        Me.Controls.Add(Me.replaceEpisodeAuthor)
        Me.Controls.Add(Me.overrideSaveToFolder)
        Me.Controls.Add(Me.saveToFolder)
        Me.Controls.Add(Me.loadingLabel)
        Me.Controls.Add(Me.folderGroupingLabel)
        Me.Controls.Add(Me.keepEpisodesRule)
        Me.Controls.Add(Me.keepEpisodesLabel)
        Me.Controls.Add(Me.newEpisodesRule)
        Me.Controls.Add(Me.newEpisodesLabel)
        Me.Controls.Add(Me.customiseRulesCheck)
        Me.Controls.Add(Me.subscriptionDescription)
        Me.Controls.Add(Me.subscriptionDescriptionLabel)
        Me.Controls.Add(Me.subscriptionName)
        Me.Controls.Add(Me.subscriptionNameLabel)
        Me.Controls.Add(Me.subscriptionUrl)
        Me.Controls.Add(Me.urlLabel)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Name = "mainPanel"
        Me.Size = New System.Drawing.Size(455, 422)
        Me.TabIndex = 1
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private password As MusicBee.Controls.TextBox
    Private username As MusicBee.Controls.TextBox
    Private passwordLabel As MusicBee.Controls.Label
    Private usernameLabel As MusicBee.Controls.Label
    Private closeButton As MusicBee.Controls.Button
    Private actionButton As MusicBee.Controls.Button
    Private urlLabel As MusicBee.Controls.Label
    Private subscriptionUrl As MusicBee.Controls.TextBox
    Private subscriptionDescription As MusicBee.Controls.TextBox
    Private subscriptionDescriptionLabel As MusicBee.Controls.Label
    Private subscriptionName As MusicBee.Controls.TextBox
    Private subscriptionNameLabel As MusicBee.Controls.Label
    Private newEpisodesLabel As MusicBee.Controls.Label
    Private customiseRulesCheck As MusicBee.Controls.CheckBox
    Private newEpisodesRule As MusicBee.Controls.ComboBox
    Private keepEpisodesRule As MusicBee.Controls.ComboBox
    Private keepEpisodesLabel As MusicBee.Controls.Label
    Private toolTip As System.Windows.Forms.ToolTip
    Private errorProvider As System.Windows.Forms.ErrorProvider
    Private folderGroupingLabel As MusicBee.Controls.Label
    Private loadingLabel As MusicBee.Controls.Label
    Private overrideSaveToFolder As MusicBee.Controls.CheckBox
    Private saveToFolder As MusicBee.Controls.TextBox
    Private subscriptionAuthor As MusicBee.Controls.TextBox
    Private replaceEpisodeAuthor As MusicBee.Controls.CheckBox
    Private authorLabel As MusicBee.Controls.Label
    Private homePage As MusicBee.Controls.TextBox
    Private homePageLabel As MusicBee.Controls.Label
    Private folderGrouping As MusicBee.Controls.ComboBox

End Class
