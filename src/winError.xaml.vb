' A dialog that reports one exception together with the program name, version, time and operating
' system, and can send that report by email. The constructor stores the exception, and Loaded
' reads it to fill the error text.
Option Explicit On
Option Strict On


Public Class winError
    Private m_Ex As Exception
    Public Sub New(ex As Exception)
        InitializeComponent()
        m_Ex = ex
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub winError_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        With My.Application.Info
            txtProgram.Text = .ProductName
            txtVersion.Text = String.Format("{0}.{1}.{2}", .Version.Major, .Version.Minor, .Version.Build)
        End With
        txtTime.Text = Now.ToShortDateString & " " & Now.ToLongTimeString
        txtOS.Text = My.Computer.Info.OSFullName

        txtError.Text = FilterErrorText(m_Ex.ToString)

    End Sub

    Private Function FilterErrorText(ByVal ErrorText As String) As String
        ' Splitting on CR alone leaves each later piece starting with the LF of the CR LF, so the
        ' kept pieces still join on separate lines.
        Dim strings() As String = ErrorText.Split(CChar(vbCr))
        Dim builder As New System.Text.StringBuilder
        builder.Append(strings(0))

        For Each Line As String In strings
            If Line.Contains(".vb:") Then
                builder.Append(Line)
            End If
        Next

        Return builder.ToString
    End Function


    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnEmail.Click
        Try
            Dim strPerson As String = "support@errors.example"
            Dim strSubject As String = Uri.EscapeDataString(String.Format("Error in {0}", txtProgram.Text))
            ' %0D%0A is the URL-encoded CR LF that a mailto body needs for line breaks. The filtered
            ' error text holds bare LFs, which become CR LF before the values are URL-encoded.
            Dim strBody As String = String.Format("{0} ver. {1}%0D%0ATime: {2}%0D%0AOS: {3}%0D%0A%0D%0A{4}",
                                                  Uri.EscapeDataString(txtProgram.Text), Uri.EscapeDataString(txtVersion.Text), Uri.EscapeDataString(txtTime.Text),
                                                  Uri.EscapeDataString(txtOS.Text), Uri.EscapeDataString(txtError.Text.Replace(vbLf, vbCrLf)))

            Dim p As String = String.Format("mailto:{0}?subject={1}&body={2}", strPerson, strSubject, strBody)
            Process.Start(p)
        Catch ex As Exception
            MessageBox.Show("Unable to create email")
        Finally
            ' The window closes whether or not the mail program could be started.
            Me.Close()
        End Try

    End Sub
End Class
