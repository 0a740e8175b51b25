Imports System.Net

Public Class clsProfiler
    Public Shared Sub SelectProfile(ID As String)
        Request("select?id=" & Uri.EscapeDataString(ID))
    End Sub

    ''' <summary>
    ''' GET on the endpoint in the settings. Errors go to the caller.
    ''' </summary>
    Friend Shared Function Request(Path As String) As String
        Using client As New WebClient
            Return client.DownloadString(String.Format("http://{0}:{1}/{2}", clsSettings.IPAddress, clsSettings.PortNum, Path))
        End Using
    End Function
End Class
