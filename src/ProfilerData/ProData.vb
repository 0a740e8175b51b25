Imports System.ComponentModel
Imports System.Xml

Namespace ProfilerData
    Public Class ProData
        Inherits BackgroundWorker

        Public Structure TitleID
            Public Title As String
            Public ID As String
        End Structure

        ''' <summary>
        ''' Keyed by profile ID. Add throws on a duplicate ID, and the catch turns that into a
        ''' cancelled load that keeps the profiles added before it.
        ''' </summary>
        Public ProfilerDictionary As New Dictionary(Of String, clsProfile)
        ''' <summary>
        ''' Kept in file order, so TitleList(i) is the i-th DVD element that passed the filter.
        ''' </summary>
        Private m_Titles As New List(Of TitleID)
        Private m_FileName As String
        Private m_CollectionType As String

        Public Sub New()
            ' ReportProgress throws unless this is set.
            WorkerReportsProgress = True
        End Sub

        Public ReadOnly Property TitleList As TitleID()
            Get
                Return m_Titles.ToArray
            End Get
        End Property

        ''' <summary>
        ''' Reads the export on the worker. An empty CollectionType loads every profile.
        ''' </summary>
        Public Sub Load(FileName As String, CollectionType As String)
            ' Stored before RunWorkerAsync because OnDoWork reads them on the worker thread.
            m_FileName = FileName
            m_CollectionType = CollectionType
            RunWorkerAsync()
        End Sub

        ''' <summary>
        ''' Replaces the DoWork event: base is not called, so DoWork handlers never run. Setting
        ''' e.Cancel makes RunWorkerCompleted report Cancelled.
        ''' </summary>
        Protected Overrides Sub OnDoWork(e As DoWorkEventArgs)
            Try
                Dim objDoc As New XmlDocument
                objDoc.Load(m_FileName)
                Dim objNodes As XmlNodeList = objDoc.SelectNodes("/Collection/DVD")
                For i As Integer = 0 To objNodes.Count - 1
                    Dim objProfile As New clsProfile(objNodes(i))
                    If m_CollectionType = String.Empty OrElse objProfile.CollectionType = m_CollectionType Then
                        ProfilerDictionary.Add(objProfile.ID, objProfile)
                        m_Titles.Add(New TitleID With {.Title = objProfile.Title, .ID = objProfile.ID})
                    End If
                    ' Counts every element read, the skipped ones too. With 3 elements it reports
                    ' 33, 66, then 100. With none, no progress is reported.
                    ReportProgress((i + 1) * 100 \ objNodes.Count)
                Next
            Catch ex As Exception
                ' An unreadable or malformed file ends the load as aborted, without a dialog.
                e.Cancel = True
            End Try
        End Sub
    End Class
End Namespace
