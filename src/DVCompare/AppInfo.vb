Namespace DVCompare
Public Class AppInfo
    ''' <summary>
    ''' The program's name and version as the assembly gives them, for example "DVCompare 1.0.0".
    ''' </summary>
    Public Shared Function GetAppVersionString() As String
        Dim name = GetType(AppInfo).Assembly.GetName()
        Return $"{name.Name} {name.Version.ToString(3)}"
    End Function
End Class
End Namespace
