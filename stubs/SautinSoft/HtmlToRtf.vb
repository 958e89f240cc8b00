' Stand-in for SautinSoft.HtmlToRtf (a commercial HTML converter): the members UserResource calls,
' turning HTML into plain text in ConvertString.
Namespace Global.SautinSoft

    Public Class HtmlToRtf

        Public Enum eOutputFormat
            Text
        End Enum

        Public Property Serial() As String

        ''' <summary>
        ''' When set, a link keeps its address after its text: "site (http://x)".
        ''' </summary>
        Public Property PreserveHyperlinks() As Boolean

        Public Property OutputFormat() As eOutputFormat

        ''' <summary>
        ''' Head, style, script and comments are dropped; white space collapses as a browser does;
        ''' br and the end of a block (p, div, li, tr, headings) become line breaks (Environment.NewLine); the other
        ''' tags go and the entities are decoded.
        ''' </summary>
        Public Function ConvertString(ByVal html As String) As String
            Dim opts As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline
            Dim s As String = System.Text.RegularExpressions.Regex.Replace(html, "<!--.*?-->|<(head|style|script)\b.*?</\1\s*>", "", opts)
            s = System.Text.RegularExpressions.Regex.Replace(s, "\s+", " ")
            If PreserveHyperlinks Then
                s = System.Text.RegularExpressions.Regex.Replace(s, "<a\s[^>]*href\s*=\s*[""']?([^""'\s>]+)[^>]*>(.*?)</a\s*>",
                    Function(m) If(m.Groups(2).Value.Trim() = m.Groups(1).Value, m.Groups(2).Value, m.Groups(2).Value & " (" & m.Groups(1).Value & ")"), opts)
            End If
            s = System.Text.RegularExpressions.Regex.Replace(s, "<br\s*/?>|</(p|div|li|tr|h[1-6])\s*>", Environment.NewLine, opts)
            s = System.Text.RegularExpressions.Regex.Replace(s, "<[^>]*>", "")
            s = System.Net.WebUtility.HtmlDecode(s).Replace(ChrW(160), " "c)
            s = System.Text.RegularExpressions.Regex.Replace(s, " *\r?\n *", Environment.NewLine)
            Return s.Trim()
        End Function

    End Class

End Namespace
