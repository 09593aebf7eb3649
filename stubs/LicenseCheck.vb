' Stand-in for the maker's licence check, which is not to be had. It refuses every licence with a
' reason; no licence passes it.
Namespace DVCompare
Public Class LicenseCheck
    ''' <summary>
    ''' Returns the licence that licenseText holds when the check accepts it, else Nothing with the
    ''' reason why.
    ''' </summary>
    Public Shared Function Verify(licenseText As String, ByRef reason As String) As LicenseInfo
        reason = "the licence check is not available in this build."
        Return Nothing
    End Function
End Class
End Namespace
