Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports IdCheck.ProfilerData

Public Class ProfilerDataTests
    ''' <summary>
    ''' Three DVDs: two Owned DiscID profiles, one with an empty side-B element and one with both
    ''' sides set, and a Wish List barcode profile with an empty CollectionNumber and no discs.
    ''' </summary>
    Private Const cExport As String =
        "<Collection>" &
        "<DVD><ID>I0123456789ABCDEF.4</ID><ID_Base>I0123456789ABCDEF</ID_Base><ID_Type>DiscID</ID_Type>" &
        "<CollectionNumber>12</CollectionNumber><CollectionType>Owned</CollectionType><Title>Matching</Title>" &
        "<Discs><Disc><DiscIDSideA>0123456789ABCDEF</DiscIDSideA><DiscIDSideB/></Disc></Discs></DVD>" &
        "<DVD><ID>VFEDCBA9876543210.4</ID><ID_Base>IFEDCBA9876543210</ID_Base><ID_Type>DiscID</ID_Type>" &
        "<CollectionNumber>7</CollectionNumber><CollectionType>Owned</CollectionType><Title>Two sides</Title>" &
        "<Discs><Disc><DiscIDSideA>1111111111111111</DiscIDSideA><DiscIDSideB>2222222222222222</DiscIDSideB></Disc></Discs></DVD>" &
        "<DVD><ID>012345678905.17</ID><ID_Base>012345678905</ID_Base><ID_Type>UPCEAN</ID_Type>" &
        "<CollectionNumber></CollectionNumber><CollectionType>Wish List</CollectionType><Title>Barcode</Title>" &
        "<Discs/></DVD>" &
        "</Collection>"

    ' Runs ProData.Load as MainWindow does; events are raised in order on the worker's thread.
    Private Shared Function LoadExport(Xml As String, CollectionType As String, Progress As List(Of Integer), ByRef Cancelled As Boolean) As ProData
        ' Load takes a file path, so the XML goes through a temporary file.
        Dim strFile As String = Path.GetTempFileName()
        File.WriteAllText(strFile, Xml)
        Dim objData As New ProData
        Dim objDone As New ManualResetEventSlim
        ' A separate local is needed because a ByRef parameter cannot be used inside a lambda.
        Dim blnCancelled As Boolean
        ' Under InlineContext this handler runs on the worker thread before RunWorkerCompleted, so
        ' Progress is complete once objDone is set.
        AddHandler objData.ProgressChanged, Sub(s, e) Progress.Add(e.ProgressPercentage)
        AddHandler objData.RunWorkerCompleted, Sub(s As Object, e As RunWorkerCompletedEventArgs)
                                                   blnCancelled = e.Cancelled
                                                   objDone.Set()
                                               End Sub
        ' RunWorkerAsync captures the current SynchronizationContext, so InlineContext only needs
        ' to be current around Load and can be restored right after.
        Dim objOld As SynchronizationContext = SynchronizationContext.Current
        SynchronizationContext.SetSynchronizationContext(New InlineContext)
        Try
            objData.Load(strFile, CollectionType)
        Finally
            SynchronizationContext.SetSynchronizationContext(objOld)
        End Try
        ' Fails the test after 10 seconds instead of hanging if the worker never completes.
        Assert.True(objDone.Wait(10000))
        ' Deleted only after completion, because the worker reads the file.
        File.Delete(strFile)
        Cancelled = blnCancelled
        Return objData
    End Function

    Private Class InlineContext
        Inherits SynchronizationContext
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            ' Runs the callback at once on the posting thread instead of queueing it to a UI
            ' thread.
            d(state)
        End Sub
    End Class

    <Fact>
    Public Sub Load_ReadsEveryProfileWithItsDiscs()
        Dim lstProgress As New List(Of Integer)
        Dim blnCancelled As Boolean
        Dim objData = LoadExport(cExport, "", lstProgress, blnCancelled)

        Assert.False(blnCancelled)
        ' The last report for 3 elements is 3 * 100 \ 3 = 100.
        Assert.Equal(100, lstProgress.Last)
        Assert.Equal(3, objData.ProfilerDictionary.Count)
        Dim objProfile = objData.ProfilerDictionary("VFEDCBA9876543210.4")
        Assert.Equal("IFEDCBA9876543210", objProfile.ID_Base)
        Assert.Equal("DiscID", objProfile.ID_Type)
        Assert.Equal("Two sides", objProfile.Title)
        Assert.Equal(7, objProfile.CollectionNumber)
        Assert.Equal("2222222222222222", objProfile.Discs.Single.DiscIdSideB)
        ' The empty DiscIDSideB element gives String.Empty through InnerText.
        Assert.Equal(String.Empty, objData.ProfilerDictionary("I0123456789ABCDEF.4").Discs(0).DiscIdSideB)
        Dim objBarcode = objData.ProfilerDictionary("012345678905.17")
        ' The empty CollectionNumber fails Integer.TryParse, which leaves 0.
        Assert.Equal(0, objBarcode.CollectionNumber)
        Assert.Empty(objBarcode.Discs)
        ' TitleList keeps file order: Matching, Two sides, Barcode.
        Assert.Equal({"Matching", "Two sides", "Barcode"}, objData.TitleList.Select(Function(t) t.Title))
        Assert.Equal("012345678905.17", objData.TitleList(2).ID)
    End Sub

    <Fact>
    Public Sub Load_WithCollectionTypeLeavesOutTheOthers()
        Dim blnCancelled As Boolean
        ' The filter is an exact, case-sensitive match on CollectionType, so the Wish List profile
        ' is left out.
        Dim objData = LoadExport(cExport, "Owned", New List(Of Integer), blnCancelled)

        Assert.Equal({"I0123456789ABCDEF.4", "VFEDCBA9876543210.4"}, objData.ProfilerDictionary.Keys)
        Assert.Equal(2, objData.TitleList.Length)
    End Sub

    <Fact>
    Public Sub Load_MalformedFileEndsAsCancelled()
        Dim blnCancelled As Boolean
        ' The truncated XML makes XmlDocument.Load throw before any DVD is read, so the load is
        ' cancelled and nothing is added.
        Dim objData = LoadExport("<Collection><DVD><ID>X</ID>", "", New List(Of Integer), blnCancelled)

        Assert.True(blnCancelled)
        Assert.Empty(objData.ProfilerDictionary)
    End Sub
End Class
