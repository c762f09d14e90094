''' <summary>
''' Rating submenu whose ten star images are drawn once for the whole class: image i shows (i + 1) /
''' 2 stars, with a half-width clipped icon for half values. The constructor picks the selected-file
''' or now-playing commands and adds Love, Ban, a separator, No stars, ten star steps and Not Rated
''' in that fixed order. UpdateCheckedForTracks relies on that order: it reads the tag code from
''' item 3's Tag, checks Love or Ban only when every file agrees, and checks item rating \ 10 + 3.
''' So 70 checks 3.5 stars, or 3 stars with half ratings off. Differing ratings check nothing, and
''' unparsable or out-of-range values check Not Rated.
''' </summary>
Friend NotInheritable Class RatingMenuItem
    Inherits ScreenAwareMenuItem

    Private Shared ReadOnly _starImages(9) As Bitmap
    Shared Sub New()

        For index As Integer = 0 To 9
            Dim n As Double = (index + 1) / 2
            Dim bmp As New Bitmap(DisplayScale.ScaleTable(94), DisplayScale.BaseUnit, Imaging.PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(bmp)
                Dim x As Integer = 0
                For i As Integer = 1 To CInt(Math.Truncate(n))
                    g.DrawImage(IconResources.amuz, New Rectangle(x, 0, DisplayScale.BaseUnit, DisplayScale.BaseUnit))
                    x += DisplayScale.ScaleTable(19)
                Next
                If n > Math.Truncate(n) Then
                    g.DrawImageUnscaledAndClipped(IconResources.amuz, New Rectangle(x, 0, DisplayScale.BaseUnit \ 2, DisplayScale.BaseUnit))
                End If
            End Using
            ImageLoader.ezz(bmp, BarImageRenderer.Shell.PenPalette.yab)
            _starImages(index) = bmp
        Next
    End Sub
    Public Sub New(
                  forSelectedFiles As Boolean,
                  Optional tagCode As Media.TagCode = Media.TagCode.Rating)
        Dim r As ApplicationCommand()
        Dim lc As ApplicationCommand
        Dim bc As ApplicationCommand
        If forSelectedFiles Then
            r = New ApplicationCommand() _
            {
                ApplicationCommand.RatingSelectedFiles0,
                ApplicationCommand.RatingSelectedFiles05,
                ApplicationCommand.RatingSelectedFiles1,
                ApplicationCommand.RatingSelectedFiles15,
                ApplicationCommand.RatingSelectedFiles2,
                ApplicationCommand.RatingSelectedFiles25,
                ApplicationCommand.RatingSelectedFiles3,
                ApplicationCommand.RatingSelectedFiles35,
                ApplicationCommand.RatingSelectedFiles4,
                ApplicationCommand.RatingSelectedFiles45,
                ApplicationCommand.RatingSelectedFiles5,
                ApplicationCommand.RatingSelectedFilesNone
            }
            lc = ApplicationCommand.RatingSelectedFilesToggleLove
            bc = ApplicationCommand.RatingSelectedFilesToggleBan
        Else
            r = New ApplicationCommand() _
            {
                ApplicationCommand.RatingNowPlaying0,
                ApplicationCommand.RatingNowPlaying05,
                ApplicationCommand.RatingNowPlaying1,
                ApplicationCommand.RatingNowPlaying15,
                ApplicationCommand.RatingNowPlaying2,
                ApplicationCommand.RatingNowPlaying25,
                ApplicationCommand.RatingNowPlaying3,
                ApplicationCommand.RatingNowPlaying35,
                ApplicationCommand.RatingNowPlaying4,
                ApplicationCommand.RatingNowPlaying45,
                ApplicationCommand.RatingNowPlaying5,
                ApplicationCommand.RatingNowPlayingNone
            }
            lc = ApplicationCommand.RatingNowPlayingToggleLove
            bc = ApplicationCommand.RatingNowPlayingToggleBan

        End If

        If tagCode = Media.TagCode.RatingAlbum Then
            Me.Text = Localiser.GetText("Main.menu.RaAl", "Rating Album")
        Else
            Me.Text = Localiser.GetText("Main.menu.Rating", "Rating")
        End If

        Dim w As Size = DisplayScale.ScaleSize(228, 20)
        Dim l = New CommandMenuItem(Localiser.GetText("Main.menu.Love", "Love"), lc, False, Nothing)
        l.AutoSize = False
        l.Image = IconResources.amsu
        l.Size = w

        Dim b As New CommandMenuItem(Localiser.GetText("Main.menu.Ban", "Ban"), bc, False, Nothing)
        b.AutoSize = False
        b.Image = IconResources.amsy
        b.Size = w

        If tagCode = Media.TagCode.RatingAlbum Then
            l.Enabled = False
            b.Enabled = False
        End If

        Dim n As New CommandMenuItem(Localiser.GetText("Main.menu.Nost", "No stars"), r(0), False, tagCode)
        n.AutoSize = False
        n.Image = IconResources.amux
        n.Size = l.Size

        Dim s = n

        Dim v(9) As ScreenAwareMenuItem
        For o As Integer = 0 To 9
            Dim t = New CommandMenuItem(Localiser.GetText("Main.menu." & (o + 1) \ 2 & (If(o Mod 2 = 1, "st", ".st")), ((o + 1) / 2).ToString(If(o Mod 2 = 1, "0", "0.0")) & " stars"), r(o + 1), False, tagCode)
            t.AutoSize = False
            t.Image = _starImages(o)
            t.ImageScaling = ToolStripItemImageScaling.None
            t.Size = w
            t.Visible =
              o Mod 2 <> 0 OrElse
              (Not TagSettings.TagWriteSettings.DisableHalfRatings)
            v(o) = t
        Next

        Dim u As New CommandMenuItem(Localiser.GetText("Main.menu.NoRa", "Not Rated"), r(11), False, tagCode)
        u.AutoSize = False
        u.Size = w

        Me.DropDownItems.AddRange(New ToolStripItem() {l, b, New ToolStripSeparator(), s})
        Me.DropDownItems.AddRange(v)
        Me.DropDownItems.Add(u)

    End Sub
    Public Sub UpdateCheckedForTrack(
               file As MediaFile)
        Me.UpdateCheckedForTracks(New MediaFile() {file})
    End Sub
    Public Sub UpdateCheckedForTracks(
                   files As IList(Of MediaFile))
        If files.Count > 0 Then
            Dim rating As Integer
            Dim c = Me.DropDownItems
            Dim tagCode As Media.TagCode = DirectCast(
                                                  DirectCast(c(3), ScreenAwareMenuItem).Tag,
                                                  Media.TagCode)
            If tagCode = Media.TagCode.Rating Then
                rating = files(0).aega()
            Else
                If Not Integer.TryParse(files(0).GetTagValue(tagCode), rating) Then
                    rating = -1
                End If
            End If

            Dim allLoved As Boolean = True
            Dim allBanned As Boolean = True
            For Each file In files
                If file.GetTagValue(Media.TagCode.RatingLoveBan) <> "L" Then allLoved = False
                If file.GetTagValue(Media.TagCode.RatingLoveBan) <> "B" Then allBanned = False

                Dim fileRating As Integer
                If tagCode = Media.TagCode.Rating Then
                    fileRating = file.aega()
                Else
                    If Not Integer.TryParse(file.GetTagValue(tagCode), fileRating) Then
                        fileRating = -1
                    End If
                End If
                If fileRating <> rating Then
                    rating = Integer.MinValue
                End If
            Next

            DirectCast(c(0), ScreenAwareMenuItem).Checked = allLoved
            DirectCast(c(1), ScreenAwareMenuItem).Checked = allBanned

            For index As Integer = 3 To c.Count - 1
                DirectCast(c(index), ScreenAwareMenuItem).Checked = False
            Next

            Select Case rating
                Case 0 To 100
                    If TagSettings.TagWriteSettings.DisableHalfRatings Then
                        rating = (rating \ 20) * 20
                    End If
                    DirectCast(c(rating \ 10 + 3), ScreenAwareMenuItem).Checked = True
                Case Integer.MinValue
                Case Else
                    DirectCast(c(c.Count - 1), ScreenAwareMenuItem).Checked = True
            End Select

        End If
    End Sub
End Class
