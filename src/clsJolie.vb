Public Class clsJolie
    ''' <summary>
    ''' Introspec answers /ping with its version. Nothing listening, an HTTP error or an answer
    ''' that is not a version all give 0.0, quietly: this is only a check at startup.
    ''' </summary>
    Public Shared Function Ping() As Version
        Try
            Return New Version(clsProfiler.Request("ping"))
        Catch ex As Exception
            Return New Version(0, 0)
        End Try
    End Function

    Public Shared Sub SelectProfile(ID As String)
        clsProfiler.Request("selectProfile?id=" & Uri.EscapeDataString(ID))
    End Sub
End Class
