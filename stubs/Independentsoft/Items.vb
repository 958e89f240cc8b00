' Stand-in for the item classes of the Independentsoft.Exchange EWS client (not available here):
' contacts, appointments (with recurrence), messages and tasks as the Exchange stand-in stores them.
Imports System.Text.RegularExpressions

Namespace Independentsoft.Exchange

    Public Enum BodyType
        Text
        PlainText = Text
        Html
    End Enum

    Public Enum FileAsMapping
        None
        Surname
        SurnameCommaGivenName
        FirstNameSpaceLastName
    End Enum

    Public Enum ResponseStatus
        None
        Accepted
    End Enum

    Public Enum MeetingStatus
        IsNotAMeeting
        Meeting
    End Enum

    Public Enum BusyStatus
        Busy
        OutOfOffice
    End Enum

    Public Enum InstanceType
        [Single]
        Occurrence
        RecurringMaster
        Master = RecurringMaster
    End Enum

    <Serializable>
    Public Class ItemId
        Public Property Id As String
        Public Property ChangeKey As String

        Public Sub New()
        End Sub

        Friend Sub New(ByVal id As String, ByVal changeKey As String)
            Me.Id = id
            Me.ChangeKey = changeKey
        End Sub
    End Class

    ''' <summary>Points at occurrence number Index (from 1) of a recurring series.</summary>
    <Serializable>
    Public Class OccurrenceItemId
        Inherits ItemId

        Public Property Index As Integer

        Public Sub New(ByVal id As String, ByVal changeKey As String)
            MyBase.New(id, changeKey)
        End Sub
    End Class

    <Serializable>
    Public Class Mailbox
        Public Property EmailAddress As String
        Public Property Name As String

        Public Sub New(ByVal emailAddress As String)
            Me.EmailAddress = emailAddress
        End Sub
    End Class

    <Serializable>
    Public Class Body
        Public Property Text As String
        Public Property Type As BodyType

        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub

        Public Sub New(ByVal text As String, ByVal type As BodyType)
            Me.Text = text
            Me.Type = type
        End Sub
    End Class

    <Serializable>
    Public Class ExtendedProperty
        Public Property Name As PropertyName
        Public Property Value As String

        Public Sub New(ByVal name As PropertyName, ByVal value As String)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    <Serializable>
    Public MustInherit Class Item
        Public Property ItemId As ItemId
        Public Property Subject As String
        Public Property Body As Body
        Public Property HasAttachments As Boolean
        Public Property ExtendedProperties As New List(Of ExtendedProperty)

        Public Overridable ReadOnly Property DisplayName As String
            Get
                Return Subject
            End Get
        End Property

        ''' <summary>The body as text: an HTML body without its tags. Setting it stores a text body.</summary>
        Public Property BodyPlainText As String
            Get
                If Body Is Nothing OrElse Body.Type <> BodyType.Html Then Return Body?.Text
                Return Net.WebUtility.HtmlDecode(Regex.Replace(If(Body.Text, ""), "<[^>]*>", ""))
            End Get
            Set(ByVal value As String)
                Body = New Body(value, BodyType.Text)
            End Set
        End Property
    End Class

    <Serializable>
    Public Class Contact
        Inherits Item

        Public Property GivenName As String
        Public Property Surname As String
        Public Property CompanyName As String
        Public Property BusinessAddress As String
        Public Property BusinessPhone As String
        Public Property Email1Address As String
        Public Property Email1DisplayName As String
        Public Property Email1DisplayAs As String
        Public Property Email1Type As String
        Public Property FileAsMapping As FileAsMapping

        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return (GivenName & " " & Surname).Trim()
            End Get
        End Property
    End Class

    <Serializable>
    Public Class Message
        Inherits Item

        Public Property From As Mailbox
        Public Property ToRecipients As New List(Of Mailbox)
        Public Property ReceivedTime As Date
        Public Property IsRead As Boolean
    End Class

    <Serializable>
    Public Class Task
        Inherits Item

        Public Property StartDate As Date
        Public Property DueDate As Date
        Public Property Owner As String
    End Class

    <Serializable>
    Public Class Appointment
        Inherits Item

        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property Location As String
        Public Property IsAllDayEvent As Boolean
        Public Property IsPrivate As Boolean
        Public Property IsHidden As Boolean
        Public Property ReminderIsSet As Boolean
        Public Property ResponseStatus As ResponseStatus
        Public Property MeetingStatus As MeetingStatus
        Public Property BusyStatus As BusyStatus
        Public Property Recurrence As Recurrence
        Public Property StartTimeZone As TimeZoneDefinition
        Public Property MeetingTimeZone As TimeZone

        ' Number of this occurrence in its series (0 for a single item or a series); the indexes
        ' of the deleted occurrences of a series.
        Friend OccurrenceIndex As Integer
        Friend DeletedOccurrences As New List(Of Integer)

        Public ReadOnly Property InstanceType As InstanceType
            Get
                If OccurrenceIndex > 0 Then Return InstanceType.Occurrence
                Return If(Recurrence Is Nothing, InstanceType.[Single], InstanceType.RecurringMaster)
            End Get
        End Property

        Public ReadOnly Property InstanceKey As String
            Get
                Return ItemId?.Id
            End Get
        End Property

        ''' <summary>Occurrence number index of this series, with its own id, start and end.</summary>
        Friend Function Occurrence(ByVal index As Integer) As Appointment
            Dim start As Date? = Nothing
            If Recurrence IsNot Nothing AndAlso Not DeletedOccurrences.Contains(index) Then start = Recurrence.OccurrenceStart(StartTime, index)
            If Not start.HasValue Then Throw New ServiceRequestException("Occurrence index is out of recurrence range.")
            Dim result As Appointment = StoreData.Copy(Me)
            result.Recurrence = Nothing
            result.OccurrenceIndex = index
            result.StartTime = start.Value
            result.EndTime = start.Value + (EndTime - StartTime)
            result.ItemId = New ItemId(ItemId.Id & ":" & index, ItemId.ChangeKey)
            Return result
        End Function
    End Class

    <Serializable>
    Public Class TimeZoneDefinition
        Public Property Id As String
        Public Property Name As String
    End Class

    <Serializable>
    Public Class TimeOffset
        Public Property Hours As Integer
        Public Property IsNegative As Boolean
    End Class

    <Serializable>
    Public Class TimeZone
        Public Property Offset As New TimeOffset

        Public Sub New(ByVal offsetHours As Integer)
            Offset.Hours = Math.Abs(offsetHours)
            Offset.IsNegative = offsetHours < 0
        End Sub
    End Class

    ''' <summary>A series: the days of Pattern within Range, each at the start time of the series.</summary>
    <Serializable>
    Public Class Recurrence
        Public Property Pattern As RecurrencePattern
        Public Property Range As RecurrenceRange

        Public Sub New(ByVal pattern As RecurrencePattern, ByVal range As RecurrenceRange)
            Me.Pattern = pattern
            Me.Range = range
        End Sub

        Friend Function OccurrenceStart(ByVal seriesStart As Date, ByVal index As Integer) As Date?
            Dim day As Date = Range.StartDate.Date
            Dim count As Integer = 0
            Do While index > 0 AndAlso Range.Includes(day, count)
                If Pattern.Includes(day, Range.StartDate.Date) Then
                    count += 1
                    If count = index Then Return day + seriesStart.TimeOfDay
                End If
                day = day.AddDays(1)
            Loop
            Return Nothing
        End Function
    End Class

    <Serializable>
    Public MustInherit Class RecurrencePattern
        Public Property Interval As Integer = 1

        Friend MustOverride Function Includes(ByVal day As Date, ByVal first As Date) As Boolean
    End Class

    <Serializable>
    Public Class DailyRecurrencePattern
        Inherits RecurrencePattern

        Public Sub New(ByVal interval As Integer)
            Me.Interval = interval
        End Sub

        Friend Overrides Function Includes(ByVal day As Date, ByVal first As Date) As Boolean
            Return (day - first).Days Mod Interval = 0
        End Function
    End Class

    <Serializable>
    Public Class WeeklyRecurrencePattern
        Inherits RecurrencePattern

        Public Property DaysOfWeek As New List(Of DayOfWeek)

        Public Sub New(ByVal interval As Integer, ByVal ParamArray daysOfWeek As DayOfWeek())
            Me.Interval = interval
            Me.DaysOfWeek.AddRange(daysOfWeek)
        End Sub

        Friend Overrides Function Includes(ByVal day As Date, ByVal first As Date) As Boolean
            Dim firstWeek As Date = first.AddDays(-first.DayOfWeek)
            Return DaysOfWeek.Contains(day.DayOfWeek) AndAlso ((day - firstWeek).Days \ 7) Mod Interval = 0
        End Function
    End Class

    <Serializable>
    Public MustInherit Class RecurrenceRange
        Public Property StartDate As Date

        Friend MustOverride Function Includes(ByVal day As Date, ByVal occurrencesBefore As Integer) As Boolean
    End Class

    <Serializable>
    Public Class NumberedRecurrenceRange
        Inherits RecurrenceRange

        Public Property NumberOfOccurrences As Integer

        Public Sub New(ByVal startDate As Date, ByVal numberOfOccurrences As Integer)
            Me.StartDate = startDate
            Me.NumberOfOccurrences = numberOfOccurrences
        End Sub

        Friend Overrides Function Includes(ByVal day As Date, ByVal occurrencesBefore As Integer) As Boolean
            Return occurrencesBefore < NumberOfOccurrences
        End Function
    End Class

    <Serializable>
    Public Class EndDateRecurrenceRange
        Inherits RecurrenceRange

        Public Property EndDate As Date

        Public Sub New(ByVal startDate As Date, ByVal endDate As Date)
            Me.StartDate = startDate
            Me.EndDate = endDate
        End Sub

        Friend Overrides Function Includes(ByVal day As Date, ByVal occurrencesBefore As Integer) As Boolean
            Return day <= EndDate.Date
        End Function
    End Class

End Namespace
