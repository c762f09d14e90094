Partial Class HelpAboutDialog

#Region " Window Controls "

   Private ReadOnly productLabel As New Controls.Label
   Private ReadOnly musicBeeIcon As New Controls.PictureBox
   Private ReadOnly mainPanel As New Controls.Panel
   Private ReadOnly version As New Controls.TextBox
   Private ReadOnly creditsLabel As New Controls.Label
   Private ReadOnly credits As New Controls.TextBox
   Private ReadOnly closeButton As New Controls.Button
   Private ReadOnly copyrightLabel As New Controls.Label
   Private ReadOnly versionLabel As New Controls.Label

#End Region

End Class
