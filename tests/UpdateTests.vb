Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Class UpdateTests
    ' WebClient goes through this HTTP proxy on 127.0.0.1, which answers the request for the
    ' online Versions.txt with VersionsTxt, so the check reaches no other host.
    Private Shared Function CheckAgainst(VersionsTxt As String, ProgName As String, CurrentVersion As String) As String
        ' The listener accepts a single connection, so each CheckAgainst call answers one request.
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim objServer = Task.Run(Sub()
                                     Using objClient = objListener.AcceptTcpClient(), objStream = objClient.GetStream()
                                         Dim objReader As New StreamReader(objStream)
                                         ' Skips the request line and headers until the blank
                                         ' line. At end of stream ReadLine gives Nothing, which VB
                                         ' compares equal to String.Empty, so the loop stops there
                                         ' too. Any URL gets the same answer.
                                         Do While objReader.ReadLine() <> String.Empty
                                         Loop
                                         Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(String.Format(
                                             "HTTP/1.0 200 OK{0}Content-Length: {1}{0}{0}{2}", vbCrLf, VersionsTxt.Length, VersionsTxt))
                                         objStream.Write(bytes, 0, bytes.Length)
                                     End Using
                                 End Sub)
        Dim objOldProxy As IWebProxy = WebRequest.DefaultWebProxy
        ' DefaultWebProxy is process-wide, so it is restored in Finally.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", CType(objListener.LocalEndpoint, IPEndPoint).Port)
        Try
            CheckAgainst = clsUpdate.CheckUpdate(ProgName, CurrentVersion)
            ' Makes sure the server finished writing its answer, and fails after 10 seconds
            ' otherwise.
            Assert.True(objServer.Wait(10000))
        Finally
            WebRequest.DefaultWebProxy = objOldProxy
            objListener.Stop()
        End Try
    End Function

    <Fact>
    Public Sub CheckUpdate_ReturnsOnlyANewerListedVersion()
        Dim strList As String = "Other 9.9.9" & vbLf & "IdCheck 1.10.0" & vbLf
        ' Expects 1.10.0 to count as newer than 1.9.0, which a plain string comparison would not
        ' give.
        Assert.Equal("1.10.0", CheckAgainst(strList, "IdCheck", "1.9.0"))
        ' A listed version equal to or older than the current one gives an empty string.
        Assert.Equal(String.Empty, CheckAgainst(strList, "IdCheck", "1.10.0"))
        Assert.Equal(String.Empty, CheckAgainst(strList, "IdCheck", "1.11.0"))
        ' A program missing from the list also gives an empty string, the same as being up to
        ' date.
        Assert.Equal(String.Empty, CheckAgainst(strList, "Unknown", "1.0.0"))
    End Sub
End Class
