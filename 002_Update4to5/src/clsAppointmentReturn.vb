' Plain data holder for an appointment's subject, start time and end time, with no validation.
Imports System.DirectoryServices
Public Class clsAppointmentReturn
    Public Property Subject() As String

    Public Property EndTime() As DateTime

    Public Property StartTime() As DateTime

End Class
