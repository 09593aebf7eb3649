Namespace DVCompare
Partial Public Class AboutWindow
    Public Sub New()
        InitializeComponent()
        ' Shows the assembly's name and three-part version as AppInfo builds it.
        VersionText.Text = AppInfo.GetAppVersionString()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
End Namespace
