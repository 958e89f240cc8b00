' Stand-in for System.Data.OleDb.OleDbParameterCollection and OleDbParameter: the values of a
' command's '?' placeholders, in order. As in OLE DB, the names are not matched against the SQL.
Namespace Global.System.Data.OleDb

    Public Class OleDbParameter

        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        Public Property ParameterName() As String
        Public Property Value() As Object

    End Class

    Public Class OleDbParameterCollection
        Inherits Collections.ObjectModel.Collection(Of OleDbParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Dim parameter As New OleDbParameter(parameterName, value)
            Add(parameter)
            Return parameter
        End Function

    End Class

End Namespace
