Imports BatchA.DeltaV.Fhx.Model

Namespace BatchA.DeltaV.Fhx
''' <summary>
''' Reads an FHX export (UTF-16 with a byte order mark, or UTF-8) into an FhxDocument.
''' </summary>
Public Class FhxLoader
    Private Shared ReadOnly Keyword As New Regex("^\s*([A-Z][A-Z0-9_]*)\b")
    Private Shared ReadOnly Attribute As New Regex("(\w+)\s*=\s*(""[^""]*""|[^\s""{}]+)")

    Public Shared Function Load(path As String) As FhxDocument
        Dim doc As New FhxDocument With {.FilePath = path, .Lines = File.ReadAllLines(path)}
        Dim depth = 0
        Dim inString = False, inComment = False
        ' The object whose header is being read or whose body is open; Nothing for a block
        ' without NAME or TAG.
        Dim pending As FhxObject = Nothing
        Dim header As StringBuilder = Nothing
        Dim blockStart = 0

        For i = 0 To doc.Lines.Length - 1
            Dim braces As New List(Of Integer)
            Dim code = Scan(doc.Lines(i), inString, inComment, braces)
            Dim from = 0
            If depth = 0 AndAlso header Is Nothing AndAlso Keyword.IsMatch(code) Then
                header = New StringBuilder()
                blockStart = i + 1
            End If

            For Each at In braces
                If code(at) = "{"c Then
                    If depth = 0 Then
                        If header Is Nothing Then blockStart = i + 1
                        pending = If(header Is Nothing, Nothing, ReadHeader(header.Append(code, from, at - from).ToString(), blockStart))
                        header = Nothing
                    End If
                    depth += 1
                Else
                    If depth = 0 Then Throw New FormatException($"Line {i + 1}: '}}' has no open block.")
                    depth -= 1
                    If depth = 0 AndAlso pending IsNot Nothing Then
                        pending.EndLine = i + 1
                        doc.Objects.Add(pending)
                        pending = Nothing
                    End If
                End If
                from = at + 1
            Next

            If header IsNot Nothing Then header.Append(code, from, code.Length - from).Append(" "c)
        Next

        If depth > 0 OrElse header IsNot Nothing Then
            Throw New FormatException($"Line {blockStart}: the block that starts here is not closed before the end of the file.")
        End If
        Return doc
    End Function

    ''' <summary>
    ''' Makes an object of a header ("KEYWORD KEY=VALUE ..."), or Nothing where it has neither
    ''' NAME nor TAG.
    ''' </summary>
    Private Shared Function ReadHeader(text As String, startLine As Integer) As FhxObject
        Dim obj As New FhxObject With {.ObjectType = Keyword.Match(text).Groups(1).Value, .StartLine = startLine}
        For Each m As Match In Attribute.Matches(text)
            obj.HeaderProperties(m.Groups(1).Value) = m.Groups(2).Value.Trim(""""c)
        Next
        Dim id As String = Nothing
        If Not obj.HeaderProperties.TryGetValue("NAME", id) AndAlso Not obj.HeaderProperties.TryGetValue("TAG", id) Then Return Nothing
        obj.Identifier = id
        Return obj
    End Function

    ''' <summary>
    ''' Returns the line with each comment blanked out (so positions stay), and adds to braces the
    ''' position of each brace outside strings and comments. inString and inComment carry over to
    ''' the next line.
    ''' </summary>
    Friend Shared Function Scan(line As String, ByRef inString As Boolean, ByRef inComment As Boolean, braces As List(Of Integer)) As String
        Dim code = line.ToCharArray()
        Dim i = 0
        While i < code.Length
            Dim c = code(i)
            If inComment Then
                If c = "*"c AndAlso i + 1 < code.Length AndAlso code(i + 1) = "/"c Then
                    inComment = False
                    code(i + 1) = " "c
                End If
                code(i) = " "c
            ElseIf inString Then
                If c = """"c Then inString = False
            ElseIf c = """"c Then
                inString = True
            ElseIf c = "/"c AndAlso i + 1 < code.Length AndAlso code(i + 1) = "*"c Then
                inComment = True
                code(i) = " "c
                code(i + 1) = " "c
                i += 1
            ElseIf c = "{"c OrElse c = "}"c Then
                braces.Add(i)
            End If
            i += 1
        End While
        Return New String(code)
    End Function
End Class
End Namespace
