Namespace Media
Partial Class WebServices

    Partial Public Class MetadataQuery

    End Class

End Class
End Namespace
