''' <summary>
''' Writes the program's log lines to the trace listeners; EntryPoint adds the day's debug log
''' file to them.
''' </summary>
Public NotInheritable Class TraceUtils

    Private Sub New()
    End Sub

    Public Shared Sub WriteLine()
        Trace.WriteLine(String.Empty)
    End Sub

    Public Shared Sub WriteLine(ByVal message As String)
        Trace.WriteLine(message)
    End Sub

    ''' <summary>
    ''' Without arguments the text is written as it is, so braces in it need no escaping.
    ''' </summary>
    Public Shared Sub WriteLine(ByVal format As String, ByVal ParamArray args() As Object)
        If args Is Nothing OrElse args.Length = 0 Then
            Trace.WriteLine(format)
        Else
            Trace.WriteLine(String.Format(format, args))
        End If
    End Sub

    Public Shared Sub WriteException(ByVal ex As Exception)
        Trace.WriteLine("EXCEPTION: " & ex.ToString())
    End Sub

End Class
