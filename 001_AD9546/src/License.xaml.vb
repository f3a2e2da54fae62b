' When the window loads, replaces the rich text box's content with "ELA.rtf" from the
' application's base directory, if that file exists. It then collapses the selection to the end of
' the loaded text. Any exception during loading is swallowed. The OK button closes the window.
Partial Public Class wndLicense
    Private Sub wndLicense_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim rtfLicensePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ELA.rtf")

        If IO.File.Exists(rtfLicensePath) Then
            Try
                rtfLicense.SelectAll()
                rtfLicense.Selection.Load(New IO.FileStream(rtfLicensePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read), Windows.DataFormats.Rtf)
                rtfLicense.Selection.Select(rtfLicense.Selection.End, rtfLicense.Selection.End)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
