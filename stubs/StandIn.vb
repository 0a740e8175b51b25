' Stand-in, not the real thing: a small HTTP server for the endpoint that IdCheck selects profiles
' through. Introspec and the Profiler with its remote-select plug-in are other programs that
' can't be had here. As Introspec (the default) it answers /ping with its version and takes
' /selectProfile?id=...; as the plug-in (--profiler) it answers /ping with 404 and takes
' /select?id=... It listens on 127.0.0.1 only.
Imports System.Net

Public Class clsStandIn
    Public Const Version As String = "1.1"
    ' Every ID taken, in order.
    Public ReadOnly Selected As New List(Of String)
    Private ReadOnly m_Listener As New HttpListener
    Private ReadOnly m_Profiler As Boolean

    Public Sub New(Port As Integer, Profiler As Boolean)
        m_Profiler = Profiler
        m_Listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", Port))
        m_Listener.Start()
        m_Listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Private Sub Answer(result As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = m_Listener.EndGetContext(result)
        Catch ex As Exception
            Return ' stopped
        End Try
        m_Listener.BeginGetContext(AddressOf Answer, Nothing)

        Dim strPath As String = context.Request.Url.AbsolutePath
        Dim strID As String = context.Request.QueryString("id")
        Dim strAnswer As String = String.Empty
        If strPath = "/ping" AndAlso Not m_Profiler Then
            strAnswer = Version
        ElseIf strPath = If(m_Profiler, "/select", "/selectProfile") AndAlso strID IsNot Nothing Then
            SyncLock Selected
                Selected.Add(strID)
            End SyncLock
            Console.WriteLine("Selected " & strID)
        Else
            context.Response.StatusCode = 404
        End If
        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(strAnswer)
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Public Sub [Stop]()
        m_Listener.Close()
    End Sub

    ' StandIn.exe <port> [--profiler]; Enter stops it.
    Public Shared Sub Main(args As String())
        Dim objStandIn As New clsStandIn(CInt(args(0)), args.Contains("--profiler"))
        Console.WriteLine("Listening on 127.0.0.1:{0} as {1}; Enter stops.", args(0), If(objStandIn.m_Profiler, "the Profiler plug-in", "Introspec"))
        Console.ReadLine()
        objStandIn.Stop()
    End Sub
End Class
