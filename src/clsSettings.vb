Public Class clsSettings
    ' The endpoint that clsJolie and clsProfiler call.
    Public Shared IPAddress As String
    Public Shared PortNum As Integer

    Public Shared Sub LoadSettings()
        IPAddress = GetSetting("IdCheck", "Settings", "IPAddress", "127.0.0.1")
        PortNum = CInt(GetSetting("IdCheck", "Settings", "PortNum", "8000"))
    End Sub

    Public Shared Sub SaveSettings()
        SaveSetting("IdCheck", "Settings", "IPAddress", IPAddress)
        SaveSetting("IdCheck", "Settings", "PortNum", PortNum.ToString)
    End Sub
End Class
