<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial NotInheritable Class PodcastBrowserForm
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If _cacheThread IsNot Nothing AndAlso _cacheThread.IsAlive Then _cacheThread.Abort()

            StopSearch()

            If _thumbnailThread IsNot Nothing AndAlso _thumbnailThread.IsAlive Then
                _thumbnailThread.Abort()
                _thumbnailThread = Nothing
            End If
            _thumbnailSignal.Dispose()

            ClearResults()

            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private SubscribeButton As MessageButton
    Private CloseButton As MessageButton
    Private SearchTextBox As TextBoxControl
    Private DetailsPanel As ScrollHost
    Private SearchButton As MessageButton
    Private HintLabel As TextLabel
    Private StatusLabel As TextLabel
    Private ResultsGrid As GridControlBase
    Private CategoryGrid As GridControlBase
    Private SortButton As MessageButton
    Private SourceComboBox As ComboBoxControl
    Private TipProvider As ToolTip
    Private components As System.ComponentModel.IContainer
End Class
