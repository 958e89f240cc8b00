' Checks the storage calls of clsWebService (templates, groups, users table, settings, temporary
' out-of-office users, contacts and calendar appointments) against the Exchange store in the
' folder that EXCHANGE_STUB_DIR names. xUnit builds a new instance for each test, so each test
' gets a new Guid folder, and Dispose deletes it. The constructor also fills the shared cSettings
' and cWS, which the service calls read. Most tests follow the same steps: read the empty store,
' create, read back, then create again with fewer items to show that Create replaces what was
' stored.
Imports Independentsoft.Exchange
Imports Update4to5
Imports Update4to5.DB

' The storage calls of clsWebService on the Exchange stand-in, each test from an empty
' store. The service account's user name holds "@", so it is the service mailbox itself.
Public Class ServiceStorageTests
    Implements IDisposable

    ''' <summary>
    ''' The same address is used for User and for EWSMail.
    ''' </summary>
    Private Const ServiceMailbox As String = "svc@example.test"
    ''' <summary>
    ''' The trailing slash lets later concatenations such as folder &amp; "exchange" and folder
    ''' &amp; "tpl/c.txt" name paths inside this folder.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "storage-" & Guid.NewGuid().ToString("N")) & "/"
    Private ReadOnly ws As clsWebService
    ''' <summary>
    ''' Appointment dates use fixed months and days in the current year, so the expected values are
    ''' built the same way.
    ''' </summary>
    Private ReadOnly year As Integer = Date.Today.Year

    Public Sub New()
        ' Puts the Exchange store under this test's folder, so Dispose removes it together with
        ' the template files.
        Environment.SetEnvironmentVariable("EXCHANGE_STUB_DIR", folder & "exchange")
        INI_StartUpLanguage = "en-US"
        ' cSettings is shared module state. The Settings test later expects the Password, User and
        ' Domain set here to come back from the store.
        cSettings = New Settings With {.User = ServiceMailbox, .Password = "Service#1", .Domain = "example.test", .EWSMail = ServiceMailbox, .ExchangeServer = "127.0.0.1"}
        ws = New clsWebService(cSettings.User, cSettings.Password, cSettings.Domain, False)
        ' Code that reaches the service through the shared cWS uses this same instance.
        cWS = ws
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Checked first because a test may end before anything has created the folder.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Templates_CreateReadListDeleteSingle_UploadReplacesAll()
        Assert.Empty(ws.Service_Template_List_All())
        Assert.Null(ws.Service_Template_Read("a.htm"))
        ' A full path is stored under its file name only: the read through another directory below
        ' finds it, and the listing shows only the name. Reading also drops the HTML markup, so
        ' "<p>Dear <b>@@sn</b></p>" comes back as "Dear @@sn".
        Assert.True(ws.Service_Template_Create("C:\Vorlagen\a.htm", "<p>Dear <b>@@sn</b></p>"))
        Assert.True(ws.Service_Template_Create("b.txt", "Away."))
        ' Sorted because the order in which the listing returns names is not part of the check.
        Assert.Equal({"a.htm", "b.txt"}, ws.Service_Template_List_All().OrderBy(Function(n) n))
        Assert.Equal("Dear @@sn", ws.Service_Template_Read("D:\other\a.htm"))
        Assert.Equal("Away.", ws.Service_Template_Read("b.txt"))

        ' Names match in any case. The second delete finds nothing and returns False.
        Assert.True(ws.Service_Template_Delete_Single("A.HTM"))
        Assert.False(ws.Service_Template_Delete_Single("a.htm"))
        Assert.Equal({"b.txt"}, ws.Service_Template_List_All())
        ' More templates than one page of the search: the upload still removes them all.
        For n As Integer = 1 To 150
            ' The return values are not checked, because only the removal by the later upload
            ' matters here.
            ws.Service_Template_Create("t" & n & ".txt", "Away.")
        Next

        Directory.CreateDirectory(folder & "tpl")
        File.WriteAllText(folder & "tpl/c.txt", "Back soon.")
        ' Service_Template_Upload_All takes its files from DBPath joined with TemplateDir, here
        ' folder & "tpl".
        DBPath = folder
        cSettings.TemplateDir = "tpl"
        ws.Service_Template_Upload_All()
        ' All 151 stored templates are gone, and only the uploaded file remains.
        Assert.Equal({"c.txt"}, ws.Service_Template_List_All())
    End Sub

    <Fact>
    Public Sub Groups_CreateReplacesTheStoredGroups_TemplateCutToFileName()
        Assert.Empty(ws.Service_Group_Read_All())
        Dim groups As New List(Of GroupInfo) From {
            New GroupInfo With {.Id = 1, .Groupname = "Sales", .OOFTemplate = "C:\Vorlagen\sales.htm", .Priority = 2, .PublicFolder = "Absences", .PublicFolderIsRessourceMailbox = True},
            New GroupInfo With {.Id = 2, .Groupname = "Staff", .OOFTemplate = "staff.txt", .Priority = 1}}
        Assert.True(ws.Service_Group_Create(groups))
        ' Each group is joined into one string for comparison. The path in OOFTemplate comes back
        ' as "sales.htm". The unset PublicFolder of the second group reads as empty, shown by
        ' "||", and its flag reads as False.
        Assert.Equal({"1|Sales|sales.htm|2|Absences|True", "2|Staff|staff.txt|1||False"},
                     ws.Service_Group_Read_All().Select(Function(g) String.Join("|", g.Id, g.Groupname, g.OOFTemplate, g.Priority, g.PublicFolder, g.PublicFolderIsRessourceMailbox)))

        ' Storing only the second group leaves only that group, so Create replaces the list and
        ' does not append to it.
        Assert.True(ws.Service_Group_Create(groups.Skip(1).ToList()))
        Assert.Equal({"Staff"}, ws.Service_Group_Read_All().Select(Function(g) g.Groupname))
    End Sub

    <Fact>
    Public Sub UsersTable_CreateReplacesTheStoredUsers()
        Assert.Empty(ws.Service_UsersTable_Read_All())
        Dim users As New List(Of UsersTableReader) From {
            New UsersTableReader With {.Usr_id = "1", .Username = "aberg", .Language = "en", .ShowForwardPanel = True, .ShowOnlyThisGrp = "Sales"},
            New UsersTableReader With {.Usr_id = "2", .Username = "bkurz", .Language = "de", .ShowDateButton = True, .ShowHideGrpMnu = True}}
        Assert.True(ws.Service_UsersTable_Create(users))
        ' Flags that were not set read back as False, and the unset ShowOnlyThisGrp of the second
        ' user reads as an empty string at the end.
        Assert.Equal({"1|aberg|en|True|False|False|Sales", "2|bkurz|de|False|True|True|"},
                     ws.Service_UsersTable_Read_All().Select(Function(u) String.Join("|", u.Usr_id, u.Username, u.Language, u.ShowForwardPanel, u.ShowDateButton, u.ShowHideGrpMnu, u.ShowOnlyThisGrp)))

        Assert.True(ws.Service_UsersTable_Create(users.Take(1).ToList()))
        Assert.Equal({"aberg"}, ws.Service_UsersTable_Read_All().Select(Function(u) u.Username))
    End Sub

    <Fact>
    Public Sub Settings_CreateThenRead_RestoresThem_NoneStoredReadsFalse()
        ' With nothing stored, Read returns False instead of throwing.
        Assert.False(ws.Service_Settings_Read())
        With cSettings
            .Name = "Helpdesk"
            .MailPass = "Mail#1"
            .TemplateDir = "C:\Vorlagen"
            .DEFSubject_EN = New List(Of String) From {"Holiday", "Training"}
        End With
        Assert.True(ws.Service_Settings_Create())
        ' A second Create over existing settings also succeeds.
        Assert.True(ws.Service_Settings_Create())

        ' Only EWSMail is kept, so every other asserted value must come back from the store.
        cSettings = New Settings With {.EWSMail = ServiceMailbox}
        Assert.True(ws.Service_Settings_Read())
        ' The list DEFSubject_EN comes back with its items in their original order.
        Assert.Equal({"Helpdesk", "Service#1", "Mail#1", ServiceMailbox, "example.test", "C:\Vorlagen", "Holiday|Training"},
                     {cSettings.Name, cSettings.Password, cSettings.MailPass, cSettings.User, cSettings.Domain, cSettings.TemplateDir, String.Join("|", cSettings.DEFSubject_EN)})
    End Sub

    <Fact>
    Public Sub TempOofUsers_CreateReplacesTheStoredList()
        Assert.Empty(ws.Service_TempOofUsers_Read_All())
        Assert.True(ws.Service_TempOofUsers_Create(New List(Of String) From {"aberg@example.test", "bkurz@example.test"}))
        Assert.Equal({"aberg@example.test", "bkurz@example.test"}, ws.Service_TempOofUsers_Read_All())
        ' An empty list clears the stored users.
        Assert.True(ws.Service_TempOofUsers_Create(New List(Of String)))
        Assert.Empty(ws.Service_TempOofUsers_Read_All())
    End Sub

    ' A second Create for the same address updates that contact instead of adding one.
    <Fact>
    Public Sub Contacts_CreateRead_SecondCreateUpdates_UnknownReadsNothing()
        ' An address with no contact gives Nothing.
        Assert.Null(ws.Service_Contact_Read("jdoe@example.test"))
        Dim user As New User("jdoe") With {.Mail = "jdoe@example.test", .givenName = "John", .sn = "Doe", .DisplayName = "Doe, John", .TelephoneNumber = "+49 30 1234", .MemberOf = {"CN=Sales", "CN=Staff"}}
        ' Index 15 of xData is stored and read back like the named fields.
        user.xData(15) = "Berlin"
        Assert.True(ws.Service_Contact_Create(user))
        ' The address is matched in any case.
        Dim stored As User = ws.Service_Contact_Read("JDOE@example.test")
        Assert.Equal({"jdoe", "John", "Doe", "Doe, John", "+49 30 1234", "Berlin", "CN=Sales|CN=Staff"},
                     {stored.Login, stored.givenName, stored.sn, stored.DisplayName, stored.TelephoneNumber, stored.xData(15), String.Join("|", stored.MemberOf)})

        user.sn = "Doe-Smith"
        Assert.True(ws.Service_Contact_Create(user))
        Dim updated As User = ws.Service_Contact_Read("jdoe@example.test")
        Assert.Equal("Doe-Smith", updated.sn)
        ' The same ExchangeID shows that the contact was changed in place.
        Assert.Equal(stored.ExchangeID, updated.ExchangeID)
    End Sub

    ' A single absence (10 to 20 March) and a series (3 weekly days from 1 June) in the service
    ' calendar: read per user, per date, by id; an occurrence and a whole entry deleted.
    <Fact>
    Public Sub Appointments_CreateSingleAndSeries_GetForUserForDateById_Delete()
        Dim holiday As UserPropertiesInfo = Absence("jdoe", New Date(year, 3, 10), New Date(year, 3, 20))
        holiday.CategoryID = 4
        holiday.Notes = "Holiday"
        ' Nothing as the recurrence stores one single appointment.
        Assert.True(ws.Service_Appointment_Create(holiday, Nothing))
        Dim training As UserPropertiesInfo = Absence("asmith", New Date(year, 6, 1), New Date(year, 6, 1))
        ' The series repeats every 7 days for 3 occurrences, which gives the three start dates
        ' checked below.
        Assert.True(ws.Service_Appointment_Create(training, New Recurrence(New DailyRecurrencePattern(7), New NumberedRecurrenceRange(New Date(year, 6, 1), 3))))

        Dim one As UserPropertiesInfo = ws.Service_Appointments_Get("jdoe").Single()
        ' Reading per user puts the mail address into SAMAccountName, while GetByExchangeID below
        ' returns the login.
        Assert.Equal({"jdoe@example.test", "4", "Holiday"}, {one.SAMAccountName, CStr(one.CategoryID), one.Notes})
        ' The stored end is midnight after the last day, and reading per user reports the day
        ' before as To. GetByExchangeID returns the raw end.
        Assert.Equal({New Date(year, 3, 10), New Date(year, 3, 19)}, {one.From, one.To})
        Dim series As List(Of UserPropertiesInfo) = ws.Service_Appointments_Get("asmith")
        ' The series is expanded into one entry per occurrence, and each entry starts and ends on
        ' the same day.
        Assert.Equal({New Date(year, 6, 1), New Date(year, 6, 8), New Date(year, 6, 15)}, series.Select(Function(a) a.From))
        Assert.Equal(series.Select(Function(a) a.From), series.Select(Function(a) a.To))
        ' An empty user name returns everyone's entries: 1 single plus 3 occurrences gives 4.
        Assert.Equal(4, ws.Service_Appointments_Get("").Count)

        ' A date nine days before the single absence finds only that absence. A date two weeks
        ' before the series finds only its first occurrence.
        Assert.Equal({"jdoe@example.test"}, ws.Service_Appointments_Get_ForSpecificDate(New Date(year, 3, 1)).Select(Function(a) a.SAMAccountName))
        Assert.Equal({New Date(year, 6, 1)}, ws.Service_Appointments_Get_ForSpecificDate(New Date(year, 5, 15)).Select(Function(a) a.From))

        Dim byId As UserPropertiesInfo = ws.Service_Appointment_GetByExchangeID(one.ExchangeID)
        Assert.Equal({"jdoe", "Holiday", "4", "True", one.ExchangeID}, {byId.SAMAccountName, byId.Notes, CStr(byId.CategoryID), CStr(byId.OutOfOffice), byId.ExchangeID})
        Assert.Equal({New Date(year, 3, 10), New Date(year, 3, 20)}, {byId.From, byId.To})
        ' An unknown id throws a plain Exception, because Assert.Throws demands that exact type.
        Assert.Throws(Of Exception)(Function() ws.Service_Appointment_GetByExchangeID("unknown"))

        ' Reading a series stops at its first deleted occurrence.
        ws.Service_Appointment_Delete(series(1).ExchangeID)
        ' Of the three dates, only the first is left after the second is deleted.
        Assert.Equal({New Date(year, 6, 1)}, ws.Service_Appointments_Get("asmith").Select(Function(a) a.From))
        ws.Service_Appointment_Delete(one.ExchangeID)
        Assert.Empty(ws.Service_Appointments_Get("jdoe"))
        ' Deleting an id that is already deleted throws.
        Assert.Throws(Of Exception)(Sub() ws.Service_Appointment_Delete(one.ExchangeID))
    End Sub

    ' The absence 10 to 20 March (ending 20 March 00:00) against new absences: the first search
    ' that finds it wins (inner, outer, left, right); one that ends exactly at the start is no
    ' conflict, nor is another user's.
    <Fact>
    Public Sub Conflicts_InnerOuterLeftRight_EdgeAndOtherUserAreNone()
        Assert.True(ws.Service_Appointment_Create(Absence("jdoe", New Date(year, 3, 10), New Date(year, 3, 20)), Nothing))

        ' The four new ranges lie inside the stored absence, span it, overlap its start, and
        ' overlap its end.
        For Each other As Date() In New Date()() {New Date() {New Date(year, 3, 12), New Date(year, 3, 15)},
                                                  New Date() {New Date(year, 3, 5), New Date(year, 3, 25)},
                                                  New Date() {New Date(year, 3, 8), New Date(year, 3, 12)},
                                                  New Date() {New Date(year, 3, 15), New Date(year, 3, 25)}}
            Dim found As UserPropertiesInfo = ws.Service_Appointment_GetConflicts(Absence("jdoe", other(0), other(1))).Single()
            ' A conflict is reported like a per-user read, with To one day before the stored end.
            Assert.Equal({New Date(year, 3, 10), New Date(year, 3, 19)}, {found.From, found.To})
        Next
        Assert.Empty(ws.Service_Appointment_GetConflicts(Absence("jdoe", New Date(year, 3, 20), New Date(year, 3, 25))))
        Assert.Empty(ws.Service_Appointment_GetConflicts(Absence("bkurz", New Date(year, 3, 12), New Date(year, 3, 15))))
    End Sub

    ''' <summary>
    ''' Builds an out-of-office entry with a fixed Id of 1 and a mail address made from the login,
    ''' for both Create and the conflict search.
    ''' </summary>
    Private Shared Function Absence(ByVal login As String, ByVal from As Date, ByVal [to] As Date) As UserPropertiesInfo
        Return New UserPropertiesInfo With {.Id = 1, .SAMAccountName = login, .eMail = login & "@example.test", .From = from, .To = [to], .OutOfOffice = True}
    End Function

End Class
