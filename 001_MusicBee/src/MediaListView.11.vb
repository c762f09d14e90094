' Declares two helper types inside the list view's nested grid: a callback delegate that takes one
' media file, and a 16-bit enum of row kinds.
Imports MusicBee.Media

Partial Friend Class MediaListView
    Inherits Controls.ListView
    Implements IMediaFileGrid

    Protected Partial Class MediaListViewGrid
        Inherits VirtualListViewGrid

#Region "Enums"

        Private Delegate Sub CountFileDelegate(ByVal file As MediaFile)

        Protected Enum RowType As UShort

            ''' <summary>
            ''' Zero is the default for an unassigned RowType, so a row whose kind was never set
            ''' reads as None.
            ''' </summary>
            None = 0
            Header1 = 1
            Header2 = 2
            SubHeader = 3
            File = 4

        End Enum

#End Region

    End Class

End Class
