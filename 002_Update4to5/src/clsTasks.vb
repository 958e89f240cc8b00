''' <summary>
''' One task of a mailbox's Tasks folder, as GetTasksFromMailbox returns it.
''' </summary>
Public Class clsTasks
    Public Property Subject() As String

    Public Property StartDate() As DateTime

    Public Property DueDate() As DateTime

    Public Property Owner() As String

End Class
