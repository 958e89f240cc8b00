' Wraps one shared OleDb connection in module-level state and builds every database task here on
' it: reading the stored schema version, upgrading an older schema through a chain of numbered
' steps, loading Preferences row 1 into cSettings, and a few parameterized lookups and deletes.
' ConnectDb has to run first, because GetConnection dereferences the stored connection and opens
' it on demand. All other members reach the database through GetConnection, except
' MakeDataBaseUpdate, which takes its connection from connProvider. ReadSettings reads by name
' many columns that only the upgrade steps add, so on an older file it throws unless
' MakeDataBaseUpdate has already run.
Imports System.Data.OleDb

Module OofDb

    ''' <summary>
    ''' Holds the string given to ConnectDb; only ConnectDb reads or writes it in this module.
    ''' </summary>
    Private _connString As String
    ''' <summary>
    ''' Single connection shared by every caller of GetConnection. ConnectDb creates it unopened,
    ''' GetConnection opens it lazily, and nothing in this module closes it.
    ''' </summary>
    Private _connection As OleDbConnection

    ''' <summary>
    ''' Stores the string and creates the connection object without opening it, so an unreachable
    ''' database only shows up on the first GetConnection call. A malformed string makes the
    ''' OleDbConnection constructor throw, and the bare Throw rethrows it with its original stack.
    ''' </summary>
    Public Sub ConnectDb(ByVal connectionString As String)
        _connString = connectionString
        Try
            _connection = New OleDbConnection(_connString)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Function GetConnection() As OleDbConnection
        ' Any state other than Open triggers Open, so callers never open the connection
        ' themselves. Calling this before ConnectDb dereferences Nothing and throws a
        ' NullReferenceException.
        If _connection.State <> ConnectionState.Open Then
            _connection.Open()
        End If
        Return _connection
    End Function


    Public Function GetIdentity() As Integer
        Try

            Dim command = New OleDbCommand("SELECT @@IDENTITY", GetConnection())

            ' The query runs twice, once for the DBNull test and again for the value that is
            ' converted with CInt.
            If command.ExecuteScalar() IsNot DBNull.Value Then
                Return CInt(command.ExecuteScalar())
            Else
                Return 0
            End If
        Catch ex As Exception
            TraceUtils.WriteLine("MBox GetIdentity oofdb")
            MessageBox.Show(ex.ToString())
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads DBVersion from Preferences row 1 on the shared connection. With no matching row the
    ''' loop never runs and 0 is returned. When ExecuteReader throws, the message box is shown and
    ''' Exit Function returns the Integer default, which is also 0.
    ''' </summary>
    Public Function GetDBVersion() As Integer

        Dim Command As New OleDb.OleDbCommand
        Command.CommandText = "SELECT * FROM Preferences WHERE id=1"
        Command.Connection = GetConnection()
        Dim dbVersion As Integer
        Dim rdr2 As OleDb.OleDbDataReader
        Try
            rdr2 = Command.ExecuteReader
        Catch ex As System.Exception
            TraceUtils.WriteLine("MBox GetDBVersion oofdb")
            MessageBox.Show(ex.ToString)
            Exit Function
        End Try

        ' If several rows matched, the last one read would win; the id filter keeps this to row 1.
        While rdr2.Read()
            dbVersion = ZahlAuslesen(rdr2("DBVersion"))
        End While
        ' The reader is not in a Using block, so this Close is what frees the shared connection
        ' for the next command.
        rdr2.Close()

        Return dbVersion

    End Function

    ''' <summary>
    ''' Reads DBVersion and the two stored passwords from Preferences row 1 once, then runs in
    ''' ascending order every upgrade step whose guard the starting version meets. Each step writes
    ''' its own target number into dbVersion as its last statement, so the value on disk tracks the
    ''' last step that got that far. Example: a stored version of 25 runs the steps guarded by &lt;=
    ''' 25 through &lt;= 29 and ends at 30, while a stored 30 or higher runs none. When a step's
    ''' outer Catch fires, the sub ends and the previous version stays on disk, so that step repeats
    ''' on the next call.
    ''' </summary>
    Public Sub MakeDataBaseUpdate()
        Try
            Dim Command As New OleDb.OleDbCommand
            Dim rdr As OleDb.OleDbDataReader

            Command.CommandText = "SELECT * FROM Preferences WHERE id=1"
            ' The upgrade takes its connection from connProvider.GetConnection rather than this
            ' module's GetConnection, and this one command object is reused for every statement in
            ' every step.
            Command.Connection = connProvider.GetConnection

            Dim dbvers As Integer

            Try
                ' If even the version read fails, the upgrade is abandoned before any step runs.
                rdr = Command.ExecuteReader
            Catch ex As System.Exception
                TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 1: " & ex.ToString)
                Exit Sub
            End Try
            ' Both passwords are captured here, before any step runs; the <= 7 and <= 14 steps
            ' rewrite the stored values from these copies, not from the current row.
            Dim adminPass, passWord As String
            adminPass = String.Empty
            passWord = String.Empty
            ' Should several rows come back, the last values win. With no row, all three keep
            ' their initial values, and dbvers stays 0.
            While rdr.Read()
                dbvers = ZahlAuslesen(rdr("DBVersion"))
                adminPass = auslesen(rdr("Adminpass"))
                passWord = auslesen(rdr("PassWord"))
            End While
            ' Closed before any step runs, because the same command executes every later
            ' statement.
            rdr.Close()

            ' Only an exact 1 enters this first step. A version of 0, for example when row 1 is
            ' missing, skips it but still enters every later step.
            If dbvers = 1 Then
                ' Update 2 => 3
                Try
                    Command.Connection = connProvider.GetConnection
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN SetPublic BIT"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Alter Table Preferences ADD COLUMN Publicfolder TEXT(255) NULL"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Alter Table Preferences ADD COLUMN PublicText TEXT(255) NULL"
                    Command.ExecuteNonQuery()
                    ' The version bump and the PublicText seed for row 1 share one UPDATE, the
                    ' last statement of this step.
                    Command.CommandText = "Update Preferences Set dbVersion= 2, PublicText = '@@sn, @@givenName' WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 2: " + ex.ToString)
                    Exit Sub
                End Try

            End If


            ' The <= guard, rather than =, lets a database that has just finished the previous
            ' step go straight into this one, because dbvers is never re-read between steps.
            If dbvers <= 2 Then
                ' Update 3 => 4
                Try
                    Command.Connection = connProvider.GetConnection
                    ' These Users columns and the UserProperties flag are added without defaults
                    ' or follow-up updates.
                    Command.CommandText = "ALTER TABLE Users ADD COLUMN ShowFwdPnl BIT"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Alter Table Users ADD COLUMN ShowDateBtn BIT"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Alter Table Users ADD COLUMN ShowHideGrpMnu BIT"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Alter Table Users ADD COLUMN ShowOnlyThisGrp TEXT(255) NULL"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Alter Table UserProperties ADD COLUMN fwdInfoOnly BIT"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set dbVersion= 3 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 3: " + ex.ToString)
                    Exit Sub
                End Try

            End If


            ' Adds the SetLocal flag and the two name columns that other code reads from
            ' UserProperties.
            If dbvers <= 3 Then
                ' Update 4 => 5
                Try
                    Command.Connection = connProvider.GetConnection
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN SetLocal BIT"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "ALTER TABLE UserProperties ADD COLUMN givenName Text(255)"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "ALTER TABLE UserProperties ADD COLUMN sn Text(255)"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set dbVersion= 4 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 4: " + ex.ToString)
                    Exit Sub
                End Try
            End If


            ' The new flag is set to True for row 1 before the version is raised to 5.
            If dbvers <= 4 Then
                'Update 5 => 6
                Try
                    Command.Connection = connProvider.GetConnection
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN CreateDateOnSave BIT"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set CreateDateOnSave = True WHERE id = 1"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set dbVersion= 5 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 5: " + ex.ToString)
                    Exit Sub
                End Try
            End If


            ' This step and the next have no Try of their own, so a failure falls to the outer
            ' Catch at the end of the sub, which logs it and ends the upgrade with dbVersion still
            ' at 5 or 6.
            If dbvers <= 5 Then
                'Update 6 => 7
                Command.Connection = connProvider.GetConnection
                ' COUNTER makes ID an auto-incrementing column. The table is created with only
                ' that column, and the two text columns are added afterwards.
                Command.CommandText = "Create Table ADGroupUser(ID COUNTER)"
                Command.ExecuteNonQuery()
                Command.CommandText = "Alter Table ADGroupUser ADD COLUMN ADGroup TEXT(255) NULL"
                Command.ExecuteNonQuery()
                Command.CommandText = "Alter Table ADGroupUser ADD COLUMN ADUser TEXT(255) NULL"
                Command.ExecuteNonQuery()
                Command.CommandText = "Update Preferences Set dbVersion= 6 WHERE id = 1"
                Command.ExecuteNonQuery()

            End If

            If dbvers <= 6 Then
                'Update 7 => 8
                Command.Connection = connProvider.GetConnection
                Command.CommandText = "Alter Table UserProperties ADD Category TEXT(255) NULL"
                Command.ExecuteNonQuery()
                Command.CommandText = "Alter Table UserProperties ADD COLUMN OutOfOffice BIT"
                Command.ExecuteNonQuery()
                ' There is no WHERE clause, so every existing UserProperties row gets -1, which is
                ' the engine's stored value for true in a BIT column.
                Command.CommandText = "Update UserProperties Set OutOfOffice = -1 "
                Command.ExecuteNonQuery()
                Command.CommandText = "Update Preferences Set dbVersion= 7 WHERE id = 1"
                Command.ExecuteNonQuery()
            End If

            If dbvers <= 7 Then
                'Update 8 => 9
                Try
                    ' Encrypts the Adminpass value read at the start of the sub and writes the
                    ' result back. Because the UPDATE comes before the version bump, a failure
                    ' between the two leaves the new value stored, and the next run passes that
                    ' stored value through PassWord_Crypt again.
                    Dim myCrypt As New CryptEncrypt
                    Dim adminpassword As String = String.Empty
                    adminpassword = adminPass
                    adminpassword = myCrypt.PassWord_Crypt(adminpassword)
                    Command.Connection = connProvider.GetConnection
                    ' OleDb binds ? placeholders by position, so the name given to AddWithValue is
                    ' not what matches the value to the placeholder.
                    Command.CommandText = "Update Preferences Set Adminpass=? WHERE id = 1"
                    ' If replaces a Nothing result from PassWord_Crypt with an empty string, so
                    ' the parameter always carries a value.
                    Command.Parameters.AddWithValue("@Adminpass", If(adminpassword, String.Empty))
                    Command.ExecuteNonQuery()
                    ' The command is reused right away. The following statements have no
                    ' placeholder, and without Clear this parameter would still be attached to
                    ' them.
                    Command.Parameters.Clear()
                    Command.CommandText = "Update Preferences Set dbVersion= 8 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 6: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            If dbvers <= 8 Then
                Try
                    'Update 9 => 10
                    Command.Connection = connProvider.GetConnection
                    ' Square brackets quote the column name. Row 1 then gets 0 for this flag and
                    ' the dd.MM.yyyy date pattern as its format string.
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN [Multiserver] BIT"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set Multiserver = 0 WHERE id = 1"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN DFormatStr Text(255)"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set DFormatStr = 'dd.MM.yyyy'WHERE id = 1"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set dbVersion= 9 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 7: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            If dbvers <= 9 Then
                Try
                    'Update 10 => 11
                    Command.Connection = connProvider.GetConnection
                    ' These flags are declared NOT NULL with a false default, unlike the plain BIT
                    ' columns added by earlier steps.
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowEMailAccess YESNO NOT NULL DEFAULT false"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowEMailAccessGroup Text(255)"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set dbVersion= 10 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 8: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            If dbvers <= 10 Then
                Try
                    'Update 11 => 12
                    Command.Connection = connProvider.GetConnection
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowWorkflow YESNO NOT NULL DEFAULT false"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set dbVersion= 11 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 9: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            ' This step and the next do not assign Command.Connection again; they run on the
            ' connection already set on the reused command.
            If dbvers <= 11 Then
                Try
                    'Update 12 => 13
                    Try
                        Command.CommandText = "ALTER TABLE `Userproperties` DROP COLUMN `tempoof`"
                        Command.ExecuteNonQuery()
                    Catch ex2 As Exception
                    End Try
                    Command.CommandText = "ALTER TABLE `Userproperties` ADD COLUMN `CategoryID` LONG DEFAULT 0"
                    Command.ExecuteNonQuery()
                    ' Only rows whose Category text is exactly 'Sonstiges/Other' are changed here.
                    Command.CommandText = "Update `Userproperties` Set CategoryID= 5 WHERE Category = 'Sonstiges/Other'"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set dbVersion= 12 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 10: " + ex.ToString)
                    Exit Sub
                End Try
            End If
            If dbvers <= 12 Then
                Try
                    'Update 13 => 14
                    Try
                        ' Renames the table so that its suffix uses a hyphen. A failure, for
                        ' example when the old name is absent, is swallowed, and the version still
                        ' moves to 13.
                        Command.CommandText = "ALTER TABLE `DEF_Aufgabenansicht_Workflow_en_EN` RENAME TO `DEF_Aufgabenansicht_Workflow_en-EN`"
                        Command.ExecuteNonQuery()
                    Catch ex2 As Exception
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 13 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 11: " + ex.ToString)
                    Exit Sub
                End Try
            End If
            If dbvers <= 13 Then
                Try
                    'Update 14 => 15
                    Command.Connection = connProvider.GetConnection
                    ' Both font settings are stored as text; ReadSettings copies them into
                    ' cSettings and into myFontFace and myFontSize when they are not empty.
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN FontFace Text(255)"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN Fontsize Text(255)"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set dbVersion= 14 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 12: " + ex.ToString)
                    Exit Sub
                End Try
            End If
            ' Rewrites [PassWord] from the value captured at the start through PassWord_Crypt, in
            ' the same order as the <= 7 step. A failure in the ALTERs that follow leaves the
            ' rewritten password stored, and the next run encrypts that stored value again.
            If dbvers <= 14 Then
                Try
                    'Update 15 => 16
                    Dim myCrypt As New CryptEncrypt
                    Dim cryptedPassword As String = String.Empty
                    cryptedPassword = passWord
                    cryptedPassword = myCrypt.PassWord_Crypt(cryptedPassword)

                    Command.Connection = connProvider.GetConnection
                    ' [PassWord] is bracketed because PASSWORD is a reserved word in the engine's
                    ' SQL.
                    Command.CommandText = "Update Preferences Set [PassWord]=? WHERE id = 1"
                    Command.Parameters.AddWithValue("@PassWord", If(cryptedPassword, String.Empty))
                    Command.ExecuteNonQuery()
                    Command.Parameters.Clear()

                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowTimeline YESNO NOT NULL DEFAULT false"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN Fontcolor Text(255)"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set dbVersion= 15 WHERE id = 1"
                    Command.ExecuteNonQuery()

                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 15: " + ex.ToString)
                    Exit Sub
                End Try
            End If
            ' This step has no inner Try, so if either subject table already exists, the CREATE
            ' fails, the sub ends, and the version stays at 15.
            If dbvers <= 15 Then
                Try
                    'update 16 => 17
                    Command.Connection = connProvider.GetConnection
                    Command.CommandText = "CREATE TABLE `DEF_Subject_de-DE` (`Subject` TEXT(255))"
                    Command.ExecuteNonQuery()
                    ' The primary key goes on the single Subject column in a separate ALTER, so
                    ' inserting the same subject twice into one table fails.
                    Command.CommandText = "ALTER TABLE `DEF_Subject_de-DE` ADD PRIMARY KEY (Subject)"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "INSERT INTO `DEF_Subject_de-DE` (`Subject`) VALUES('Urlaub')"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "INSERT INTO `DEF_Subject_de-DE` (`Subject`) VALUES('Schulung')"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "CREATE TABLE `DEF_Subject_en-EN` (`Subject` TEXT(255))"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "ALTER TABLE `DEF_Subject_en-EN` ADD PRIMARY KEY (Subject)"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "INSERT INTO `DEF_Subject_en-EN` (`Subject`) VALUES('Holiday')"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "INSERT INTO `DEF_Subject_en-EN` (`Subject`) VALUES('Training')"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "ALTER TABLE Preferences ADD COLUMN SubjectOnlyFromList YESNO NOT NULL DEFAULT false"
                    Command.ExecuteNonQuery()
                    Command.CommandText = "Update Preferences Set dbVersion= 16 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 16: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            ' From here on, the ALTERs sit in an inner Try that only logs. A column left over from
            ' an earlier partial run then costs only a log line, and the version bump still runs.
            If dbvers <= 16 Then
                Try
                    '17 => 18
                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN ResetAccount Text(255)"
                        Command.ExecuteNonQuery()
                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 17a: " + ex.ToString)
                    End Try

                    Command.CommandText = "Update Preferences Set dbVersion= 17 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 17: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            If dbvers <= 17 Then
                Try
                    '18 => 19
                    Command.Connection = connProvider.GetConnection
                    ' Any failure inside this inner block skips the rest of its statements, yet
                    ' the version is still raised to 18 below, so later calls do not retry the
                    ' skipped statements.
                    Try
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN ExServerversion Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN ExAdd2003 Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN ExAdd2007 Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN ExAdd2010 Text(255)"
                        Command.ExecuteNonQuery()
                        ' The reused command switches to a SELECT so the old flag can be read
                        ' before its column is dropped further down.
                        Command.CommandText = "SELECT * FROM Preferences WHERE id=1"
                        Command.Connection = connProvider.GetConnection
                        Try
                            ' This Catch ends the whole sub without raising the version, so this
                            ' step repeats on the next call.
                            rdr = Command.ExecuteReader
                        Catch ex As System.Exception
                            TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 17: " + ex.ToString)
                            Exit Sub
                        End Try
                        Dim tmpIsExchange2007 As Boolean = False
                        While rdr.Read()
                            ' CBool of a DBNull value throws; that lands in the 18a Catch, which
                            ' skips the rest of this step but still raises the version.
                            tmpIsExchange2007 = CBool(rdr("IsExchange2007"))
                        End While
                        ' The reader has to be closed here, because the same command cannot
                        ' execute again while its reader is open.
                        rdr.Close()
                        Dim tmpSrvVers As String = String.Empty
                        ' Example: a stored flag of true writes '2007' into ExServerversion, and
                        ' false writes '2003'.
                        If tmpIsExchange2007 Then
                            tmpSrvVers = "2007"
                        Else
                            tmpSrvVers = "2003"
                        End If

                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN ResetOnResetAccount BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN TemplateDir Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN SaveOOFState BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN MailLogsOverMail BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN MailServer Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN MailUser Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN MailPass Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN MailTo Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN MailFrom Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN MailSubject Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowScheduled BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowDateTemplate BIT"
                        Command.ExecuteNonQuery()

                        ' One UPDATE seeds all the new columns for row 1. tmpSrvVers can only be
                        ' one of two fixed literals, so the concatenation inserts only '2007' or
                        ' '2003'.
                        Command.CommandText = "Update Preferences Set [ResetOnResetAccount]=0, [AllowScheduled]=0, [AllowDateTemplate]=0, [TemplateDir]='Vorlagen', [SaveOOFState]=1, [MailLogsOverMail]=0, [ExServerversion]='" & tmpSrvVers & "', [ExAdd2003]='Exchange', [ExAdd2007]='Exchange', [ExAdd2010]='OWA' WHERE id = 1"
                        Command.ExecuteNonQuery()
                        ' The old flag column is dropped only after its value has been copied into
                        ' ExServerversion above; reversing the order would lose it.
                        Command.CommandText = "ALTER TABLE Preferences DROP COLUMN IsExchange2007"
                        Command.ExecuteNonQuery()

                        'For Notes-Extension
                        Command.CommandText = "ALTER TABLE UserProperties ADD COLUMN NoteXtnd MEMO"
                        Command.ExecuteNonQuery()

                        ' TFrom and TTo are limited to 10 characters, unlike the other text
                        ' columns, which take 255.
                        Command.CommandText = "Alter Table UserProperties ADD COLUMN TFrom TEXT(10) NULL"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "Alter Table UserProperties ADD COLUMN TTo TEXT(10) NULL"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "Alter Table UserProperties ADD COLUMN Template TEXT(255) NULL"
                        Command.ExecuteNonQuery()

                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 18a: " + ex.ToString)
                        ' Closes the reader if the failure happened while it was open, so the
                        ' version UPDATE below can run on the same command.
                        If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then rdr.Close()
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 18 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 18: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            ' Follows the pattern of the step above: add columns, read an old flag, copy it into
            ' the new columns, then drop the old column.
            If dbvers <= 18 Then
                Try
                    '19 => 20
                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2003FBA BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2007FBA BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2010FBA BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2003SSL BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2007SSL BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2010SSL BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN HideCategoryMail Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowDelegateAccess BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN GroupDelegate Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN DelayTime Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "SELECT * FROM Preferences WHERE id=1"
                        Command.Connection = connProvider.GetConnection
                        Try
                            ' As in the step above, a failure here ends the sub without raising
                            ' the version.
                            rdr = Command.ExecuteReader
                        Catch ex As System.Exception
                            TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 18: " + ex.ToString)
                            Exit Sub
                        End Try
                        Dim tmpUseSSL As Boolean = False
                        While rdr.Read()
                            ' Convert.ToBoolean throws on DBNull, which sends control to the 19a
                            ' Catch; the version is still raised to 19.
                            tmpUseSSL = Convert.ToBoolean(rdr("UseSSL"))
                        End While
                        rdr.Close()

                        ' Concatenating a Boolean yields True or False, which the SQL reads as a
                        ' boolean literal. Example: a stored UseSSL of true sets all three SSL
                        ' columns to True and DelayTime to '5' for row 1.
                        Command.CommandText = "Update Preferences Set [useEx2003SSL]=" & tmpUseSSL & ", [useEx2007SSL]=" & tmpUseSSL & ", [useEx2010SSL]=" & tmpUseSSL & ", [DelayTime]='5' WHERE id = 1"
                        Command.ExecuteNonQuery()
                        ' UseSSL is dropped only after its value has been copied into the three
                        ' new columns.
                        Command.CommandText = "ALTER TABLE Preferences DROP COLUMN UseSSL"
                        Command.ExecuteNonQuery()
                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 19a: " + ex.ToString)
                        If rdr IsNot Nothing AndAlso Not rdr.IsClosed Then rdr.Close()
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 19 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 19: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            ' Adds two flags with no seed values, so ReadSettings reads whatever the engine stores
            ' for rows that existed before.
            If dbvers <= 19 Then
                Try
                    '20 => 21
                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkGalForFwd BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkForceIntExtAtreset BIT"
                        Command.ExecuteNonQuery()
                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 20a: " + ex.ToString)
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 20 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 20: " + ex.ToString)
                    Exit Sub
                End Try
            End If
            ' Adds DelegateConfig and seeds row 1 with it in the same inner Try, so a failed ADD
            ' also skips the seed.
            If dbvers <= 20 Then
                Try
                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN [DelegateConfig] Text(255)"
                        Command.ExecuteNonQuery()
                        ' ReadSettings copies this six-part, semicolon-separated value into
                        ' cSettings.DelegateConfig unchanged.
                        Command.CommandText = "Update Preferences Set [DelegateConfig]='3;3;3;3;3;3' WHERE id = 1"
                        Command.ExecuteNonQuery()
                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 21a: " + ex.ToString)
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 21 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 21: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            ' Adds seven flags in one inner Try. If one ADD fails, the ones after it are skipped,
            ' but the version still reaches 22.
            If dbvers <= 21 Then
                Try
                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkAllowTask BIT"
                        Command.ExecuteNonQuery()

                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkAllowCalendar BIT"
                        Command.ExecuteNonQuery()

                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkShowADPickerBn BIT"
                        Command.ExecuteNonQuery()

                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkShowCNOUSelector BIT"
                        Command.ExecuteNonQuery()

                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkShowADGroupSelector BIT"
                        Command.ExecuteNonQuery()

                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkShowOUSelector BIT"
                        Command.ExecuteNonQuery()

                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkUseHTMFormat BIT"
                        Command.ExecuteNonQuery()

                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 22a: " + ex.ToString)
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 22 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 22: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            ' Adds a single flag; its failure is only logged, and the version moves to 23 either
            ' way.
            If dbvers <= 22 Then
                Try
                    '23 => 24
                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkUseADPickerForward BIT"
                        Command.ExecuteNonQuery()
                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 23a: " + ex.ToString)
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 23 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 23: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            ' Adds a single flag; its failure is only logged, and the version moves to 24 either
            ' way.
            If dbvers <= 23 Then
                Try
                    '24 => 25
                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkResetOofRules BIT"
                        Command.ExecuteNonQuery()
                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 24a: " + ex.ToString)
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 24 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 24: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            If dbvers <= 24 Then
                Try
                    '25 => 26
                    Command.Connection = connProvider.GetConnection
                    Try
                        ' The column gets a default of 2, and then every existing row is set to 2
                        ' explicitly, so old rows end up with that value whatever the ADD left in
                        ' them.
                        Command.CommandText = "ALTER TABLE UserProperties ADD COLUMN extSend Int Default 2"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "Update UserProperties Set extSend= 2"
                        Command.ExecuteNonQuery()
                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 25a: " + ex.ToString)
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 25 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 25: " + ex.ToString)
                    Exit Sub
                End Try
            End If



            ' The inner failure here is logged with the same 25a tag as the step before, so a log
            ' line with that tag can come from either step.
            If dbvers <= 25 Then
                Try

                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkShowCalendarOptions BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN chkSendDelegateReport BIT"
                        Command.ExecuteNonQuery()

                        ' Like extSend in the step above, AppointmentType gets a default and then
                        ' an explicit value of 0 on every existing row.
                        Command.CommandText = "ALTER TABLE UserProperties ADD COLUMN AppointmentType Int Default 0"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "Update UserProperties Set AppointmentType= 0"
                        Command.ExecuteNonQuery()

                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 25a: " + ex.ToString)
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 26 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 26: " + ex.ToString)
                    Exit Sub
                End Try
            End If
            '27 / 28
            If dbvers <= 26 Then
                ' Adds three Preferences columns. The inner Try lets the version reach 27 even if
                ' some of them already exist.
                Try
                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN SRVisKerio BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN [KerioPath] Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN LowerCaseMail BIT"
                        Command.ExecuteNonQuery()
                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 27a: " + ex.ToString)
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 27 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 27: " + ex.ToString)
                    Exit Sub
                End Try
            End If

            ' Adds columns to UserProperties, Preferences and Groups in one inner Try; the first
            ' failure skips the rest, but the version still reaches 28.
            If dbvers <= 27 Then
                Try
                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "Alter Table UserProperties ADD forwardDGN TEXT(255) NULL"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN [PublicFolderIsRessourceMailbox] BIT"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE [Preferences] ADD COLUMN [xtensionAttribut] Text(255)"
                        Command.ExecuteNonQuery()
                        ' ReadSettings falls back to the same 15 whenever the stored text is not a
                        ' whole number.
                        Command.CommandText = "Update Preferences Set xtensionAttribut=15 WHERE id = 1"
                        Command.ExecuteNonQuery()

                        Command.CommandText = "ALTER TABLE [Groups] ADD COLUMN [Publicfolder] Text(255)"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "ALTER TABLE Groups ADD COLUMN [PublicFolderIsRessourceMailbox] BIT"
                        Command.ExecuteNonQuery()
                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 28: " + ex.ToString)
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 28 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 28: " + ex.ToString)
                    Exit Sub
                End Try
            End If
            ' Adds only HideUserPreview, which ReadSettings reads without a guard.
            If dbvers <= 28 Then
                Try
                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "ALTER TABLE Preferences ADD COLUMN [HideUserPreview] BIT"
                        Command.ExecuteNonQuery()

                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 29: " + ex.ToString)
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 29 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 29: " + ex.ToString)
                    Exit Sub
                End Try
            End If
            ' Every existing UserProperties row gets the same fixed time-zone display string,
            ' because there is no WHERE clause.
            If dbvers <= 29 Then
                Try
                    Command.Connection = connProvider.GetConnection
                    Try
                        Command.CommandText = "ALTER TABLE UserProperties ADD COLUMN TimeZone TEXT(255) NULL"
                        Command.ExecuteNonQuery()
                        Command.CommandText = "Update UserProperties Set TimeZone= '(UTC+01:00) Amsterdam, Berlin, Bern, Rom, Stockholm, Wien'"
                        Command.ExecuteNonQuery()
                    Catch ex As System.Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 30: " + ex.ToString)
                    End Try
                    Command.CommandText = "Update Preferences Set dbVersion= 30 WHERE id = 1"
                    Command.ExecuteNonQuery()
                Catch ex As System.Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 30: " + ex.ToString)
                    Exit Sub
                End Try
            End If


        Catch ex As Exception
            ' Catches whatever the steps do not handle themselves, such as the unguarded steps for
            ' versions 5 and 6, or a failure while reading row 1. It only logs, so the caller gets
            ' no exception and the stored version shows how far the upgrade got.
            TraceUtils.WriteLine("ERROR MakeDataBaseUpdate COMPLETE FUNCTION TRY: " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Copies Preferences row 1 into cSettings and applies defaults to several empty or zero
    ''' values. Most columns are read without a guard, so a missing column throws out of the sub
    ''' after the earlier assignments have already been made. Only ResetAccount, Fontface and
    ''' Fontsize are wrapped, so a failure there shows a message box and reading continues. The
    ''' Using blocks dispose the command and the reader but leave the shared connection open.
    ''' </summary>
    Public Sub ReadSettings()
        Dim strSQL As String

        strSQL = "SELECT * FROM Preferences WHERE id=1"

        Using Command As New OleDbCommand(strSQL, GetConnection())
            Using rdr As OleDbDataReader = Command.ExecuteReader
                While rdr.Read()
                    With cSettings
                        ' Three stored values pass through PassWord_EnCrypt before they reach
                        ' cSettings: Adminpass, Password and MailPass. The upgrade steps wrote
                        ' Adminpass and PassWord through PassWord_Crypt.
                        Dim myCrypt As New CryptEncrypt
                        Dim adminpw As String = String.Empty
                        adminpw = auslesen(rdr("Adminpass"))
                        .AdminPass = myCrypt.PassWord_EnCrypt(adminpw)
                        .Name = auslesen(rdr("Name"))
                        .EMail = auslesen(rdr("EMail"))
                        Dim adminpw2 As String

                        Try
                            .ResetAccount = auslesen(rdr("ResetAccount"))
                            ' An empty ResetAccount falls back to Administrator. If the column is
                            ' missing, the message box appears and ResetAccount keeps the value it
                            ' already had.
                            If .ResetAccount = "" Then
                                .ResetAccount = "Administrator"
                            End If
                        Catch ex As System.Exception
                            MessageBox.Show("ResetAccount: " & ex.ToString)
                        End Try
                        Try
                            .FontFace = auslesen(rdr("Fontface"))
                        Catch ex As System.Exception
                            MessageBox.Show("Fontface: " & ex.ToString)
                        End Try
                        Try
                            .FontSize = auslesen(rdr("Fontsize"))
                        Catch ex As System.Exception
                            MessageBox.Show("Fontsize: " & ex.ToString)
                        End Try
                        ' myFontFace and myFontSize change only for non-empty values, so an empty
                        ' column keeps whatever they held before.
                        If Not String.IsNullOrEmpty(.FontFace) Then
                            myFontFace = .FontFace
                        End If
                        If Not String.IsNullOrEmpty(.FontSize) Then
                            myFontSize = .FontSize
                        End If
                        .chkForceIntExtAtreset = Convert.ToBoolean(rdr("chkForceIntExtAtreset"))
                        .AllowTimeLine = Convert.ToBoolean(rdr("AllowTimeline"))
                        .SubjectOnlyFromList = Convert.ToBoolean(rdr("SubjectOnlyFromList"))
                        .ExchangeServer = auslesen(rdr("ExchangeServer"))
                        .User = auslesen(rdr("ExchangeUser"))
                        .Password = myCrypt.PassWord_EnCrypt(auslesen(rdr("Password")))
                        .Domain = auslesen(rdr("Domain"))
                        .UseFBA2010 = Convert.ToBoolean(rdr("useEx2010FBA"))
                        .UseSSL2010 = Convert.ToBoolean(rdr("useEx2010SSL"))
                        .HideCategoryMail = auslesen(rdr("HideCategoryMail"))
                        .AllowDelegateAccess = Convert.ToBoolean(rdr("AllowDelegateAccess"))
                        .GroupDelegate = auslesen(rdr("GroupDelegate"))
                        .DelegateConfig = auslesen(rdr("DelegateConfig"))
                        .DelayTime = auslesen(rdr("DelayTime"))
                        .ExchangeSrvVersion = auslesen(rdr("ExServerversion"))

                        ' An empty ExServerversion is treated as '2003', the same value the <= 17
                        ' upgrade step writes when the old flag was false.
                        If .ExchangeSrvVersion = "" Then
                            .ExchangeSrvVersion = "2003"
                        End If

                        .INI_Username = auslesen(rdr("Username"))
                        .INI_Quantity = ZahlAuslesen(rdr("Quantity"))
                        ' A quantity of 0 is replaced by 10, and a maintenance duration of 0 below
                        ' is replaced by 1. Any other value, including a negative one, passes
                        ' through unchanged.
                        If .INI_Quantity = 0 Then
                            .INI_Quantity = 10
                        End If
                        .INI_MaintenanceDate = auslesen(rdr("MDate"))
                        .INI_MaintenanceDuration = ZahlAuslesen(rdr("Maintenance"))
                        If .INI_MaintenanceDuration = 0 Then
                            .INI_MaintenanceDuration = 1
                        End If
                        .INI_Serial = auslesen(rdr("Serial"))
                        .Dayfinder = ZahlAuslesen(rdr("Dayfinder"))
                        .StartDayOfWeek = ZahlAuslesen(rdr("StartDayOfWeek"))
                        .DaysOfWeek = ZahlAuslesen(rdr("DaysOfWeek"))
                        .SetOnly = Convert.ToBoolean(rdr("SetOnly"))

                        .SetPublic = Convert.ToBoolean(rdr("SetPublic"))
                        .SetLocal = Convert.ToBoolean(rdr("SetLocal"))

                        .MultiServer = Convert.ToBoolean(rdr("Multiserver"))
                        .DateFormatString = auslesen(rdr("DFormatStr"))
                        .PublicFolder = auslesen(rdr("Publicfolder"))
                        .PublicText = auslesen(rdr("PublicText"))
                        .AllowEMailAccess = Convert.ToBoolean(rdr("AllowEMailAccess"))
                        .AllowEMailAccessGroup = auslesen(rdr("AllowEMailAccessGroup"))

                        .ShowCalendarOptions = Convert.ToBoolean(rdr("chkShowCalendarOptions"))
                        .SendDelegateReport = Convert.ToBoolean(rdr("chkSendDelegateReport"))
                        .AllowTask = Convert.ToBoolean(rdr("chkAllowTask"))
                        .AllowCalendar = Convert.ToBoolean(rdr("chkAllowCalendar"))

                        .ShowADPickerBn = Convert.ToBoolean(rdr("chkShowADPickerBn"))
                        .ShowCNOUSelector = Convert.ToBoolean(rdr("chkShowCNOUSelector"))
                        .ShowADGroupSelector = Convert.ToBoolean(rdr("chkShowADGroupSelector"))
                        .ShowOUSelector = Convert.ToBoolean(rdr("chkShowOUSelector"))
                        .UseHTMFormat = Convert.ToBoolean(rdr("chkUseHTMFormat"))
                        .LowerCaseMail = Convert.ToBoolean(rdr("LowerCaseMail"))
                        .chkResetOofRules = Convert.ToBoolean(rdr("chkResetOofRules"))
                        .ResetOnResetAccount = Convert.ToBoolean(rdr("ResetOnResetAccount"))
                        .SaveOOFState = Convert.ToBoolean(rdr("SaveOOFState"))
                        .HideUserPreview = Convert.ToBoolean(rdr("HideUserPreview"))
                        ' The value is also copied to the unqualified SaveOOFState, outside the
                        ' With target.
                        SaveOOFState = .SaveOOFState
                        .TemplateDir = auslesen(rdr("TemplateDir"))
                        .MailLogsOverMail = Convert.ToBoolean(rdr("MailLogsOverMail"))
                        .MailServer = auslesen(rdr("MailServer"))
                        .MailUser = auslesen(rdr("MailUser"))
                        adminpw2 = auslesen(rdr("MailPass"))
                        ' MailPass is handled the same way as the other two stored passwords,
                        ' through PassWord_EnCrypt.
                        .MailPass = myCrypt.PassWord_EnCrypt(adminpw2)
                        .MailTo = auslesen(rdr("MailTo"))
                        .MailFrom = auslesen(rdr("MailFrom"))
                        .MailSubject = auslesen(rdr("MailSubject"))
                        .AllowScheduled = Convert.ToBoolean(rdr("AllowScheduled"))
                        .AllowDateTemplate = Convert.ToBoolean(rdr("AllowDateTemplate"))
                        .PublicFolderIsRessourceMailbox = Convert.ToBoolean(rdr("PublicFolderIsRessourceMailbox"))
                        .xtensionAttribut = auslesen(rdr("xtensionAttribut"))

                        ' Round-trips the text through CInt to normalise it. ' 07' becomes '7',
                        ' and '12.5' becomes '12' because CInt rounds half to even. Text that CInt
                        ' cannot convert, such as 'abc' or an empty string, falls back to '15'.
                        Try
                            .xtensionAttribut = CInt(.xtensionAttribut).ToString
                        Catch ex As System.Exception
                            .xtensionAttribut = "15"
                        End Try


                    End With
                End While
            End Using
        End Using
    End Sub

#Region "Command-Shortcuts"

    ''' <summary>
    ''' Runs the SQL text through String.Format and then binds it to the shared connection. Every
    ''' caller here passes no args and uses ? parameters instead, so the text passes through
    ''' unchanged. A literal brace in such SQL would still make String.Format throw a
    ''' FormatException.
    ''' </summary>
    Private Function BuildCommand(ByVal format As String, ByVal ParamArray args() As Object) As OleDbCommand
        Return New OleDbCommand(String.Format(format, args), GetConnection())
    End Function

    ''' <summary>
    ''' Builds, runs and disposes a command in one call and returns the affected-row count from
    ''' ExecuteNonQuery. Only the command is disposed; the shared connection stays open.
    ''' </summary>
    Private Function ExcecuteNonQuery(ByVal format As String, ByVal ParamArray args() As Object) As Integer
        Using command As OleDbCommand = BuildCommand(format, args)
            Return command.ExecuteNonQuery()
        End Using
    End Function

#End Region

#Region "User"

    ''' <summary>
    ''' Wraps a reader that is still open. Neither the command nor the reader is disposed here, so
    ''' closing it is left to whoever uses the returned UsersDataReader.
    ''' </summary>
    Public Function SelectUserByName(ByVal username As String) As UsersDataReader
        Dim command As OleDbCommand = BuildCommand("SELECT * FROM Users WHERE UserName=?")
        ' A Nothing name becomes an empty string, so the query matches rows whose UserName is
        ' empty text instead of getting a parameter with no value.
        command.Parameters.AddWithValue("@UserName", If(username, String.Empty))
        Return New UsersDataReader(command.ExecuteReader())
    End Function

#End Region
#Region "Group"

    ''' <summary>
    ''' Same pattern as SelectUserByName: the brackets quote the table name, a Nothing name becomes
    ''' an empty string, and the open reader is handed to the caller.
    ''' </summary>
    Public Function SelectGroupByName(ByVal groupname As String) As GroupDataReader
        Dim command As OleDbCommand = BuildCommand("SELECT * FROM [Groups] WHERE GroupName=?")
        command.Parameters.AddWithValue("@GroupName", If(groupname, String.Empty))
        Return New GroupDataReader(command.ExecuteReader())
    End Function

#End Region
#Region "ToofUsers"

    ''' <summary>
    ''' Removes every ToofUsers row whose Users value equals the given text exactly. A Nothing
    ''' argument becomes an empty string, which matches only rows with empty text.
    ''' </summary>
    Public Sub DeleteToffByUsers(ByVal users As String)
        ' Delete * FROM is the engine's accepted DELETE form with a field list, and the single ?
        ' takes the users value by position.
        Using command As OleDbCommand = BuildCommand("Delete * FROM ToofUsers WHERE Users=?")
            command.Parameters.AddWithValue("@Users", If(users, String.Empty))
            command.ExecuteNonQuery()
        End Using
    End Sub

#End Region

End Module
