Namespace Net

    ''' <summary>
    ''' Opens web links in the system's browser and fetches pictures from the web.
    ''' </summary>
    Friend NotInheritable Class WebClient

        ''' <summary>
        ''' Opens the link with the program the system gives to it. With addWebScheme, a link
        ''' typed by a user or taken from a tag that has no scheme ("www.site.org/page") is
        ''' opened as a web link ("http://www.site.org/page").
        ''' </summary>
        Public Shared Sub OpenLink(ByVal link As Url, Optional ByVal addWebScheme As Boolean = False)
            If link.IsEmpty Then Exit Sub
            Dim location As String = link.Location.Trim()
            If addWebScheme AndAlso location.IndexOf("://", StringComparison.Ordinal) = -1 AndAlso
               Not (location.Length > 1 AndAlso (location.Chars(1) = ":"c OrElse location.Chars(0) = "\"c)) Then
                location = "http://" & location
            End If
            ' Mono's shell execute finds no program for a link on Linux: the desktop's opener opens it.
            If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start(New ProcessStartInfo("xdg-open", """" & location & """") With {.UseShellExecute = False}) : Return
            Process.Start(New ProcessStartInfo(location) With {.UseShellExecute = True})
        End Sub

        ''' <summary>
        ''' As OpenLink, but a link that can't be opened is reported to the user instead of
        ''' raising an error.
        ''' </summary>
        Public Shared Sub OpenLinkWithErrorHandling(ByVal link As Url, Optional ByVal addWebScheme As Boolean = False)
            Try
                OpenLink(link, addWebScheme)
            Catch ex As Exception
                MessageBox.Show(Localisation.GetTranslation("Main.msg.CnoTl", "Could not open the link") & ": " & link.Location & Environment.NewLine & ex.Message,
                                Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        ''' <summary>
        ''' The picture at the web address, or no data when it can't be fetched.
        ''' </summary>
        Public Shared Function GetImageData(ByVal url As Url) As BufferedData
            Return Media.DownloadManager.DownloadData(url)
        End Function

    End Class

End Namespace
