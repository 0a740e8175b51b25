' Shows an exception to the user in a modal winError dialog from any thread, moving the call onto
' the application's dispatcher thread when needed; the string overload wraps a plain message in an
' exception first.
Imports System.Windows.Threading


Public Class clsError
    Public Delegate Sub ErrorDelegate(ByVal ex As Exception)
    Private Shared except As Exception

    Friend Shared Sub ShowError(ByVal ex As Exception)
        If System.Threading.Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
            DisplayError(ex)
        Else
            Dim dDelegate As New ErrorDelegate(AddressOf DisplayError)
            ' Invoke is synchronous, so the calling worker thread waits until the dialog is
            ' closed.
            Application.Current.Dispatcher.Invoke(dDelegate, ex)
        End If

    End Sub

    Friend Shared Sub ShowError(ByVal Message As String)
        ShowError(New ApplicationException(vbLf & Message))
    End Sub

    Private Shared Sub DisplayError(ByVal ex As Exception)
        Dim em As New winError(ex)
        em.ShowDialog()

    End Sub


End Class
