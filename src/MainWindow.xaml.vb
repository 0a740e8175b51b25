' Loads a profiler XML export on a background worker that reports progress to a menu header and
' progress bar. When loading finishes, each profile with a disc-based ID is checked against its
' discs. Profiles whose base ID is under ten characters, or whose base ID matches none of their
' discs' IDs, become rows of a DataTable shown in the grid. Double-clicking a row passes that
' profile's full ID to whichever selection helper the ping at window load chose.
Imports System.Windows

Public Class MainWindow
    ' Version 1.0 created 4-8 Maart 2022
    ' Version 1.1 (July 21, 2022) Added Introspec support

    Private m_objData As ProfilerData.ProData
    ''' <summary>
    ''' Filled from the loader only in the completion handler, so it is empty until a file has
    ''' finished loading; Run reads it.
    ''' </summary>
    Private m_Dict As Dictionary(Of String, ProfilerData.clsProfile)
    Private m_List As ProfilerData.ProData.TitleID()
    ''' <summary>
    ''' Set once when the window loads and read on every double-click to choose the selection
    ''' helper.
    ''' </summary>
    Private m_JolieAvailable As Boolean = False

    Private m_DataTable As DataTable
    ''' <summary>
    ''' These names are shared by PrepTable, which creates the columns, and Run, which fills them,
    ''' so each name must stay identical in both places.
    ''' </summary>
    Private Const cCollNr As String = "CollNr"
    Private Const cTitle As String = "Title"
    Private Const cID As String = "Profile ID"
    Private Const cDiscId As String = "Disc ID"
    Private Const cReason As String = "Reason"
    Private Const cAlt As String = "Alt"
    Private Const cFullID As String = "Full ID"

    Private Sub mnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpen.Click
        ' Open File
        Try
            Dim objFileDialog = New Microsoft.Win32.OpenFileDialog

            objFileDialog.Filter = "Profiler exports (*.xml)|*.xml"
            objFileDialog.FilterIndex = 0
            objFileDialog.Title = "Select exported collection"
            If objFileDialog.ShowDialog() = True Then
                ' Load data
                m_objData = New ProfilerData.ProData
                ' A new loader object is created for each opened file, so these handlers are
                ' attached to that object only.
                AddHandler m_objData.ProgressChanged, AddressOf objData_ProgressChanged
                AddHandler m_objData.RunWorkerCompleted, AddressOf objData_RunWorkerCompleted
                mnuShowProcessing.Header = "Loading the XML file"
                pbarLoad.Value = 0
                m_objData.Load(objFileDialog.FileName, "")
            End If
            objFileDialog = Nothing
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub objData_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
        ' Progress
        mnuShowProcessing.Header = String.Format("Processing {0}%", e.ProgressPercentage)
        pbarLoad.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' Runs after both normal and cancelled loads; in both cases the dictionary is copied and Run
    ''' rebuilds the grid.
    ''' </summary>
    Private Sub objData_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Done
        m_Dict = m_objData.ProfilerDictionary
        m_List = m_objData.TitleList

        If e.Cancelled Then
            mnuShowProcessing.Header = "Aborted!"
        Else
            mnuShowProcessing.Header = String.Format("{0} profiles loaded.", m_Dict.Count)
            pbarLoad.Value = 100
        End If

        Run()

    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Dim objWin As New winAbout()
        objWin.ShowDialog()
    End Sub

    Private Sub Run()
        ' Create a DataTable for the DataGrid and then run

        Try
            PrepTable()

            ' Each run calls PrepTable first, so the grid shows only the results for the current
            ' dictionary.
            For i As Integer = 0 To m_Dict.Count - 1
                Dim objProfile = m_Dict.Values(i)
                ' Only profiles whose ID type is "DiscID" are checked; every other type adds no
                ' row.
                If objProfile.ID_Type = "DiscID" Then
                    ' Rows for a base ID that is too short leave the Alt and Full ID cells unset.
                    If objProfile.ID_Base.Length < 10 Then
                        ' MkII Profile ID is not long enough
                        Dim objRow As DataRow = m_DataTable.NewRow
                        objRow(cCollNr) = objProfile.CollectionNumber
                        objRow(cTitle) = objProfile.Title
                        objRow(cID) = objProfile.ID_Base
                        objRow(cReason) = "Invalid Profile ID"
                        objRow(cDiscId) = String.Empty
                        m_DataTable.Rows.Add(objRow)
                    Else
                        ' List all Disc ID's for this profile
                        Dim dList As New List(Of String)
                        For Each objDisc In objProfile.Discs
                            If objDisc.DiscIdSideA <> String.Empty Then
                                ' The "I" prefix puts a disc ID in the same form as the base ID,
                                ' so the Contains check below compares like with like.
                                dList.Add("I" & objDisc.DiscIdSideA)
                            End If
                            If objDisc.DiscIdSideB <> String.Empty Then
                                dList.Add("I" & objDisc.DiscIdSideB)
                            End If
                        Next
                        ' A profile whose discs carry no IDs on either side produces no row.
                        If dList.Count > 0 Then
                            If Not dList.Contains(objProfile.ID_Base) Then
                                Dim objRow As DataRow = m_DataTable.NewRow
                                objRow(cCollNr) = objProfile.CollectionNumber
                                objRow(cTitle) = objProfile.Title
                                objRow(cID) = objProfile.ID_Base
                                ' Alt is True only when the full ID starts with "V".
                                If objProfile.ID.StartsWith("V") Then
                                    objRow(cAlt) = True
                                Else
                                    objRow(cAlt) = False
                                End If
                                objRow(cFullID) = objProfile.ID
                                objRow(cReason) = "Mismatching IDs"
                                ' For example, side IDs "A1" and "B2" would be shown as "IA1,
                                ' IB2".
                                objRow(cDiscId) = String.Join(", ", dList.ToArray)
                                m_DataTable.Rows.Add(objRow)
                            End If
                        End If
                    End If
                End If
            Next

            grdResult.ItemsSource = m_DataTable.DefaultView
            ' Index 6 is the Full ID column, the seventh added in PrepTable. It is hidden but
            ' remains in each row for the double-click handler.
            grdResult.Columns(6).Visibility = Visibility.Collapsed

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub PrepTable()
        ' Preparer the table for the grid
        Try

            m_DataTable = New DataTable
            ' Typing CollNr as Int32 makes the grid sort it by number, and the Boolean Alt column
            ' is generated as a check box column.
            m_DataTable.Columns.Add(New DataColumn(cCollNr, Type.GetType("System.Int32")))
            m_DataTable.Columns.Add(New DataColumn(cTitle))
            m_DataTable.Columns.Add(New DataColumn(cID))
            m_DataTable.Columns.Add(New DataColumn(cDiscId))
            m_DataTable.Columns.Add(New DataColumn(cAlt, Type.GetType("System.Boolean")))
            m_DataTable.Columns.Add(New DataColumn(cReason))
            m_DataTable.Columns.Add(New DataColumn(cFullID))

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub grdResult_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles grdResult.MouseDoubleClick
        ' Select
        Try
            If grdResult.SelectedIndex >= 0 Then
                ' Position 6 in the row's values is the Full ID column, so column order in
                ' PrepTable must not change.
                Dim ID As String = DirectCast(grdResult.SelectedItem, DataRowView).Row.ItemArray(6)
                If m_JolieAvailable Then
                    clsJolie.SelectProfile(ID)
                Else
                    clsProfiler.SelectProfile(ID)
                End If

            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Load stuff
        clsSettings.LoadSettings()

        ' Check for Introspec
        If clsJolie.Ping() > New Version(0, 0) Then
            m_JolieAvailable = True
        End If
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Settings loaded in MainWindow_Loaded are written back when the window closes.
        clsSettings.SaveSettings()
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        Dim objWin As New winSettings()
        objWin.ShowDialog()
    End Sub
End Class
