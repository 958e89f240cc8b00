' Deletes every CRLF-delimited line that contains the given substring, repeating the search on the
' edited text until no match remains.
Partial Public Class clsReplacement

    Private Function ReplaceInTXT(ByVal str_Source As String, ByVal str_Var As String) As String
        Try
            While InStr(str_Source, str_Var) > 0
                Dim i As Integer = (InStr(str_Source, str_Var) - 1)
                Dim ir As Integer = InStr(i + 1, str_Source, vbCrLf)
                If ir = 0 Then ir = Len(str_Source) + 1
                Dim s As String = str_Source
                str_Source = Microsoft.VisualBasic.Left(s, i)
                Dim str_r As String = StrReverse(str_Source)
                ' In the reversed prefix, LF then CR marks the last CRLF before the match, which
                ' is where the matching line begins.
                Dim i2 As Integer = InStr(str_r, vbLf & vbCr)
                If i2 = 0 Then
                    ' With no earlier CRLF, the match is on the first line, so only the text after
                    ' that line's CRLF is kept.
                    str_Source = Microsoft.VisualBasic.Mid(s, ir + 2)
                Else
                    ' Example: for "a" CRLF "xVy" CRLF "b" with "V", i=4, ir=7 and i2=2, so i
                    ' becomes 1 and the result is "a" + CRLF + "b".
                    i = i - i2 - 1
                    str_Source = Microsoft.VisualBasic.Left(s, i)
                    str_Source = str_Source + Microsoft.VisualBasic.Mid(s, ir)
                End If
            End While
            Return str_Source
        Catch ex As Exception
            ' On an exception, the text as edited so far is returned.
            Return str_Source
        End Try

    End Function

End Class
