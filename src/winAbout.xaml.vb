Imports System.IO
Imports System.Reflection

Public Class winAbout

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub hlink_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs) Handles hlink.RequestNavigate
        Try
            ' The link's address is handed to Process.Start, and setting Handled stops WPF from
            ' navigating itself.
            Dim si As New ProcessStartInfo(e.Uri.AbsoluteUri)
            Process.Start(si)
            e.Handled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' The executable's last write time is shown as the date after the version number.
            Dim dt As DateTime = New FileInfo(Assembly.GetExecutingAssembly.Location).LastWriteTime

            txtProgram.Text = My.Application.Info.ProductName
            With My.Application.Info.Version
                Dim strVersion As String
                strVersion = String.Format("Version {0}.{1}.{2} {3}", .Major, .Minor, .Build, dt.ToShortDateString)
                txtVersion.Text = strVersion
            End With
            txtCopyright.Text = My.Application.Info.Copyright

            ' An empty result also covers no network, an unreachable list or any failed check, so
            ' those cases show brdCurrent too.
            Dim strNew As String = clsUpdate.CheckUpdate()
            If strNew = String.Empty Then
                brdCurrent.Visibility = Visibility.Visible
            Else
                brdNewVersion.Visibility = Visibility.Visible
                txtNewVer.Text = String.Format("Version {0} is available.", strNew)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub
End Class
