' Holds shared proxy settings and reports whether any network interface is currently up.
Imports System.Net
Imports System.Net.NetworkInformation

Friend NotInheritable Class NetworkState
    Public Shared UseProxy As Boolean
    Public Shared Proxy As WebProxy

    Public Shared Function IsNetworkAvailable() As Boolean
        Return NetworkInterface.GetIsNetworkAvailable()
    End Function
End Class
