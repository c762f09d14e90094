Partial Class GenreMappingEditor

#Region " Controls "

   Private ReadOnly mainPanel As New Controls.Panel
   Private ReadOnly errorsPanel As New Controls.TextBox
   Private ReadOnly sortByGenreCategory As New Controls.RadioButton
   Private ReadOnly sortByGenre As New Controls.RadioButton
   Private ReadOnly infoLabel As New Controls.Label
   Private ReadOnly mappingPanel As New Controls.TextBox
   Private ReadOnly sortByLabel As New Controls.Label
   Private ReadOnly actionButton As New Controls.Button
   Private ReadOnly closeButton As New Controls.Button

#End Region

End Class
