Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic


Partial Friend NotInheritable Class HelpAboutDialog
   Inherits Controls.Form

#Region " Initialisation "

   ''' <summary>
   ''' Builds the fixed-layout About dialog, centred on its parent.
   ''' </summary>
   Public Sub New()
      ' Layout is suspended while every bound and property below is set, and resumed once the
      ' panel has been added, so the dialog is laid out once rather than after each change.
      Me.SuspendLayout()
      '
      ' Apply Settings.
      '
      Me.Text = Localisation.GetTranslation("About.msg.AbMu", "About MusicBee")
      Me.StartPosition = FormStartPosition.CenterParent
      ' Panel width 402 fits the credits box, which runs from 14 to 14 + 372 = 386.
      Me.mainPanel.ShowBorders = True
      ' The panel height is 117 + 25 + 62 + 69 = 273, leaving room below the close button,
      ' which ends at 242 + 21 = 263.
      Me.mainPanel.Bounds = New Rectangle(DefaultPanelLocation, New Size(402, (117 + 25 + 62 + 69)))

      ' The icon sits at the top left; the three header labels start at x = 67, to the right of
      ' its 32-pixel width.
      Me.musicBeeIcon.Bounds = New Rectangle(17, 20, 32, 32)
      Me.musicBeeIcon.Colors.Default = Settings.CurrentTheme.Colors.InputPanel.Default
      ' The bitmap is requested at 32x32 to match the icon bounds, and the image is shown
      ' unscaled.
      Me.musicBeeIcon.Image = ImagingHelper.GetBitmap(ImageGallery.ApplicationIconLarge, New Size(32, 32))
      Me.musicBeeIcon.ShowBorders = False
      Me.musicBeeIcon.SizeMode = PictureBoxSizeMode.Normal
      Me.musicBeeIcon.TabStop = False

      Me.productLabel.Location = New Point(67, 15)
      Me.productLabel.Text = "MusicBee"

      Me.versionLabel.Location = New Point(67, 32)
      Me.versionLabel.Text = Localisation.GetTranslation("About.msg.Version:", "Version:")
      ' The version box starts at 114, to the right of the "Version:" label at 67, and sits one
      ' pixel above it at y = 31.
      Me.version.Bounds = New Rectangle(114, 31, 100, 17)
      ' The read-only version box uses the input panel's default colour as its disabled colour.
      Me.version.Colors.Disabled = Settings.CurrentTheme.Colors.InputPanel.Default
      Me.version.ReadOnly = True
      Me.version.ShowBorders = False
      Me.version.TabStop = False
      ' Only the last dot-separated part of the product version is removed: "3.1.6512.1234" has
      ' its last dot at index 8, so the text shown is "3.1.6512".
      Dim lastDotIndex As Integer = System.Windows.Forms.Application.ProductVersion.LastIndexOf("."c)
      Me.version.Text = System.Windows.Forms.Application.ProductVersion.Substring(0, lastDotIndex)

      Me.copyrightLabel.Location = New Point(67, 49)
      Me.copyrightLabel.Text = "Copyright © Example Author 2008-2017, All rights reserved."

      ' The credits heading starts further left than the header labels, at the icon's column, and
      ' the credits box starts just below it at y = 93.
      Me.creditsLabel.Location = New Point(17, 75)
      Me.creditsLabel.Text = Localisation.GetTranslation("About.msg.Credits:", "Credits:")

      ' The credits box is eight small-font lines plus 8 pixels. With an 11-pixel font that is
      ' 96.
      Me.credits.Bounds = New Rectangle(14, 93, 372, (Display.SmallFontHeight * 8 + 8))
      Me.credits.Font = Fonts.Small
      ' The credits box is read-only and out of the tab order.
      Me.credits.ReadOnly = True
      Me.credits.Colors.Default = Settings.CurrentTheme.Colors.InputPanel.Default
      Me.credits.Colors.Disabled = Settings.CurrentTheme.Colors.InputPanel.Default
      Me.credits.TabStop = False
      ' The credits text has 27 lines, far more than the eight the box shows, so a vertical scroll
      ' bar is needed to reach the rest.
      Me.credits.ScrollBars = ScrollBars.Vertical
      ' Lines are joined with Environment.NewLine, and MultiLine is turned on below so the breaks
      ' are shown.
      Me.credits.Text = "BASS Audio Library - Alan Reed, http://www.un4seen.com" + Environment.NewLine + _
         "BASS Audio Addons - Daniel Berg, http://www.addons.example" + Environment.NewLine + _
         "BassBox Visualisation Plugins - Paul Turner, http://www.visuals.example" + Environment.NewLine + _
         "Design Concepts for Version 3 - member01" + Environment.NewLine + _
         "Localisation by MusicBee forum members:" + Environment.NewLine + _
         "  Czech (member02 and member03)" + Environment.NewLine + _
         "  Dutch (member04, member05 and member06)" + Environment.NewLine + _
         "  French (member07, member08, member09 and member10)" + Environment.NewLine + _
         "  German (member11, member12, member13, member14, member15 and member16)" + Environment.NewLine + _
         "  Greek (member17)" + Environment.NewLine + _
         "  Japanese (member18 and member19)" + Environment.NewLine + _
         "  Italian (member20, member21 and member22)" + Environment.NewLine + _
         "  Korean (member23)" + Environment.NewLine + _
         "  Polish (member24 and member25)" + Environment.NewLine + _
         "  Portuguese (member26)" + Environment.NewLine + _
         "  Russian (member27)" + Environment.NewLine + _
         "  Simplified Chinese (member28 and member29)" + Environment.NewLine + _
         "  Traditional Chinese (member29)" + Environment.NewLine + _
         "  Spanish (member30, member01, member31 and member32)" + Environment.NewLine + _
         "  Swedish (member33)" + Environment.NewLine + _
         "MP3 Gain - Greg Sutton, http://mp3gain.sourceforge.net/" + Environment.NewLine + _
         "ReplayGain (lib1770 source code) - Martin Hale" + Environment.NewLine + _
         "Skins and icons created by MusicBee forum members:" + Environment.NewLine + _
         "  member34, member35, member36, member37, member38, member39, member40, member01, member41, member42, member43, member04, member44, member45, member15, member46, member47, member48, member49, member06, member50, member51, member52, member53" + Environment.NewLine + _
         "Various Icons - http://www.icons.example/lab/icons/silk/" + Environment.NewLine + _
         "Wiki - member47, http://musicbee.wikia.com/" + Environment.NewLine + _
         "  and Forum ""How To"" Guides - member48"
      Me.credits.MultiLine = True

      ' The button is centred in the 402-wide panel: 164 + 75 / 2 = 201.5, close to the panel's
      ' middle at 201.
      Me.closeButton.Bounds = New Rectangle(164, 242, 75, 21)
      ' The OK button only closes the dialog.
      Me.closeButton.Text = Localisation.GetTranslation("Main.btn.OK", "OK")

      ' All child controls are added to the panel before ScaleToFont, so its scaling covers them
      ' as well.
      Me.mainPanel.Controls.AddRange(New Control() {version, closeButton, copyrightLabel, versionLabel, creditsLabel, credits, musicBeeIcon, productLabel})
      Me.mainPanel.ScaleToFont()
      ' This is set again after ScaleToFont so that the final height is eight small-font lines
      ' plus 8, whatever scaling produced.
      Me.credits.Height = Display.SmallFontHeight * 8 + 8
      ' The form's client area is sized to the scaled panel, and the point SetClientSize returns
      ' becomes the panel's location.
      Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)

      Me.Controls.Add(mainPanel)
      Me.ResumeLayout()

      ' The click handler is attached in code, after the layout is done, and not declared with
      ' Handles.
      AddHandler closeButton.Click, AddressOf closeButton_Click
   End Sub

#End Region

#Region " Button Events "

   ''' <summary>
   ''' Closing the form ends the dialog.
   ''' </summary>
   Private Sub closeButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
      Me.Close()
   End Sub

#End Region

End Class
