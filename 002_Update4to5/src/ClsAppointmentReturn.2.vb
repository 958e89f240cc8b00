''' <summary>
''' Carries one appointment's subject and its start and end times as plain read/write values.
''' Nothing checks that the start comes before the end, and an unset instance holds Nothing for the
''' subject and DateTime.MinValue for both times.
''' </summary>
Public Class clsAppointmentReturn
    Private _Subject As String
    Public Property Subject() As String
        Get
            Return _Subject
        End Get
        Set(ByVal value As String)
            _Subject = value
        End Set
    End Property
    Private _EndTime As DateTime
    Public Property EndTime() As DateTime
        Get
            Return _EndTime
        End Get
        Set(ByVal value As DateTime)
            _EndTime = value
        End Set
    End Property
    Private _StartTime As DateTime
    Public Property StartTime() As DateTime
        Get
            Return _StartTime
        End Get
        Set(ByVal value As DateTime)
            _StartTime = value
        End Set
    End Property
End Class
