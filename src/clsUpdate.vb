' Returns the newest published version of a program when a remote list shows one newer than the
' running version, or an empty string otherwise. Each CheckUpdate overload reduces its input to a
' name and a major.minor.build string and ends in the first one. That one fills the shared dict
' through BuildDictionary and then compares versions with NewExists.
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Reflection

Public Class clsUpdate
    Shared dict As Dictionary(Of String, String)
    Const VersionFile = "http://updates.example/Versions.txt"


    Public Shared Function CheckUpdate(ProgName As String, CurrentVersion As String) As String
        Try
            If Not NetworkInterface.GetIsNetworkAvailable Then Return String.Empty
            If Not BuildDictionary() Then Return String.Empty
            If Not dict.ContainsKey(ProgName) Then Return String.Empty
            ' An identical string means no update; otherwise NewExists still rejects a listed
            ' version that is older.
            If dict(ProgName) = CurrentVersion Then Return String.Empty

            Dim result As String = dict(ProgName)
            If Not NewExists(ProgName, CurrentVersion) Then Return String.Empty

            Return result
        Catch ex As Exception
            clsError.ShowError(ex)
            Return String.Empty
        End Try
    End Function

    Public Shared Function CheckUpdate(assembly As Assembly) As String
        Dim arr() = assembly.FullName.Split(CChar(","))
        Dim strProg As String = arr(0)
        Dim sVer() = arr(1).Split(CChar("="))(1).Split(CChar("."))
        Dim strVer As String = String.Join(".", {sVer(0), sVer(1), sVer(2)})

        Return CheckUpdate(strProg, strVer)
    End Function

    Public Shared Function CheckUpdate() As String
        With My.Application.Info.Version
            Dim strVer As String = String.Format("{0}.{1}.{2}", .Major, .Minor, .Build)
            Return CheckUpdate(My.Application.Info.ProductName, strVer)
        End With

    End Function

    ''' <summary>
    ''' Build the dictionary from versions.txt. The dictionary contains entries of exe,version where version is in the format nn.nn.nn
    ''' </summary>
    Private Shared Function BuildDictionary() As Boolean
        Dim result As Boolean = False
        Try
            dict = New Dictionary(Of String, String)
            Dim client As New WebClient
            Dim stream As Stream
            Dim arr As String()

            Try
                client.Headers.Add("User-Agent: Other")
                stream = client.OpenRead(VersionFile)
            Catch ex As Exception
                ' An unreachable list counts as no update, without showing an error.
                Return False
            End Try

            ' Closing the reader closes the stream and its connection, even when Add throws.
            Using reader As New StreamReader(stream)
                While reader.Peek >= 0
                    ' Split() breaks on whitespace, and only lines with exactly two fields, name
                    ' and version, are kept; a repeated name makes Add throw, which ends the read
                    ' with whatever was added before.
                    arr = reader.ReadLine.Split()
                    If arr.Count = 2 Then
                        dict.Add(arr(0), arr(1))
                        result = True
                    End If

                End While
            End Using

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return result
    End Function

    Private Shared Function NewExists(ProgName As String, CurrentVersion As String) As Boolean
        Try
            Dim sA() As String = CurrentVersion.Split(".")
            Dim sB() As String = dict(ProgName).Split(".")

            ' Parts compare as numbers from major down, so current 1.9.0 against listed 1.10.0
            ' returns True at the minor part; equal versions fall through to False.
            If CInt(sA(0)) > CInt(sB(0)) Then Return False
            If CInt(sA(0)) < CInt(sB(0)) Then Return True

            If CInt(sA(1)) > CInt(sB(1)) Then Return False
            If CInt(sA(1)) < CInt(sB(1)) Then Return True

            If CInt(sA(2)) > CInt(sB(2)) Then Return False
            If CInt(sA(2)) < CInt(sB(2)) Then Return True

        Catch ex As Exception
            ' A version with fewer than three parts or a non-numeric part lands here and counts as
            ' no update.
            clsError.ShowError(ex)
        End Try

        Return False
    End Function

End Class
