Imports System.Windows

Public Class EditPasswordWindow
    ''' <summary>
    ''' The caller sets this before ShowDialog; it defaults to False, which rejects blank passwords.
    ''' </summary>
    Friend AllowBlankPasswords As Boolean

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' Whitespace-only input counts as blank too.
        If Not AllowBlankPasswords AndAlso String.IsNullOrWhiteSpace(NewPasswordBox.Password) Then
            MessageBox.Show("The new password cannot be blank.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        ' The comparison is case-sensitive, so "Abc" and "abc" are treated as different.
        If String.Compare(NewPasswordBox.Password, ConfirmNewPasswordBox.Password) <> 0 Then
            MessageBox.Show("The new password and the confirmation do not match.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        ' Setting DialogResult closes the window and makes ShowDialog return True; the Exit Sub
        ' paths above leave the dialog open for correction.
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
    End Sub

    Private Sub EditPasswordWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' set windows language for correct number formatting
        Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub
End Class
