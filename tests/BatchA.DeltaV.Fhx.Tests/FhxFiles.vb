''' <summary>
''' Writes FHX text to a temporary file as exports are written: UTF-16 LE with a byte order mark.
''' </summary>
Public Module FhxFiles
    Public Function Write(text As String) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".fhx")
        File.WriteAllText(path, text, Encoding.Unicode)
        Return path
    End Function
End Module
