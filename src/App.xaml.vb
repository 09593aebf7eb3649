Namespace DVCompare
Partial Public Class App
    ''' <summary>
    ''' Set only by a licence that the licence check accepts.
    ''' </summary>
    Public ReadOnly Property CurrentLicense As LicenseInfo

    ''' <summary>
    ''' Lets the user pick a licence file, hands its text to the licence check and returns the
    ''' status line to show.
    ''' </summary>
    Public Function ReplaceLicenseViaDialog() As String
        Dim dlg As New OpenFileDialog With {
            .Title = "Select Licence File",
            .Filter = "Licence files (*.lic)|*.lic",
            .CheckFileExists = True
        }
        If dlg.ShowDialog() <> True Then Return "No licence file selected."

        Dim reason As String = Nothing
        Dim license = LicenseCheck.Verify(File.ReadAllText(dlg.FileName), reason)
        If license Is Nothing Then Return "Licence not accepted: " & reason
        _CurrentLicense = license
        Return "Licence accepted."
    End Function
End Class

Public Class LicenseInfo
    Public Property LicenseUser As String
    Public Property Organisation As String
    Public Property ExpiresUtc As DateTime
End Class
End Namespace
