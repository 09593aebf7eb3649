Imports BatchA.DeltaV.Fhx.Model

Namespace BatchA.DeltaV.Fhx.Comparison
''' <summary>
''' The details of one object in the two files. Either object may be Nothing (an added or removed
''' object). With a logicalIdentifier, each side's own NAME counts as that identifier.
''' </summary>
Public Class FhxObjectComparer
    ''' <summary>
    ''' Group 1 is the first word and group 2 everything after the first "=", so A=B=C gives key A
    ''' and value B=C. A keyword line like FUNCTION_BLOCK NAME=... has another word before "=", so
    ''' it does not match.
    ''' </summary>
    Private Shared ReadOnly BodyProperty As New Regex("^\s*(\w+)\s*=(.*)$")

    ''' <summary>
    ''' An absent side becomes an empty dictionary, so each header property of the present side
    ''' differs against "".
    ''' </summary>
    Public Shared Function CompareHeaderProperties(baselineObject As FhxObject, currentObject As FhxObject, logicalIdentifier As String) As List(Of FhxPropertyDifference)
        Return CompareProperties(If(baselineObject?.HeaderProperties, New Dictionary(Of String, String)),
                                 If(currentObject?.HeaderProperties, New Dictionary(Of String, String)), logicalIdentifier)
    End Function

    ''' <summary>
    ''' Body properties are read from document lines, so each object must be passed with its own
    ''' document.
    ''' </summary>
    Public Shared Function CompareBodyProperties(baselineDocument As FhxDocument, baselineObject As FhxObject, currentDocument As FhxDocument, currentObject As FhxObject, logicalIdentifier As String) As List(Of FhxPropertyDifference)
        Return CompareProperties(BodyProperties(baselineDocument, baselineObject), BodyProperties(currentDocument, currentObject), logicalIdentifier)
    End Function

    ''' <summary>
    ''' A longest-common-subsequence diff of the two objects' lines. Removed and added lines that
    ''' stand at the same place are paired in order as Modified.
    ''' </summary>
    Public Shared Function CompareLines(baselineDocument As FhxDocument, baselineObject As FhxObject, currentDocument As FhxDocument, currentObject As FhxObject, logicalIdentifier As String) As List(Of FhxLineDifference)
        ' b and c hold 1-based file line numbers. The keys are the texts actually compared, while
        ' the reported texts stay the file's own lines.
        Dim b = LineNumbers(baselineObject), c = LineNumbers(currentObject)
        Dim bKeys = b.Select(Function(number) ComparedText(baselineDocument.Lines(number - 1), baselineObject, logicalIdentifier)).ToArray()
        Dim cKeys = c.Select(Function(number) ComparedText(currentDocument.Lines(number - 1), currentObject, logicalIdentifier)).ToArray()

        ' Only the part between the common first and last lines goes into the table.
        Dim pre = 0
        ' For the test's TIC-101 objects (10 lines each) the first lines differ, so pre is 0. Only
        ' the closing brace matches at the end, so suf is 1 and the table covers 9 by 9 lines.
        While pre < b.Length AndAlso pre < c.Length AndAlso bKeys(pre) = cKeys(pre)
            pre += 1
        End While
        Dim suf = 0
        While suf < b.Length - pre AndAlso suf < c.Length - pre AndAlso bKeys(b.Length - 1 - suf) = cKeys(c.Length - 1 - suf)
            suf += 1
        End While
        ' The bounds n and m make the array (n+1) by (m+1), so row n and column m stay 0 as the
        ' base case.
        Dim n = b.Length - pre - suf, m = c.Length - pre - suf
        Dim lcs(n, m) As Integer
        ' lcs(i, j) is the common-subsequence length of the middle parts from i and j onward,
        ' filled from the bottom-right corner.
        For i = n - 1 To 0 Step -1
            For j = m - 1 To 0 Step -1
                lcs(i, j) = If(bKeys(pre + i) = cKeys(pre + j), lcs(i + 1, j + 1) + 1, Math.Max(lcs(i + 1, j), lcs(i, j + 1)))
            Next
        Next

        Dim diffs As New List(Of FhxLineDifference)
        Dim removed As New List(Of Integer), added As New List(Of Integer)
        ' Pairs the k-th removed with the k-th added line as Modified; the surplus of the longer
        ' list is pure Removed or Added. One removed and two added gives Modified, then Added.
        Dim flush = Sub()
                        For k = 0 To Math.Max(removed.Count, added.Count) - 1
                            Dim d As New FhxLineDifference With {.DifferenceType = If(k >= removed.Count, FhxDifferenceType.Added, If(k >= added.Count, FhxDifferenceType.Removed, FhxDifferenceType.Modified))}
                            If k < removed.Count Then
                                d.BaselineLineNumber = b(removed(k))
                                d.BaselineText = baselineDocument.Lines(b(removed(k)) - 1)
                            End If
                            If k < added.Count Then
                                d.CurrentLineNumber = c(added(k))
                                d.CurrentText = currentDocument.Lines(c(added(k)) - 1)
                            End If
                            diffs.Add(d)
                        Next
                        removed.Clear()
                        added.Clear()
                    End Sub

        ' x walks b and y walks c. Prefix lines, matched middle lines and suffix lines come out as
        ' Unchanged pairs. Because both suffixes have length suf, x and y reach their ends
        ' together.
        Dim x = 0, y = 0
        While x < b.Length OrElse y < c.Length
            Dim mi = x - pre, mj = y - pre
            If x < pre OrElse (mi >= n AndAlso mj >= m) OrElse (mi < n AndAlso mj < m AndAlso bKeys(x) = cKeys(y)) Then
                ' Flushing first keeps a pending run of removed and added lines ahead of the
                ' Unchanged line that ends it.
                flush()
                diffs.Add(New FhxLineDifference With {.DifferenceType = FhxDifferenceType.Unchanged,
                          .BaselineLineNumber = b(x), .BaselineText = baselineDocument.Lines(b(x) - 1),
                          .CurrentLineNumber = c(y), .CurrentText = currentDocument.Lines(c(y) - 1)})
                x += 1
                y += 1
            ElseIf mj >= m OrElse (mi < n AndAlso lcs(mi + 1, mj) >= lcs(mi, mj + 1)) Then
                removed.Add(x)
                x += 1
            Else
                added.Add(y)
                y += 1
            End If
        End While
        ' Emits any run that reaches the end, such as every line of an object with no current
        ' side.
        flush()
        Return diffs
    End Function

    Private Shared Function LineNumbers(obj As FhxObject) As Integer()
        ' An absent object gives no lines, so pre and suf stay 0 and the other side's lines all
        ' come out Added or Removed.
        If obj Is Nothing Then Return Array.Empty(Of Integer)()
        Return Enumerable.Range(obj.StartLine, obj.EndLine - obj.StartLine + 1).ToArray()
    End Function

    Private Shared Function ComparedText(line As String, obj As FhxObject, logicalIdentifier As String) As String
        If logicalIdentifier Is Nothing Then Return line
        ' Ordinal, case-sensitive replace of the quoted identifier only. NAME="__AAAA__" and
        ' NAME="__BBBB__" both become NAME="TIC-101/LOOP", so the definitions' lines compare
        ' equal.
        Return line.Replace("""" & obj.Identifier & """", """" & logicalIdentifier & """")
    End Function

    ''' <summary>
    ''' The KEY=VALUE lines directly inside the object's braces, not inside nested blocks. A string
    ''' value may go on over several lines.
    ''' </summary>
    Private Shared Function BodyProperties(doc As FhxDocument, obj As FhxObject) As Dictionary(Of String, String)
        Dim props As New Dictionary(Of String, String)
        If obj Is Nothing Then Return props
        ' depth counts braces from the keyword line, so 1 means directly inside the object's own
        ' braces. inString and inComment carry from line to line through Scan.
        Dim depth = 0, inString = False, inComment = False
        Dim open As String = Nothing
        For n = obj.StartLine - 1 To obj.EndLine - 1
            Dim braces As New List(Of Integer)
            ' Comments are blanked while string text stays, so a brace inside a quoted value is
            ' not in braces and does not change depth.
            Dim code = FhxLoader.Scan(doc.Lines(n), inString, inComment, braces)
            Dim m = BodyProperty.Match(code)
            If open IsNot Nothing Then
                ' While a string value is still open from an earlier line, each following line is
                ' appended after a line feed, whatever its depth.
                props(open) &= vbLf & code
            ElseIf depth = 1 AndAlso m.Success Then
                open = m.Groups(1).Value
                props(open) = m.Groups(2).Value
            End If
            ' A value closes on the first line that ends outside a string, so a one-line value
            ' never continues.
            If Not inString Then open = Nothing
            ' depth is updated only after the line is read. The keyword line is therefore read at
            ' depth 0, and lines of nested blocks at 2 or more; the test's MODE=AUTO is skipped.
            For Each at In braces
                depth += If(code(at) = "{"c, 1, -1)
            Next
        Next
        For Each key In props.Keys.ToList()
            ' Spaces are trimmed before quotes, so  "Reactor temperature" becomes Reactor
            ' temperature. A multi-line value loses only its outer quotes.
            props(key) = props(key).Trim().Trim(""""c)
        Next
        Return props
    End Function

    Private Shared Function CompareProperties(baselineProperties As Dictionary(Of String, String), currentProperties As Dictionary(Of String, String), logicalIdentifier As String) As List(Of FhxPropertyDifference)
        ' Copies, so replacing NAME below does not change the objects' own HeaderProperties.
        Dim baseline As New Dictionary(Of String, String)(baselineProperties)
        Dim current As New Dictionary(Of String, String)(currentProperties)
        If logicalIdentifier IsNot Nothing Then
            ' Only an existing NAME is replaced. Both sides then hold the same value, so a renamed
            ' generated definition shows no NAME difference.
            If baseline.ContainsKey("NAME") Then baseline("NAME") = logicalIdentifier
            If current.ContainsKey("NAME") Then current("NAME") = logicalIdentifier
        End If
        Dim diffs As New List(Of FhxPropertyDifference)
        ' Baseline keys come in insertion order, then keys only in current. A missing key counts
        ' as "", so an empty value and an absent property do not differ.
        For Each name In baseline.Keys.Concat(current.Keys.Where(Function(k) Not baseline.ContainsKey(k)))
            Dim baselineValue = If(baseline.GetValueOrDefault(name), ""), currentValue = If(current.GetValueOrDefault(name), "")
            If baselineValue <> currentValue Then
                diffs.Add(New FhxPropertyDifference With {.PropertyName = name, .BaselineValue = baselineValue, .CurrentValue = currentValue})
            End If
        Next
        Return diffs
    End Function
End Class
End Namespace
