' Edits the stored IP address and port. Loaded copies them from clsSettings into the text boxes,
' and OK writes them back only after both parse, then closes the dialog with a true result.
Imports System.Net

Public Class winSettings
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            ' A malformed address throws FormatException here, which is caught below with its own
            ' message; the address is stored as the typed text, not the parsed value.
            Dim ip As IPAddress = IPAddress.Parse(txtIpAddress.Text)
            ' Text that is not a whole number from 0 to 65535 throws InvalidCastException before
            ' either setting is stored.
            Dim port As Integer
            If Not Integer.TryParse(txtPortNum.Text, port) OrElse port < IPEndPoint.MinPort OrElse port > IPEndPoint.MaxPort Then Throw New InvalidCastException
            clsSettings.PortNum = port
            clsSettings.IPAddress = txtIpAddress.Text
            Me.DialogResult = True

        Catch ex As InvalidCastException
            MessageBox.Show("Port number must be numeric", "OverviewCheck")

        Catch ex As FormatException
            MessageBox.Show(String.Format("{0} is not a valid IP address", txtIpAddress.Text))

        Catch ex As Exception
            clsError.ShowError(ex)
            ' Any other failure is shown and closes the dialog with a false result.
            Me.DialogResult = False
        End Try

    End Sub

    Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        txtIpAddress.Text = clsSettings.IPAddress
        txtPortNum.Text = clsSettings.PortNum.ToString
    End Sub
End Class
