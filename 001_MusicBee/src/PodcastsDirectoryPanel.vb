Imports System.Threading
Imports System.Xml
Imports MusicBee.Media

''' <summary>
''' Searches the podcast directory of the Apple store by name and subscribes to the podcasts
''' chosen from the results.
''' </summary>
Friend NotInheritable Class PodcastsDirectoryPanel
    Inherits Controls.DesignerPanel

    ''' <summary>
    ''' Raised only when Subscribe returns True, passing the subscription the manager then holds for
    ''' that feed url.
    ''' </summary>
    Public Event SubscriptionsChanged(sender As Object, subscription As Subscription)

    Private ReadOnly searchText As New TextBox
    Private ReadOnly searchButton As New Button
    Private ReadOnly results As New ListBox
    Private ReadOnly statusLabel As New Label
    Private ReadOnly subscribeButton As New Button
    Private ReadOnly closeButton As New Button
    ''' <summary>
    ''' Kept index-aligned with results.Items: entry i holds the name shown in row i and its feed
    ''' url, so subscribeButton_Click can use SelectedIndex directly in this list.
    ''' </summary>
    Private ReadOnly feeds As New List(Of KeyValuePair(Of String, Url))
    ''' <summary>
    ''' The most recent search; a new search or Dispose aborts it if it is still running.
    ''' </summary>
    Private searchThread As Thread

    Public Sub New()
        Me.Size = New Size(520, 400)
        Me.searchText.Bounds = New Rectangle(8, 8, 404, 21)
        Me.searchButton.Bounds = New Rectangle(420, 8, 90, 23)
        Me.searchButton.Text = Localisation.GetTranslation("Podd.btn.Search", "Search")
        Me.results.Bounds = New Rectangle(8, 38, 502, 300)
        Me.results.IntegralHeight = False
        Me.statusLabel.Bounds = New Rectangle(8, 346, 300, 20)
        Me.subscribeButton.Bounds = New Rectangle(320, 368, 90, 23)
        Me.subscribeButton.Text = Localisation.GetTranslation("Podd.btn.Subscribe", "Subscribe")
        Me.subscribeButton.Enabled = False
        Me.closeButton.Bounds = New Rectangle(420, 368, 90, 23)
        Me.closeButton.Text = Localisation.CloseValue
        Me.Controls.AddRange(New Control() {Me.searchText, Me.searchButton, Me.results, Me.statusLabel, Me.subscribeButton, Me.closeButton})
        AddHandler Me.searchButton.Click, AddressOf Me.searchButton_Click
        AddHandler Me.subscribeButton.Click, AddressOf Me.subscribeButton_Click
        AddHandler Me.closeButton.Click, Sub() Me.OnPanelClosing(DialogResult.Cancel)
        ' Subscribe is enabled only while a row is selected, which keeps the index lookup in
        ' subscribeButton_Click in range.
        AddHandler Me.results.SelectedIndexChanged, Sub() Me.subscribeButton.Enabled = Me.results.SelectedIndex <> -1
    End Sub

    ''' <summary>
    ''' Enter searches and Escape closes the host window.
    ''' </summary>
    Public Sub CompleteInitialisation(owner As Form)
        owner.AcceptButton = Me.searchButton
        owner.CancelButton = Me.closeButton
        Me.searchText.Focus()
    End Sub

    Private Sub searchButton_Click(sender As Object, e As EventArgs)
        Dim term As String = Me.searchText.Text.Trim()
        ' An empty or all-whitespace term starts no search and leaves the current results in
        ' place.
        If term.Length = 0 Then Return
        ' Only one search runs at a time; aborting the older thread stops its results from landing
        ' after those of the newer search.
        If Me.searchThread IsNot Nothing AndAlso Me.searchThread.IsAlive Then Me.searchThread.Abort()
        Me.statusLabel.Text = Localisation.GetTranslation("Podd.msg.Searching", "searching...")
        ' A background thread does not keep the process alive at exit; the lambda captures the
        ' trimmed term.
        Me.searchThread = New Thread(Sub() ExecuteSearch(term)) With {.IsBackground = True}
        Me.searchThread.Start()
    End Sub

    Private Sub ExecuteSearch(term As String)
        Dim found As List(Of KeyValuePair(Of String, Url))
        Try
            ' Escaping keeps the term from breaking the query string, so "rock & roll" is sent as
            ' "rock%20%26%20roll"; the directory returns at most 50 results.
            found = FindPodcasts(New Net.HttpSession(10000).RequestString("https://itunes.apple.com/search?media=podcast&entity=podcast&limit=50&term=" & Uri.EscapeDataString(term)))
        Catch ex As ThreadAbortException
            ' An aborted search returns quietly and leaves the status text to the search that
            ' replaced it.
            Return
        Catch ex As Exception
            ' The error message replaces the status text, and the previous results stay listed.
            MusicBeeApplication.Invoke(Sub() Me.statusLabel.Text = ex.Message)
            Return
        End Try
        MusicBeeApplication.Invoke(
            Sub()
                ' Both lists are rebuilt on the UI thread from the same found list in the same
                ' order, so row i and feeds(i) still match.
                Me.feeds.Clear()
                Me.feeds.AddRange(found)
                Me.results.Items.Clear()
                For Each feed As KeyValuePair(Of String, Url) In found
                    Me.results.Items.Add(feed.Key)
                Next
                Me.statusLabel.Text = String.Format(Localisation.GetTranslation("Podd.msg.Found", "{0} found"), found.Count)
            End Sub)
    End Sub

    ''' <summary>
    ''' The (name, feed url) of each podcast in the directory's search results; results without a
    ''' feed are left out.
    ''' </summary>
    Friend Shared Function FindPodcasts(json As String) As List(Of KeyValuePair(Of String, Url))
        Dim found As New List(Of KeyValuePair(Of String, Url))
        Dim name As String = Nothing
        ' The parser exposes JSON as XML nodes, with each property read as an element named by its
        ' key.
        Using reader As New JsonParser(json)
            While reader.Read()
                If reader.NodeType <> XmlNodeType.Element Then Continue While
                Select Case reader.Name
                    Case "wrapperType"
                        ' Clearing the name here means a feedUrl is paired only with a
                        ' collectionName read after the latest wrapperType, never with one from an
                        ' earlier result.
                        name = Nothing
                    Case "collectionName"
                        name = reader.ReadString()
                    Case "feedUrl"
                        Dim feedUrl As String = reader.ReadString()
                        ' A result is kept only when it has both a name and a non-empty feed, so
                        ' three results where the second lacks a feedUrl give two entries.
                        If name IsNot Nothing AndAlso Not String.IsNullOrEmpty(feedUrl) Then found.Add(New KeyValuePair(Of String, Url)(name, New Url(feedUrl)))
                End Select
            End While
        End Using
        Return found
    End Function

    Private Sub subscribeButton_Click(sender As Object, e As EventArgs)
        If Me.results.SelectedIndex = -1 Then Return
        Dim feed As KeyValuePair(Of String, Url) = Me.feeds(Me.results.SelectedIndex)
        ' When this returns False, no event is raised and the status names the feed.
        If SubscriptionManager.Subscribe(feed.Value) Then
            Me.statusLabel.Text = String.Format(Localisation.GetTranslation("Podd.msg.Subscribed", "subscribed to {0}"), feed.Key)
            RaiseEvent SubscriptionsChanged(Me, SubscriptionManager.GetSubscription(feed.Value))
        Else
            Me.statusLabel.Text = String.Format(Localisation.GetTranslation("Podd.msg.NotSubscribed", "{0}: already subscribed or no episodes"), feed.Key)
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Aborting here lands in the ThreadAbortException handler, so the search never reaches its
        ' Invoke calls that would update the disposed controls.
        If disposing AndAlso Me.searchThread IsNot Nothing AndAlso Me.searchThread.IsAlive Then Me.searchThread.Abort()
        MyBase.Dispose(disposing)
    End Sub
End Class
