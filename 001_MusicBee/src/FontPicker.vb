''' <summary>
''' A button that shows its font as "Family, Npt" and opens a font dialog when clicked or activated.
''' Configure supplies the change callback, the fallback font and whether all four styles are
''' required. Assigning Nothing to Font falls back to that default font. GetChangedFont reports the
''' font only when it differs from the default.
''' </summary>
Friend NotInheritable Class FontPicker
    Inherits AttachedButton
    Private _fontChanged As MethodInvoker
    Private _defaultFont As Font
    Private _requireAllStyles As Boolean = False

    Public Sub New()
        MyBase.New()
        Me._themeSet = BarImageRenderer.Shell.Palettes.Link
    End Sub

    ''' <summary>
    ''' This must run before Font is ever set to Nothing, because the setter replaces Nothing with
    ''' _defaultFont.
    ''' </summary>
    Public Sub Configure(fontChanged As MethodInvoker, defaultFont As Font, requireAllStyles As Boolean)
        Me._fontChanged = fontChanged
        Me._defaultFont = defaultFont
        Me._requireAllStyles = requireAllStyles
        Me.AddActivated(New EventHandler(
            Sub(sender As Object, e As EventArgs)
                Me.ShowFontDialog()
            End Sub))
        Me.InnerPadding = New Padding(2, 0, DisplayScale.BaseUnit + DisplayScale.ScaleTable(4), 0)
    End Sub

    Public Overrides Property Font As Font
        Get
            Return MyBase.Font
        End Get
        Set(value As Font)
            If value Is Nothing Then value = Me._defaultFont
            MyBase.Font = value
            ' Larger fonts move the text up. Sizes up to 11pt get no offset, up to 12pt one scaled
            ' unit, and anything larger two. For example, a 12pt font gets -ScaleTable(1).
            If value.SizeInPoints <= 11 Then
                Me.TextOffsetY = 0
            ElseIf value.SizeInPoints <= 12 Then
                Me.TextOffsetY = -DisplayScale.ScaleTable(1)
            Else
                Me.TextOffsetY = -DisplayScale.ScaleTable(2)
            End If

            Me.Text = value.FontFamily.Name & ", " & CStr(value.SizeInPoints) & "pt"
        End Set
    End Property

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        Me.ShowFontDialog()
    End Sub

    Public Sub ShowFontDialog()
        Using dialog As New FontDialog()
            dialog.FontMustExist = True
            dialog.AllowVerticalFonts = False
            dialog.Font = Me.Font

            ' The loop reopens the dialog after a rejected font or an exception. It exits on
            ' Cancel or once a font has been accepted.
            While True
                Try
                    If dialog.ShowDialog(Me) = DialogResult.OK Then
                        ' Missing style names are collected with leading commas, and Substring(1)
                        ' drops the first comma. For example, missing Bold and Italic gives
                        ' ",Bold,Italic", which is shown as "Bold,Italic".
                        If Me._requireAllStyles Then
                            Dim missingStyles As String = ""
                            If Not dialog.Font.FontFamily.IsStyleAvailable(FontStyle.Regular) Then
                                missingStyles &= ",Regular"
                            End If

                            If Not dialog.Font.FontFamily.IsStyleAvailable(FontStyle.Bold) Then
                                missingStyles &= ",Bold"
                            End If

                            If Not dialog.Font.FontFamily.IsStyleAvailable(FontStyle.Underline) Then
                                missingStyles &= ",Underline"
                            End If

                            If Not dialog.Font.FontFamily.IsStyleAvailable(FontStyle.Italic) Then
                                missingStyles &= ",Italic"
                            End If

                            If missingStyles.Length > 0 Then
                                MessageDialog.ShowError(dialog.Font.Name & " does not support the following required styles:  " & missingStyles.Substring(1))
                                Continue While
                            End If
                        End If

                        ' Assigning the font through the property updates the text offset and
                        ' caption before the callback runs.
                        Me.Font = dialog.Font
                        If Me._fontChanged IsNot Nothing Then
                            Me._fontChanged.Invoke()
                        End If
                    End If

                    Exit While
                Catch ex As Exception
                    ErrorLog.LogWithTimestamp(ex.Message)
                    MessageDialog.ShowError("The selected font is not a valid font for MusicBee (the selected font needs to be a TrueType font)")
                End Try
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Nothing means the current font equals the default, so callers have no override to store.
    ''' </summary>
    Public Function GetChangedFont() As Font
        If Not Fonts.AreFontsEqual(Me.Font, Me._defaultFont) Then
            Return Me.Font
        End If

        Return Nothing
    End Function
End Class
