<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class AlbumTagDialog
    Inherits ThemedUserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(disposing As Boolean)
        updateChecker.StopWorker()
        StopThreads(True)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private trackGrid As GridControlBase
    Private candidateGrid As GridControlBase
    Private candidatesLabel As TextLabel
    Private trackCountBox As TextBoxControl
    Private searchAlbumBox As TextBoxControl
    Private searchAlbumLabel As TextLabel
    Private searchArtistLabel As TextLabel
    Private searchArtistBox As TextBoxControl
    Private searchButton As MessageButton
    Private cancelButton As MessageButton
    Private okButton As MessageButton
    Private artworkBox As ImageBox
    Private trackToolStrip As ThemedToolStrip
    Private moveUpButton As StatefulToolStripButton
    Private moveDownButton As ImageToolStripButton
    Private trackListLabel As TextLabel
    Private searchParamBox As TextBoxControl
    Private trackLoadingLabel As TextLabel
    Private candidateSearchingLabel As TextLabel
    Private trackErrorLabel As TextLabel
    Private albumCheck As CheckBoxControl2
    Private artworkCheck As CheckBoxControl2
    Private albumBox As TextBoxControl
    Private publisherBox As TextBoxControl
    Private publisherCheck As CheckBoxControl2
    Private albumArtistBox As TextBoxControl
    Private albumArtistCheck As CheckBoxControl2
    Private discCountBox As TextBoxControl
    Private discNoBox As TextBoxControl
    Private discCheck As CheckBoxControl2
    Private yearBox As TextBoxControl
    Private yearCheck As CheckBoxControl2
    Private genreBox As TextBoxControl
    Private genreCheck As CheckBoxControl2
    Private fieldsLabel As TextLabel
    Private candidateErrorLabel As TextLabel
    Private composerBox As TextBoxControl
    Private composerCheck As CheckBoxControl2
    Private fieldErrorProvider As System.Windows.Forms.ErrorProvider
    Private addToLibraryCheck As CheckBoxControl2
    Private artworkAddLabel As TextLabel
    Private artworkLabel As TextLabel
    Private titleBox As TextBoxControl
    Private settingsButton As System.Windows.Forms.ToolStripButton
    Private checkAllCheck As CheckBoxControl2
End Class
