' Holds the data passed with CD drive events: which drive and what kind of media status change
' occurred, or how far a copy has progressed, plus a writable Cancel flag that starts as False.
Namespace Media

#Region "Events Arguments"
    Class CdMediaStatusChangeEventArgs
        Public CdDrive As CdStorage
        Public Type As CdMediaStatusChangeType
        Sub New(ByVal drive As CdStorage, ByVal changeType As CdMediaStatusChangeType)
            Me.CdDrive = drive
            Me.Type = changeType
        End Sub
    End Class

    Class CdCopyProgressChangeEventArgs
        Public PercentComplete As Integer
        Public Cancel As Boolean = False
    End Class
#End Region
End Namespace
