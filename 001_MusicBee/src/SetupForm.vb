' Settings page that hosts a RipSettingsForm panel and forwards the ActionHost operations to it:
' applying changes, checking for changes and setting the dirty flag. When the panel asks for a
' refresh, the page raises its own ContentChanged handlers with itself as the sender. Handlers are
' added and removed without locks.
Imports System.ComponentModel
Imports System.Threading

Partial Friend NotInheritable Class SetupForm
    Inherits ActionHost

    Private _contentChanged As EventHandler
    Private ReadOnly _settingsPanel As RipSettingsForm

    Public Sub New()
        Me._settingsPanel = New RipSettingsForm()
        Me.InitializeComponent()
        Localiser.ApplyTranslations("Sys", Me.Controls)
        Me.HeaderLabel._themeSet.Foreground = BarImageRenderer.Shell.Palettes.Heading
        Me.HeaderLabel.Font = Fonts.BoldFont
        Me.ResizeAndTheme()
        ' The panel is placed at a scaled offset and themed and laid out before it is added to
        ' Controls.
        Me._settingsPanel.Location = DisplayScale.ScaleOffset(New Point(29, 27))
        Me._settingsPanel.ResizeAndTheme()
        Me._settingsPanel.PositionControls()
        Me._settingsPanel.TabStop = True
        Me.Controls.Add(Me._settingsPanel)
        Me._settingsPanel.AddRefreshRequested(New EventHandler(AddressOf Me.OnSettingsRefreshRequested))
    End Sub

#Region "Functions"
    ''' <summary>
    ''' Combines the handler into a snapshot of the delegate. CompareExchange stores the result only
    ''' if the field still holds that snapshot, and otherwise the loop retries with the newer value.
    ''' Concurrent adds are therefore never lost.
    ''' </summary>
    Public Sub AddContentChanged(handler As EventHandler)
        Dim current As EventHandler = Me._contentChanged
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = CType([Delegate].Combine(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(Me._contentChanged, combined, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Works the same way as the add path. Removing a handler that was never added leaves the list
    ''' unchanged.
    ''' </summary>
    Public Sub RemoveContentChanged(handler As EventHandler)
        Dim current As EventHandler = Me._contentChanged
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = CType([Delegate].Remove(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(Of EventHandler)(Me._contentChanged, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Public Overrides Sub Execute()
        Me._settingsPanel.ApplyChanges()
    End Sub

    Public Overrides Function HasChanges() As Boolean
        Return Me._settingsPanel.HasChanges()
    End Function

    Public Overrides Sub SetDirty(value As Boolean)
        Me._settingsPanel.SetDirty(value)
    End Sub

    Private Sub OnSettingsRefreshRequested(sender As Object, e As EventArgs)
        ' The delegate is copied to a local first, so a concurrent removal cannot set the field to
        ' Nothing between the check and the invoke.
        Dim handler As EventHandler = Me._contentChanged
        If handler IsNot Nothing Then
            handler.Invoke(Me, e)
        End If
    End Sub
#End Region

End Class
