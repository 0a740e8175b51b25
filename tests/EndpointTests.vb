Imports System.Net
Imports System.Net.Sockets
Imports StandIn

' clsSettings is shared by all these tests, so none of them run side by side.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class EndpointTests
    ''' <summary>
    ''' Port 0 makes the OS choose a free port, which is released at once so the HttpListener can
    ''' bind it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        FreePort = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objListener.Stop()
    End Function

    Private Shared Function StartStandIn(Profiler As Boolean) As clsStandIn
        ' Points the shared settings at the listener, so clsJolie and clsProfiler calls in the
        ' test reach it.
        clsSettings.IPAddress = "127.0.0.1"
        clsSettings.PortNum = FreePort()
        Return New clsStandIn(clsSettings.PortNum, Profiler)
    End Function

    <Fact>
    Public Sub Settings_AreKeptAcrossRuns()
        clsSettings.LoadSettings()
        ' Keeps the user's stored values so Finally can write them back.
        Dim strOldIP = clsSettings.IPAddress, intOldPort = clsSettings.PortNum
        Try
            ' Saving first makes sure the section exists, since DeleteSetting throws on a missing
            ' one.
            clsSettings.SaveSettings()
            ' Removes the whole IdCheck section, so the next LoadSettings returns the defaults.
            DeleteSetting("IdCheck")
            clsSettings.LoadSettings()
            Assert.Equal("127.0.0.1", clsSettings.IPAddress)
            Assert.Equal(8000, clsSettings.PortNum)

            clsSettings.IPAddress = "10.1.2.3"
            clsSettings.PortNum = 8123
            clsSettings.SaveSettings()
            ' Changed in memory only, so the next asserts prove LoadSettings read back the saved
            ' values.
            clsSettings.IPAddress = "127.0.0.2"
            clsSettings.PortNum = 1
            clsSettings.LoadSettings()
            Assert.Equal("10.1.2.3", clsSettings.IPAddress)
            Assert.Equal(8123, clsSettings.PortNum)
        Finally
            clsSettings.IPAddress = strOldIP
            clsSettings.PortNum = intOldPort
            clsSettings.SaveSettings()
        End Try
    End Sub

    <Fact>
    Public Sub Introspec_AnswersPingAndTakesProfiles()
        Dim objStandIn = StartStandIn(False)
        Try
            Assert.Equal(New Version(clsStandIn.Version), clsJolie.Ping())
            clsJolie.SelectProfile("I0123456789ABCDEF.4")
            ' A space, an ampersand, a second id=, a plus, a slash and a percent sign show that
            ' Uri.EscapeDataString keeps the ID as one query value that arrives unchanged.
            clsJolie.SelectProfile("V12 34&id=x+y/%.5")
            Assert.Equal({"I0123456789ABCDEF.4", "V12 34&id=x+y/%.5"}, objStandIn.Selected)
        Finally
            objStandIn.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ProfilerPlugIn_FailsPingAndTakesProfile()
        Dim objStandIn = StartStandIn(True)
        Try
            ' The 404 from /ping surfaces in WebClient as a WebException, which Ping turns into
            ' 0.0. Selecting still goes through /select.
            Assert.Equal(New Version(0, 0), clsJolie.Ping())
            clsProfiler.SelectProfile("012345678905.17")
            Assert.Equal({"012345678905.17"}, objStandIn.Selected)
        Finally
            objStandIn.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Ping_NothingListeningGivesZero()
        clsSettings.IPAddress = "127.0.0.1"
        clsSettings.PortNum = FreePort()
        Assert.Equal(New Version(0, 0), clsJolie.Ping())
        ' The connection is refused: Ping swallows the error, while SelectProfile passes it to the
        ' caller.
        Assert.ThrowsAny(Of WebException)(Sub() clsProfiler.SelectProfile("X"))
    End Sub
End Class
