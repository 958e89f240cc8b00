Partial Public Class clsReplacement

    ' The tags that begin or end an HTML line: br, and the p, div and body blocks.
    Private Shared ReadOnly HtmLineBound As New System.Text.RegularExpressions.Regex("<(br|/?p|/?div|/?body)(\s[^>]*)?/?>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

    ''' <summary>
    ''' The HTML twin of ReplaceInTXT: each pass cuts the HTML line of the first match, until none
    ''' remain. A line that is a p or div of its own goes with its tags. Otherwise the line runs
    ''' between br tags or the edges of its block, and goes with the br ending the line before
    ''' (or its own br when it is the block's first line); the inline tags in it (font, span, b)
    ''' stay so the markup stays balanced. "a&lt;br&gt;##x y&lt;br&gt;b" gives "a&lt;br&gt;b".
    ''' </summary>
    Private Function ReplaceInHTM(ByVal str_Source As String, ByVal str_Var As String) As String
        Try
            While InStr(str_Source, str_Var) > 0
                Dim i As Integer = InStr(str_Source, str_Var) - 1
                Dim bounds As List(Of System.Text.RegularExpressions.Match) = HtmLineBound.Matches(str_Source).Cast(Of System.Text.RegularExpressions.Match)().ToList()
                Dim before As System.Text.RegularExpressions.Match = bounds.LastOrDefault(Function(m) m.Index + m.Length <= i)
                Dim after As System.Text.RegularExpressions.Match = bounds.FirstOrDefault(Function(m) m.Index >= i + str_Var.Length)
                Dim beforeTag As String = If(before Is Nothing, "", before.Groups(1).Value.ToLower())
                Dim afterTag As String = If(after Is Nothing, "", after.Groups(1).Value.ToLower())
                Dim lineStart As Integer = If(before Is Nothing, 0, before.Index + before.Length)
                Dim lineEnd As Integer = If(after Is Nothing, str_Source.Length, after.Index)
                Dim kept As String = String.Empty

                If (beforeTag = "p" OrElse beforeTag = "div") AndAlso afterTag = "/" & beforeTag Then
                    lineStart = before.Index
                    lineEnd = after.Index + after.Length
                Else
                    If beforeTag = "br" Then
                        lineStart = before.Index
                    ElseIf afterTag = "br" Then
                        lineEnd = after.Index + after.Length
                    End If
                    For Each tag As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(str_Source.Substring(lineStart, lineEnd - lineStart), "<(?!br\b)[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                        kept &= Replace(tag.Value, str_Var, "")
                    Next
                End If
                str_Source = Microsoft.VisualBasic.Left(str_Source, lineStart) & kept & Microsoft.VisualBasic.Mid(str_Source, lineEnd + 1)
            End While
            Return str_Source
        Catch ex As Exception
            Return str_Source
        End Try

    End Function

End Class
