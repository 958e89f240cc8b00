''' <summary>
''' Reads a database (or XML) value; Nothing and DBNull read as empty.
''' </summary>
Module modAuslesen

    ''' <summary>
    ''' The value as text; Nothing and DBNull give "".
    ''' </summary>
    Public Function auslesen(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
        Return CStr(value)
    End Function

    ''' <summary>
    ''' The value as a whole number; Nothing, DBNull and text that is no number give 0.
    ''' </summary>
    Public Function ZahlAuslesen(ByVal value As Object) As Integer
        If value Is Nothing OrElse IsDBNull(value) OrElse Not IsNumeric(value) Then Return 0
        Return CInt(value)
    End Function

End Module
