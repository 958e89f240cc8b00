' Repeatedly deletes the whole line that holds the searched text, together with one adjacent line
' break, until the text no longer occurs.
Partial Public Class clsReplacement
    Private Function ReplaceInTXT(ByVal str_Source As String, ByVal str_Var As String) As String
        Try
            Dim indx As Integer
            While InStr(str_Source, str_Var) > 0
                Dim n As Integer
                Dim A As String

                indx = InStr(str_Source, str_Var) - 1
                n = InStr(Math.Max(indx, 1), str_Source, vbNewLine)
                If n = 0 Then n = Len(str_Source) + 1
                A = str_Source
                str_Source = Left(A, indx)
                Dim loc As Integer
                ' Reversed, a CRLF reads LF then CR, so loc finds the last line break before the
                ' match; zero means the match is on the first line.
                loc = InStr(StrReverse(str_Source), vbLf & vbCr)
                If loc = 0 Then
                    str_Source = Mid(A, n + 2)
                Else
                    ' For "ab",CRLF,"xVy",CRLF,"z" searching "V": indx 5, n 8, loc 2, giving indx
                    ' 2 and result "ab",CRLF,"z".
                    indx = indx - loc - 1
                    str_Source = Left(A, indx) & Mid(A, n)
                End If
            End While
            Return str_Source
        Catch ex As Exception
            ' Returns the text as trimmed so far.
            Return str_Source
        End Try
    End Function
End Class
