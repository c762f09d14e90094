Imports System.IO
Imports MusicBee.Media
Imports Xunit

''' <summary>
''' The devices part through the player's own classes: a playlist synchronised to a device that is
''' a folder (MassStorage) copies its files there, and a second synchronisation leaves the copies
''' already on the device alone.
''' </summary>
Public Class DevicesTests

    Private Shared ReadOnly root As String = Path.Combine(Path.GetTempPath(), "DevicesTests")

    Private Shared Function NewFolder(ByVal name As String) As String
        Dim folder As String = Path.Combine(root, name)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Writes a tenth of a second of silent 8-bit mono PCM WAV.</summary>
    Private Shared Function WriteWav(ByVal folder As String, ByVal name As String) As String
        Const samples As Integer = 800
        Dim filePath As String = Path.Combine(folder, name & ".wav")
        Using writer As New BinaryWriter(IO.File.Create(filePath))
            writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            writer.Write(36 + samples)
            writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            writer.Write(CShort(1))
            writer.Write(CShort(1))
            writer.Write(8000)
            writer.Write(8000)
            writer.Write(CShort(1))
            writer.Write(CShort(8))
            writer.Write(Text.Encoding.ASCII.GetBytes("data"))
            writer.Write(samples)
            writer.Write(Enumerable.Repeat(CByte(128), samples).ToArray())
        End Using
        Return filePath
    End Function

    ''' <summary>A folder device and a playlist of two songs kept elsewhere.</summary>
    Private Shared Function NewDeviceAndPlaylist(ByRef deviceFolder As String) As KeyValuePair(Of Storage, PlaylistInfo)
        Dim sourceFolder As String = NewFolder("source")
        deviceFolder = NewFolder("device")
        Dim device As New MassStorage(Nothing)
        device.RootFolderPath = New FolderLocation(deviceFolder)
        Dim playlist As New StaticPlaylist("Mix")
        playlist.AddFiles(New List(Of MediaFile) From {New MediaFile(New Url(WriteWav(sourceFolder, "one"))), New MediaFile(New Url(WriteWav(sourceFolder, "two")))})
        Return New KeyValuePair(Of Storage, PlaylistInfo)(device, playlist)
    End Function

    <Fact>
    Public Sub APlaylistSynchronisedToAFolderDeviceCopiesItsFilesThere()
        Dim deviceFolder As String = Nothing
        Dim setup As KeyValuePair(Of Storage, PlaylistInfo) = NewDeviceAndPlaylist(deviceFolder)

        setup.Key.Synchronise(setup.Value, Nothing)

        Assert.True(IO.File.Exists(Path.Combine(deviceFolder, "one.wav")))
        Assert.True(IO.File.Exists(Path.Combine(deviceFolder, "two.wav")))
        Assert.Equal(IO.File.ReadAllBytes(Path.Combine(root, "source", "one.wav")), IO.File.ReadAllBytes(Path.Combine(deviceFolder, "one.wav")))
        Assert.Equal(2, setup.Key.SyncProgressFileCount)
    End Sub

    <Fact>
    Public Sub FilesAlreadyOnTheDeviceAreNotCopiedAgain()
        Dim deviceFolder As String = Nothing
        Dim setup As KeyValuePair(Of Storage, PlaylistInfo) = NewDeviceAndPlaylist(deviceFolder)
        IO.File.WriteAllText(Path.Combine(deviceFolder, "one.wav"), "kept")

        setup.Key.Synchronise(setup.Value, Nothing)

        Assert.Equal("kept", IO.File.ReadAllText(Path.Combine(deviceFolder, "one.wav")))
        Assert.True(IO.File.Exists(Path.Combine(deviceFolder, "two.wav")))
        Assert.Equal(1, setup.Key.SyncProgressFileTotal)
    End Sub

    ''' <summary>
    ''' Podcast subscriptions exported as OPML (SubscriptionFileHelper.ExportOpml) import back as
    ''' feeds; a feed address ending in "?format=pcast" loses that ending.
    ''' </summary>
    <Fact>
    Public Sub SubscriptionsSavedAsOpmlReadBackAsFeeds()
        Dim opmlFile As String = Path.Combine(NewFolder("opml"), "podcasts.xml")
        Dim feed As New Subscription With {.Name = "News & Views", .Url = New Url("http://feeds.example/news?format=pcast")}

        OpmlOutline.SaveOpml(New List(Of Subscription) From {feed}, New Url(opmlFile))
        Dim outline As OpmlOutline = Nothing

        Assert.True(OpmlOutline.ParseOpml(IO.File.ReadAllText(opmlFile), True, outline))
        Assert.Equal("News & Views", outline.Feeds.Single().Key)
        Assert.Equal("http://feeds.example/news", outline.Feeds.Single().Value.Location)
    End Sub

End Class
