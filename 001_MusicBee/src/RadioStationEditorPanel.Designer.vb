#Region " Using "

Imports MusicBee.Media

#End Region

#Region " RadioStationEditorPanel Partial Class "

Partial Friend NotInheritable Class RadioStationEditorPanel
    Inherits Controls.DesignerPanel

#Region " Windows Form Designer generated code "

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Abort()

            If components IsNot Nothing Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.errorProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.autoOpenHomePage = New MusicBee.Controls.CheckBox
        Me.homePage = New MusicBee.Controls.TextBox
        Me.homePageLabel = New MusicBee.Controls.Label
        Me.subscriptionUrl = New MusicBee.Controls.TextBox
        Me.asciiCheck = New MusicBee.Controls.CheckBox
        Me.category = New MusicBee.Controls.TextBox
        Me.categoryLabel = New MusicBee.Controls.Label
        Me.lastFmScrobbleCheck = New MusicBee.Controls.CheckBox
        Me.separatorLine = New MusicBee.Controls.Line
        Me.urlCheck = New MusicBee.Controls.Label
        Me.format = New MusicBee.Controls.TextBox
        Me.formatLabel = New MusicBee.Controls.Label
        Me.bitrateValue = New MusicBee.Controls.TextBox
        Me.bitrateLabel = New MusicBee.Controls.Label
        Me.stationPicture = New MusicBee.Controls.PictureBox
        Me.genre = New MusicBee.Controls.ComboBox
        Me.genreLabel = New MusicBee.Controls.Label
        Me.subscriptionDescription = New MusicBee.Controls.TextBox
        Me.subscriptionDescriptionLabel = New MusicBee.Controls.Label
        Me.subscriptionName = New MusicBee.Controls.TextBox
        Me.subscriptionNameLabel = New MusicBee.Controls.Label
        Me.actionButton = New MusicBee.Controls.Button
        Me.closeButton = New MusicBee.Controls.Button
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'errorProvider
        '
        Me.errorProvider.BlinkStyle = System.Windows.Forms.ErrorBlinkStyle.NeverBlink
        Me.errorProvider.ContainerControl = Me
        '
        'autoOpenHomePage
        '
        Me.autoOpenHomePage.Location = New System.Drawing.Point(13, 269)
        Me.autoOpenHomePage.Name = "autoOpenHomePage"
        Me.autoOpenHomePage.Size = New System.Drawing.Size(335, 17)
        Me.autoOpenHomePage.TabIndex = 19
        Me.autoOpenHomePage.Text = "automatically open the home page when station is playing"
        '
        'homePage
        '
        Me.homePage.Location = New System.Drawing.Point(217, 82)
        Me.homePage.Name = "homePage"
        Me.homePage.Size = New System.Drawing.Size(290, 19)
        Me.homePage.TabIndex = 11
        '
        'homePageLabel
        '
        Me.homePageLabel.Location = New System.Drawing.Point(134, 84)
        Me.homePageLabel.Name = "homePageLabel"
        Me.homePageLabel.Size = New System.Drawing.Size(70, 17)
        Me.homePageLabel.Text = "home page:"
        '
        'subscriptionUrl
        '
        Me.subscriptionUrl.Location = New System.Drawing.Point(125, 13)
        Me.subscriptionUrl.Name = "subscriptionUrl"
        Me.subscriptionUrl.Padding = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.subscriptionUrl.Size = New System.Drawing.Size(382, 19)
        Me.subscriptionUrl.TabIndex = 2
        Me.subscriptionUrl.Text = "http://"
        '
        'asciiCheck
        '
        Me.asciiCheck.Location = New System.Drawing.Point(13, 251)
        Me.asciiCheck.Name = "asciiCheck"
        Me.asciiCheck.Size = New System.Drawing.Size(436, 17)
        Me.asciiCheck.TabIndex = 18
        Me.asciiCheck.Text = "stream uses ascii encoding  (tick if playing tracks display with unreadable text)"
        '
        'category
        '
        Me.category.Location = New System.Drawing.Point(217, 124)
        Me.category.Name = "category"
        Me.category.Size = New System.Drawing.Size(290, 19)
        Me.category.TabIndex = 14
        '
        'categoryLabel
        '
        Me.categoryLabel.Location = New System.Drawing.Point(134, 126)
        Me.categoryLabel.Name = "categoryLabel"
        Me.categoryLabel.Size = New System.Drawing.Size(56, 17)
        Me.categoryLabel.Text = "category:"
        '
        'lastFmScrobbleCheck
        '
        Me.lastFmScrobbleCheck.Location = New System.Drawing.Point(13, 233)
        Me.lastFmScrobbleCheck.Name = "lastFmScrobbleCheck"
        Me.lastFmScrobbleCheck.Size = New System.Drawing.Size(161, 17)
        Me.lastFmScrobbleCheck.TabIndex = 17
        Me.lastFmScrobbleCheck.Text = "scrobble tracks to Last.fm"
        '
        'separatorLine
        '
        Me.separatorLine.Location = New System.Drawing.Point(11, 47)
        Me.separatorLine.Name = "separatorLine"
        Me.separatorLine.Size = New System.Drawing.Size(508, 1)
        '
        'urlCheck
        '
        Me.urlCheck.Location = New System.Drawing.Point(12, 15)
        Me.urlCheck.Name = "urlCheck"
        Me.urlCheck.Size = New System.Drawing.Size(63, 17)
        Me.urlCheck.Text = "stream url:"
        '
        'format
        '
        Me.format.Location = New System.Drawing.Point(359, 103)
        Me.format.Name = "format"
        Me.format.Size = New System.Drawing.Size(65, 19)
        Me.format.TabIndex = 13
        '
        'formatLabel
        '
        Me.formatLabel.Location = New System.Drawing.Point(313, 105)
        Me.formatLabel.Name = "formatLabel"
        Me.formatLabel.Size = New System.Drawing.Size(46, 17)
        Me.formatLabel.Text = "format:"
        '
        'bitrateValue
        '
        Me.bitrateValue.Location = New System.Drawing.Point(217, 103)
        Me.bitrateValue.Name = "bitrateValue"
        Me.bitrateValue.Size = New System.Drawing.Size(65, 19)
        Me.bitrateValue.TabIndex = 12
        '
        'bitrateLabel
        '
        Me.bitrateLabel.Location = New System.Drawing.Point(134, 105)
        Me.bitrateLabel.Name = "bitrateLabel"
        Me.bitrateLabel.Size = New System.Drawing.Size(44, 17)
        Me.bitrateLabel.Text = "bitrate:"
        '
        'stationPicture
        '
        Me.stationPicture.AllowDrop = True
        Me.stationPicture.Location = New System.Drawing.Point(13, 60)
        Me.stationPicture.Name = "stationPicture"
        Me.stationPicture.Size = New System.Drawing.Size(105, 105)
        Me.stationPicture.TabIndex = 0
        Me.stationPicture.TabStop = False
        '
        'genre
        '
        Me.genre.Location = New System.Drawing.Point(217, 145)
        Me.genre.MaxDropDownItems = 16
        Me.genre.Name = "genre"
        Me.genre.Size = New System.Drawing.Size(290, 19)
        Me.genre.TabIndex = 15
        '
        'genreLabel
        '
        Me.genreLabel.Location = New System.Drawing.Point(134, 147)
        Me.genreLabel.Name = "genreLabel"
        Me.genreLabel.Size = New System.Drawing.Size(40, 17)
        Me.genreLabel.Text = "genre:"
        '
        'subscriptionDescription
        '
        Me.subscriptionDescription.Location = New System.Drawing.Point(13, 193)
        Me.subscriptionDescription.MultiLine = True
        Me.subscriptionDescription.Name = "subscriptionDescription"
        Me.subscriptionDescription.Padding = New System.Windows.Forms.Padding(2, 1, 2, 1)
        Me.subscriptionDescription.Size = New System.Drawing.Size(494, 34)
        Me.subscriptionDescription.TabIndex = 16
        '
        'subscriptionDescriptionLabel
        '
        Me.subscriptionDescriptionLabel.Location = New System.Drawing.Point(13, 177)
        Me.subscriptionDescriptionLabel.Name = "subscriptionDescriptionLabel"
        Me.subscriptionDescriptionLabel.Size = New System.Drawing.Size(69, 17)
        Me.subscriptionDescriptionLabel.Text = "description:"
        '
        'subscriptionName
        '
        Me.subscriptionName.Location = New System.Drawing.Point(217, 61)
        Me.subscriptionName.Name = "subscriptionName"
        Me.subscriptionName.Size = New System.Drawing.Size(290, 19)
        Me.subscriptionName.TabIndex = 10
        '
        'subscriptionNameLabel
        '
        Me.subscriptionNameLabel.Location = New System.Drawing.Point(134, 63)
        Me.subscriptionNameLabel.Name = "subscriptionNameLabel"
        Me.subscriptionNameLabel.Size = New System.Drawing.Size(40, 17)
        Me.subscriptionNameLabel.Text = "name:"
        '
        'actionButton
        '
        Me.actionButton.Location = New System.Drawing.Point(357, 311)
        Me.actionButton.Name = "actionButton"
        Me.actionButton.Padding = New System.Windows.Forms.Padding(0)
        Me.actionButton.Size = New System.Drawing.Size(70, 21)
        Me.actionButton.Text = "Save"
        '
        'closeButton
        '
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.closeButton.Location = New System.Drawing.Point(437, 311)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(70, 21)
        Me.closeButton.Text = "Close"
        '
        'mainPanel
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.autoOpenHomePage)
        Me.Controls.Add(Me.homePage)
        Me.Controls.Add(Me.homePageLabel)
        Me.Controls.Add(Me.subscriptionUrl)
        Me.Controls.Add(Me.asciiCheck)
        Me.Controls.Add(Me.category)
        Me.Controls.Add(Me.categoryLabel)
        Me.Controls.Add(Me.lastFmScrobbleCheck)
        Me.Controls.Add(Me.separatorLine)
        Me.Controls.Add(Me.urlCheck)
        Me.Controls.Add(Me.format)
        Me.Controls.Add(Me.formatLabel)
        Me.Controls.Add(Me.bitrateValue)
        Me.Controls.Add(Me.bitrateLabel)
        Me.Controls.Add(Me.stationPicture)
        Me.Controls.Add(Me.genre)
        Me.Controls.Add(Me.genreLabel)
        Me.Controls.Add(Me.subscriptionDescription)
        Me.Controls.Add(Me.subscriptionDescriptionLabel)
        Me.Controls.Add(Me.subscriptionName)
        Me.Controls.Add(Me.subscriptionNameLabel)
        Me.Controls.Add(Me.actionButton)
        Me.Controls.Add(Me.closeButton)
        Me.Name = "mainPanel"
        Me.Size = New System.Drawing.Size(526, 345)
        Me.TabIndex = 1
        CType(Me.errorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Private components As System.ComponentModel.IContainer
    Private genre As Controls.ComboBox
    Private genreLabel As Controls.Label
    Private subscriptionDescription As Controls.TextBox
    Private subscriptionDescriptionLabel As Controls.Label
    Private subscriptionName As Controls.TextBox
    Private subscriptionNameLabel As Controls.Label
    Private subscriptionUrl As Controls.TextBox
    Private actionButton As Controls.Button
    Private closeButton As Controls.Button
    Private errorProvider As System.Windows.Forms.ErrorProvider
    Private stationPicture As Controls.PictureBox
    Private bitrateValue As Controls.TextBox
    Private bitrateLabel As Controls.Label
    Private format As Controls.TextBox
    Private formatLabel As Controls.Label
    Private urlCheck As Controls.Label
    Private separatorLine As Controls.Line
    Private lastFmScrobbleCheck As Controls.CheckBox
    Private categoryLabel As Controls.Label
    Private category As Controls.TextBox
    Private asciiCheck As Controls.CheckBox
    Private homePage As Controls.TextBox
    Private homePageLabel As Controls.Label
    Private autoOpenHomePage As Controls.CheckBox

#End Region

End Class

#End Region
