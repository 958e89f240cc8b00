' Keeps one module-wide OleDb connection, upgrades the database schema step by step, loads the
' single Preferences row into the settings object, and runs a few user and group queries.
' ConnectDb stores the connection string and creates the connection, and GetConnection opens it on
' demand. GetIdentity, GetDBVersion, ReadSettings and the command helpers all run on that shared
' connection, while MakeDataBaseUpdate takes its connection from connProvider. MakeDataBaseUpdate
' reads the stored DBVersion from Preferences row id=1 once, runs every step whose threshold is at
' or above that number in ascending order, and has each step write the next version number.
' ReadSettings reads Preferences columns that only those steps add, so the upgrade has to have run
' before the settings are loaded.
Imports System.Data.OleDb

Module OofDb

    ''' <summary>
    ''' Holds the last string passed to ConnectDb. In this module it is only used to build the
    ''' connection.
    ''' </summary>
    Private _connString As String
    ''' <summary>
    ''' The single connection shared by every caller of GetConnection. It stays Nothing until
    ''' ConnectDb runs, so GetConnection fails with a NullReferenceException if it is called first.
    ''' </summary>
    Private _connection As OleDbConnection

    ''' <summary>
    ''' Creates the shared connection object without opening it. Opening is left to the first
    ''' GetConnection call, so a bad server or file location only shows up then. Calling it again
    ''' replaces the connection object; the old one is neither closed nor disposed here.
    ''' </summary>
    Public Sub ConnectDb(ByVal connectionString As String)
        ' The string is stored before construction. If the constructor throws, _connString already
        ' holds the new value while _connection still refers to the previous object.
        _connString = connectionString
        Try
            _connection = New OleDbConnection(_connString)
        Catch ex As Exception
            ' Rethrows with the original stack, so a malformed connection string surfaces to the
            ' caller unchanged.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns the same shared connection object on every call and opens it only when needed.
    ''' Callers must not dispose or close it, because every later query in this module reuses it.
    ''' </summary>
    Public Function GetConnection() As OleDbConnection
        ' Any state other than Open triggers Open(), which includes the Closed state after someone
        ' closes the connection. An open connection is returned as it is.
        If _connection.State <> ConnectionState.Open Then _connection.Open()
        Return _connection
    End Function

#Region "ERWEITERTE Funktionen PREVIEW"
    ''' <summary>
    ''' Returns the last identity value generated on the shared connection. It only gives the right
    ''' number when the INSERT ran on this same connection just before the call. It returns 0 when
    ''' the query yields DBNull, and also after any error has been shown to the user.
    ''' </summary>
    Public Function GetIdentity() As Integer
        Try
            ' Runs on GetConnection() because @@IDENTITY is scoped to the connection that
            ' performed the insert.
            Dim cmd As New OleDbCommand("SELECT @@IDENTITY", GetConnection())
            Dim result As Object = cmd.ExecuteScalar()
            ' DBNull means no identity value is available on this connection yet, and that case is
            ' reported as 0 rather than thrown.
            If result IsNot DBNull.Value Then
                Return CType(cmd.ExecuteScalar, Integer)
            Else
                Return 0
            End If
        Catch ex As Exception
            ' On any failure the error is traced, shown in a message box, and 0 is returned. A
            ' caller therefore cannot tell a failure apart from the "no identity" case.
            TraceUtils.WriteLine("MBox GetIdentity oofdb")
            MessageBox.Show(ex.ToString)
            Return 0
        End Try
    End Function
#End Region
#Region "Workop"

#Region "DB UPDATE"

    ''' <summary>
    ''' Reads DBVersion from Preferences row id=1. It returns 0 when no such row exists, and also
    ''' when the query fails, because Exit Function leaves the Integer result at its default.
    ''' </summary>
    Public Function GetDBVersion() As Integer
        Dim oleQuery As New OleDbCommand

        oleQuery.CommandText = "SELECT * FROM Preferences WHERE id=1"
        oleQuery.Connection = GetConnection()
        Dim oleReader As OleDbDataReader

        Try
            oleReader = oleQuery.ExecuteReader
        Catch ex As Exception
            TraceUtils.WriteLine("MBox GetDBVersion oofdb")
            MessageBox.Show(ex.ToString)
            ' Exit Function inside a Function returns the default value, which is 0 for an
            ' Integer, so a failed query looks like version 0.
            Exit Function
        End Try
        Dim vDBVersion As Integer

        ' With WHERE id=1 at most one row is expected. If several rows came back, the last one
        ' read would determine the result.
        Do While oleReader.Read
            vDBVersion = ZahlAuslesen(oleReader("DBVersion"))
        Loop
        oleReader.Close()

        Return vDBVersion

    End Function
    ''' <summary>
    ''' Brings the schema up to version 30 in numbered steps. Each "If vDBVersion &lt;= N" block
    ''' applies one step's changes and then writes N+1 to dbVersion. vDBVersion is read once and
    ''' never reread, so a database stored at 27 runs the steps for 27, 28 and 29, writing 28, 29
    ''' and finally 30. A database already at 30 or above runs no step. A failure that reaches a
    ''' step's outer Catch ends the sub, leaving dbVersion at the last value written.
    ''' </summary>
    Public Sub MakeDataBaseUpdate()


        Try
            Dim oleQuery As New OleDbCommand()
            oleQuery.CommandText = "SELECT * FROM Preferences WHERE id=1"
            ' Uses connProvider's connection, not this module's GetConnection, and every step
            ' below reassigns it from the same source.
            oleQuery.Connection = connProvider.GetConnection()
            Dim oleReader As OleDbDataReader
            Try

                oleReader = oleQuery.ExecuteReader()
            Catch ex As Exception
                TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 1: " & ex.ToString)
                Exit Sub
            End Try

            ' These three values are captured before any step runs. Later steps, such as the
            ' password rewrites, use what was stored at that moment, not values changed during the
            ' upgrade.
            Dim vDBVersion As Integer
            Dim sAdminpass As String = String.Empty
            Dim sPass As String = String.Empty

            ' Reads all three columns from the same row in one pass. If no row exists, vDBVersion
            ' stays 0 and the strings stay empty.
            Do While oleReader.Read
                vDBVersion = ZahlAuslesen(oleReader("DBVersion"))
                sAdminpass = auslesen(oleReader("Adminpass"))
                sPass = auslesen(oleReader("PassWord"))
            Loop
            ' The reader must be closed before the same command runs the ALTER statements below.
            oleReader.Close()

            ' This step runs only when the stored version is exactly 1, unlike the later steps,
            ' which use <=.
            If vDBVersion = 1 Then
                Try
                    oleQuery.Connection = connProvider.GetConnection()
                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN SetPublic BIT"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Alter Table Preferences ADD COLUMN Publicfolder TEXT(255) NULL"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Alter Table Preferences ADD COLUMN PublicText TEXT(255) NULL"
                    oleQuery.ExecuteNonQuery()
                    ' The version number and the initial PublicText value are written in one
                    ' statement, so a failure in any ALTER above leaves both unwritten.
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 2, PublicText = '@@sn, @@givenName' WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 2: " & ex.ToString)
                    Exit Sub

                End Try

            End If

            ' In this step and the early ones that follow, any single failure skips the version
            ' write and exits the sub, so the whole step is attempted again on the next run.
            If vDBVersion <= 2 Then
                Try
                    oleQuery.Connection = connProvider.GetConnection()
                    oleQuery.CommandText = "ALTER TABLE Users ADD COLUMN ShowFwdPnl BIT"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Alter Table Users ADD COLUMN ShowDateBtn BIT"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Alter Table Users ADD COLUMN ShowHideGrpMnu BIT"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Alter Table Users ADD COLUMN ShowOnlyThisGrp TEXT(255) NULL"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Alter Table UserProperties ADD COLUMN fwdInfoOnly BIT"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 3 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 3: " & ex.ToString)
                    Exit Sub

                End Try

            End If
            ' Adds SetLocal to Preferences and the givenName/sn name fields to UserProperties
            ' before marking version 4.
            If vDBVersion <= 3 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN SetLocal BIT"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "ALTER TABLE UserProperties ADD COLUMN givenName Text(255)"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "ALTER TABLE UserProperties ADD COLUMN sn Text(255)"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 4 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 4: " & ex.ToString)
                    Exit Sub

                End Try

            End If

            ' The new column is set to True for row id=1 right after it is added, so existing
            ' installations start with that option on.
            If vDBVersion <= 4 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN CreateDateOnSave BIT"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Update Preferences Set CreateDateOnSave = True WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 5 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 5: " & ex.ToString)
                    Exit Sub

                End Try

            End If
            ' This step has no Try of its own. A failure here, for example in the CREATE TABLE,
            ' goes to the outer Catch at the end of the sub, which only traces the error, and
            ' every later step is skipped.
            If vDBVersion <= 5 Then

                oleQuery.Connection = connProvider.GetConnection()
                ' COUNTER creates an auto-numbering ID column. The two text columns are added
                ' afterwards with separate ALTER statements.
                oleQuery.CommandText = "Create Table ADGroupUser(ID COUNTER)"
                oleQuery.ExecuteNonQuery()

                oleQuery.CommandText = "Alter Table ADGroupUser ADD COLUMN ADGroup TEXT(255) NULL"
                oleQuery.ExecuteNonQuery()

                oleQuery.CommandText = "Alter Table ADGroupUser ADD COLUMN ADUser TEXT(255) NULL"
                oleQuery.ExecuteNonQuery()

                oleQuery.CommandText = "Update Preferences Set dbVersion= 6 WHERE id = 1"
                oleQuery.ExecuteNonQuery()

            End If

            ' Like the previous step, this one relies on the outer Catch alone, so any failure
            ' here stops the remaining steps.
            If vDBVersion <= 6 Then

                oleQuery.Connection = connProvider.GetConnection()

                oleQuery.CommandText = "Alter Table UserProperties ADD Category TEXT(255) NULL"
                oleQuery.ExecuteNonQuery()


                oleQuery.CommandText = "Alter Table UserProperties ADD COLUMN OutOfOffice BIT"
                oleQuery.ExecuteNonQuery()

                ' There is no WHERE clause, so every existing UserProperties row gets OutOfOffice
                ' set to -1.
                oleQuery.CommandText = "Update UserProperties Set OutOfOffice = -1 "
                oleQuery.ExecuteNonQuery()
                oleQuery.CommandText = "Update Preferences Set dbVersion= 7 WHERE id = 1"

                oleQuery.ExecuteNonQuery()

            End If

            ' Rewrites the Adminpass value read at the start through PassWord_Crypt and stores the
            ' result, so from version 8 on, row id=1 holds the transformed value that ReadSettings
            ' later passes through PassWord_EnCrypt.
            If vDBVersion <= 7 Then
                Try
                    Dim mCrypt As New CryptEncrypt
                    Dim vKrypt As String = String.Empty
                    vKrypt = sAdminpass
                    vKrypt = mCrypt.PassWord_Crypt(vKrypt)

                    oleQuery.Connection = connProvider.GetConnection()
                    oleQuery.CommandText = "Update Preferences Set Adminpass=? WHERE id = 1"
                    ' OleDb binds ? placeholders by position, not by name, so the "@Adminpass"
                    ' name is only a label. A Nothing result from PassWord_Crypt is stored as an
                    ' empty string instead.
                    oleQuery.Parameters.AddWithValue("@Adminpass", If(vKrypt, String.Empty))
                    oleQuery.ExecuteNonQuery()
                    ' The parameter is removed so that the shared command runs the following
                    ' statements without carrying it along.
                    oleQuery.Parameters.Clear()
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 8 WHERE id = 1"


                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 6: " & ex.ToString)
                    Exit Sub

                End Try

            End If
            ' Adds the Multiserver flag, set off for row id=1, and the DFormatStr column, filled
            ' with a dd.MM.yyyy pattern: day and month as two digits and a four-digit year,
            ' separated by dots.
            If vDBVersion <= 8 Then
                Try
                    oleQuery.Connection = connProvider.GetConnection()
                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN [Multiserver] BIT"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Update Preferences Set Multiserver = 0 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN DFormatStr Text(255)"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Update Preferences Set DFormatStr = 'dd.MM.yyyy'WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 9 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 7: " & ex.ToString)
                    Exit Sub

                End Try

            End If

            ' YESNO NOT NULL DEFAULT false gives the new flag a non-null value, which ReadSettings
            ' relies on when it calls Convert.ToBoolean on it.
            If vDBVersion <= 9 Then
                Try
                    oleQuery.Connection = connProvider.GetConnection()
                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowEMailAccess YESNO NOT NULL DEFAULT false"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowEMailAccessGroup Text(255)"
                    oleQuery.ExecuteNonQuery()

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 10 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 8: " & ex.ToString)
                    Exit Sub

                End Try

            End If

            ' Adds the AllowWorkflow flag with the same non-null false default before moving to
            ' version 11.
            If vDBVersion <= 10 Then
                Try
                    oleQuery.Connection = connProvider.GetConnection()
                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowWorkflow YESNO NOT NULL DEFAULT false"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 11 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 9: " & ex.ToString)
                    Exit Sub

                End Try

            End If
            ' The DROP of tempoof has its own empty Catch, so any error from it is swallowed
            ' without a trace and the step goes on to add CategoryID.
            If vDBVersion <= 11 Then
                Try
                    Try
                        oleQuery.CommandText = "ALTER TABLE `Userproperties` DROP COLUMN `tempoof`"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                    End Try
                    oleQuery.CommandText = "ALTER TABLE `Userproperties` ADD COLUMN `CategoryID` LONG DEFAULT 0"
                    oleQuery.ExecuteNonQuery()
                    ' Only rows whose Category is exactly 'Sonstiges/Other' get CategoryID 5. All
                    ' other rows keep the column default of 0.
                    oleQuery.CommandText = "Update `Userproperties` Set CategoryID= 5 WHERE Category = 'Sonstiges/Other'"
                    oleQuery.ExecuteNonQuery()

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 12 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 10: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' The rename likewise has an empty Catch, so the version moves to 13 whether or not
            ' the table existed under the old name.
            If vDBVersion <= 12 Then
                Try
                    Try
                        oleQuery.CommandText = "ALTER TABLE `DEF_Aufgabenansicht_Workflow_en_EN` RENAME TO `DEF_Aufgabenansicht_Workflow_en-EN`"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                    End Try
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 13 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 11: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' Adds the FontFace and Fontsize text columns that ReadSettings copies into the global
            ' font variables when they are not empty.
            If vDBVersion <= 13 Then
                Try
                    oleQuery.Connection = connProvider.GetConnection()
                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN FontFace Text(255)"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN Fontsize Text(255)"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 14 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 12: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' Applies the same PassWord_Crypt rewrite to the PassWord value captured at the start,
            ' then adds AllowTimeline and Fontcolor. The password update comes first, so a failure
            ' in either ALTER leaves the password already rewritten but the version still at 14. A
            ' rerun would then rewrite the already-transformed value again.
            If vDBVersion <= 14 Then
                Try
                    Dim mCrypt As New CryptEncrypt
                    Dim PassCrypt As String = String.Empty
                    PassCrypt = sPass
                    PassCrypt = mCrypt.PassWord_Crypt(PassCrypt)


                    oleQuery.Connection = connProvider.GetConnection()
                    oleQuery.CommandText = "Update Preferences Set [PassWord]=? WHERE id = 1"
                    ' The parameter is positional, matching the single ?. It is cleared afterwards
                    ' so the ALTER statements below run without it.
                    oleQuery.Parameters.AddWithValue("@PassWord", If(PassCrypt, String.Empty))
                    oleQuery.ExecuteNonQuery()
                    oleQuery.Parameters.Clear()

                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowTimeline YESNO NOT NULL DEFAULT false"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN Fontcolor Text(255)"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 15 WHERE id = 1"

                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 15: " & ex.ToString)
                    Exit Sub

                End Try
            End If

            ' Creates the two subject lookup tables, named with backticks because the names
            ' contain a hyphen. Each gets a primary key on Subject and is seeded with two rows;
            ' inserting a duplicate subject would violate that key. The SubjectOnlyFromList flag
            ' is added last with a non-null false default.
            If vDBVersion <= 15 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    oleQuery.CommandText = "CREATE TABLE `DEF_Subject_de-DE` (`Subject` TEXT(255))"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "ALTER TABLE `DEF_Subject_de-DE` ADD PRIMARY KEY (Subject)"
                    oleQuery.ExecuteNonQuery()

                    oleQuery.CommandText = "INSERT INTO `DEF_Subject_de-DE` (`Subject`) VALUES('Urlaub')"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "INSERT INTO `DEF_Subject_de-DE` (`Subject`) VALUES('Schulung')"
                    oleQuery.ExecuteNonQuery()


                    oleQuery.CommandText = "CREATE TABLE `DEF_Subject_en-EN` (`Subject` TEXT(255))"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "ALTER TABLE `DEF_Subject_en-EN` ADD PRIMARY KEY (Subject)"
                    oleQuery.ExecuteNonQuery()

                    oleQuery.CommandText = "INSERT INTO `DEF_Subject_en-EN` (`Subject`) VALUES('Holiday')"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "INSERT INTO `DEF_Subject_en-EN` (`Subject`) VALUES('Training')"
                    oleQuery.ExecuteNonQuery()

                    oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN SubjectOnlyFromList YESNO NOT NULL DEFAULT false"
                    oleQuery.ExecuteNonQuery()
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 16 WHERE id = 1"

                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 16: " & ex.ToString)
                    Exit Sub

                End Try
            End If

            ' From here on, each step wraps its schema changes in an inner Try that only traces
            ' failures. The version number is therefore written even when an ALTER fails, and the
            ' outer Catch exits only if the version write itself fails.
            If vDBVersion <= 16 Then
                Try
                    oleQuery.Connection = connProvider.GetConnection()
                    Try
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN ResetAccount Text(255)"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 17a: " & ex.ToString)
                    End Try
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 17 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 17: " & ex.ToString)
                    Exit Sub

                End Try
            End If

            ' Adds the server-version columns, fills them from the old IsExchange2007 flag, drops
            ' that flag, and adds further Preferences and UserProperties columns. The read of
            ' IsExchange2007 has to happen before the DROP at the end of this block, because the
            ' flag's value is lost once the column is gone.
            If vDBVersion <= 17 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try


                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN ExServerversion Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN ExAdd2003 Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN ExAdd2007 Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN ExAdd2010 Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "SELECT * FROM Preferences WHERE id=1"
                        oleQuery.Connection = connProvider.GetConnection()
                        Try

                            ' A failure to open this reader exits the whole sub without writing
                            ' version 18, so the step runs again next time.
                            oleReader = oleQuery.ExecuteReader
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 17: " & ex.ToString)
                            Exit Sub
                        End Try
                        Dim bIsExchange2007 As Boolean = False

                        Do While oleReader.Read
                            ' CBool converts the stored flag. When no row is returned, the default
                            ' False applies, and the "2003" branch is taken.
                            bIsExchange2007 = CBool(oleReader("IsExchange2007"))

                        Loop
                        oleReader.Close()
                        Dim sn As String = String.Empty
                        ' For example, a stored IsExchange2007 of True makes sn "2007", which the
                        ' UPDATE below writes into ExServerversion. ReadSettings also falls back
                        ' to "2003" when that column is empty.
                        If bIsExchange2007 Then
                            sn = "2007"
                        Else
                            sn = "2003"
                        End If
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN ResetOnResetAccount BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN TemplateDir Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN SaveOOFState BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN MailLogsOverMail BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN MailServer Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN MailUser Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN MailPass Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN MailTo Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN MailFrom Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN MailSubject Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowScheduled BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowDateTemplate BIT"
                        oleQuery.ExecuteNonQuery()
                        ' sn is concatenated directly into the SQL text and can only be "2007" or
                        ' "2003". Every new flag and text column gets its starting value for row
                        ' id=1 in this single statement.
                        oleQuery.CommandText = "Update Preferences Set [ResetOnResetAccount]=0, [AllowScheduled]=0, [AllowDateTemplate]=0, [TemplateDir]='Vorlagen', [SaveOOFState]=1, [MailLogsOverMail]=0, [ExServerversion]='" & sn & "', [ExAdd2003]='Exchange', [ExAdd2007]='Exchange', [ExAdd2010]='OWA' WHERE id = 1"
                        oleQuery.ExecuteNonQuery()
                        ' This DROP runs only after the value has been copied into ExServerversion
                        ' above, so the information survives the column removal.
                        oleQuery.CommandText = "ALTER TABLE Preferences DROP COLUMN IsExchange2007"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE UserProperties ADD COLUMN NoteXtnd MEMO"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "Alter Table UserProperties ADD COLUMN TFrom TEXT(10) NULL"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "Alter Table UserProperties ADD COLUMN TTo TEXT(10) NULL"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "Alter Table UserProperties ADD COLUMN Template TEXT(255) NULL"
                        oleQuery.ExecuteNonQuery()

                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 18a: " & ex.ToString)
                        ' The reader may still be open if the failure happened while reading. It
                        ' is closed so that the version UPDATE below can run on the same command.
                        If oleReader IsNot Nothing AndAlso Not oleReader.IsClosed Then oleReader.Close()
                    End Try

                    ' This runs even when the inner block failed partway, so version 18 can be
                    ' recorded while some of the columns above are missing.
                    oleQuery.CommandText = "Update Preferences Set dbVersion= 18 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 18: " & ex.ToString)
                    Exit Sub

                End Try
            End If

            ' Adds the per-version FBA and SSL flags and several delegate settings, then spreads
            ' the single old UseSSL value over the three new SSL flags before dropping UseSSL.
            If vDBVersion <= 18 Then
                Try
                    oleQuery.Connection = connProvider.GetConnection()
                    Try
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2003FBA BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2007FBA BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2010FBA BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2003SSL BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2007SSL BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN useEx2010SSL BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN HideCategoryMail Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN AllowDelegateAccess BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN GroupDelegate Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN DelayTime Text(255)"
                        oleQuery.ExecuteNonQuery()

                        oleQuery.CommandText = "SELECT * FROM Preferences WHERE id=1"
                        oleQuery.Connection = connProvider.GetConnection()
                        Try

                            oleReader = oleQuery.ExecuteReader
                        Catch ex As Exception
                            TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 18: " & ex.ToString)
                            Exit Sub
                        End Try
                        Dim bUseSSL As Boolean = False
                        Do While oleReader.Read
                            ' Convert.ToBoolean throws on DBNull. That exception is caught by the
                            ' inner Catch, which skips the copy and the DROP but still lets
                            ' version 19 be written.
                            bUseSSL = Convert.ToBoolean(oleReader("UseSSL"))

                        Loop
                        oleReader.Close()

                        ' VB turns the Boolean into the text True or False when it is
                        ' concatenated. For example, UseSSL = True produces "[useEx2003SSL]=True,
                        ' ..." for all three flags. DelayTime starts as the text '5'.
                        oleQuery.CommandText = "Update Preferences Set [useEx2003SSL]=" & bUseSSL & ", [useEx2007SSL]=" & bUseSSL & ", [useEx2010SSL]=" & bUseSSL & ", [DelayTime]='5' WHERE id = 1"
                        oleQuery.ExecuteNonQuery()
                        ' Dropped only after its value has been copied into the three new flags in
                        ' the statement above.
                        oleQuery.CommandText = "ALTER TABLE Preferences DROP COLUMN UseSSL"
                        oleQuery.ExecuteNonQuery()

                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 19a: " & ex.ToString)
                        ' Closes a reader left open by a failure in the read loop, so that the
                        ' version UPDATE can still run on this command.
                        If oleReader IsNot Nothing AndAlso Not oleReader.IsClosed Then oleReader.Close()
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 19 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 19: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' Adds two Preferences flags that ReadSettings reads; chkForceIntExtAtreset is one of
            ' them.
            If vDBVersion <= 19 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try


                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkGalForFwd BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkForceIntExtAtreset BIT"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 20a: " & ex.ToString)
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 20 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 20: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' DelegateConfig starts as six semicolon-separated entries, each 3, and ReadSettings
            ' copies it unchanged into the settings.
            If vDBVersion <= 20 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try


                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN [DelegateConfig] Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "Update Preferences Set [DelegateConfig]='3;3;3;3;3;3' WHERE id = 1"
                        oleQuery.ExecuteNonQuery()

                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 21a: " & ex.ToString)
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 21 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 21: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' Adds the task, calendar, picker, selector and HTM-format flags that ReadSettings
            ' reads into the settings object.
            If vDBVersion <= 21 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkAllowTask BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkAllowCalendar BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkShowADPickerBn BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkShowCNOUSelector BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkShowADGroupSelector BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkShowOUSelector BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkUseHTMFormat BIT"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 22a: " & ex.ToString)
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 22 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 22: " & ex.ToString)
                    Exit Sub

                End Try
            End If

            ' Adds a single Preferences flag before moving to version 23.
            If vDBVersion <= 22 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkUseADPickerForward BIT"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 23a: " & ex.ToString)
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 23 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 23: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' Adds the chkResetOofRules flag that ReadSettings reads.
            If vDBVersion <= 23 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkResetOofRules BIT"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 24a: " & ex.ToString)
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 24 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 24: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' The UPDATE has no WHERE clause and sets extSend to 2 on every existing row
            ' explicitly, whatever the DEFAULT clause does for rows already present.
            If vDBVersion <= 24 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try
                        oleQuery.CommandText = "ALTER TABLE UserProperties ADD COLUMN extSend Int Default 2"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "Update UserProperties Set extSend= 2"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 25a: " & ex.ToString)
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 25 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 25: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' As with extSend, AppointmentType is set to 0 on every existing row by the UPDATE
            ' without a WHERE clause. The inner trace label repeats the previous step's number.
            If vDBVersion <= 25 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkShowCalendarOptions BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN chkSendDelegateReport BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE UserProperties ADD COLUMN AppointmentType Int Default 0"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "Update UserProperties Set AppointmentType= 0"

                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 25a: " & ex.ToString)
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 26 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 26: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' Adds the SRVisKerio flag, the KerioPath text column and the LowerCaseMail flag.
            ' ReadSettings reads LowerCaseMail.
            If vDBVersion <= 26 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN SRVisKerio BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN [KerioPath] Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN LowerCaseMail BIT"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 27a: " & ex.ToString)
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 27 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 27: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' xtensionAttribut is a text column but is set to the numeric literal 15. ReadSettings
            ' converts it with CInt and falls back to "15" when the conversion fails.
            If vDBVersion <= 27 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try
                        oleQuery.CommandText = "Alter Table UserProperties ADD forwardDGN TEXT(255) NULL"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN [PublicFolderIsRessourceMailbox] BIT"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE [Preferences] ADD COLUMN [xtensionAttribut] Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "Update Preferences Set xtensionAttribut=15 WHERE id = 1"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE [Groups] ADD COLUMN [Publicfolder] Text(255)"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "ALTER TABLE Groups ADD COLUMN [PublicFolderIsRessourceMailbox] BIT"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 28: " & ex.ToString)
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 28 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 28: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' HideUserPreview is the newest Preferences column that ReadSettings reads, so
            ' settings can only be loaded once this step has added it.
            If vDBVersion <= 28 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try
                        oleQuery.CommandText = "ALTER TABLE Preferences ADD COLUMN [HideUserPreview] BIT"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 29: " & ex.ToString)
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 29 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 29: " & ex.ToString)
                    Exit Sub

                End Try
            End If
            ' Every existing UserProperties row gets the same fixed time-zone display text,
            ' because the UPDATE has no WHERE clause.
            If vDBVersion <= 29 Then
                Try

                    oleQuery.Connection = connProvider.GetConnection()
                    Try
                        oleQuery.CommandText = "ALTER TABLE UserProperties ADD COLUMN TimeZone TEXT(255) NULL"
                        oleQuery.ExecuteNonQuery()
                        oleQuery.CommandText = "Update UserProperties Set TimeZone= '(UTC+01:00) Amsterdam, Berlin, Bern, Rom, Stockholm, Wien'"
                        oleQuery.ExecuteNonQuery()
                    Catch ex As Exception
                        TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 30: " & ex.ToString)
                    End Try

                    oleQuery.CommandText = "Update Preferences Set dbVersion= 30 WHERE id = 1"
                    oleQuery.ExecuteNonQuery()
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR MBox MakeDataBaseUpdate oofdb 30: " & ex.ToString)
                    Exit Sub

                End Try
            End If

        Catch ex As Exception
            ' Catches failures not handled inside a step, including those from the two steps
            ' without their own Try. It only traces the error, so the caller is never told that
            ' the upgrade stopped.
            TraceUtils.WriteLine("ERROR MakeDataBaseUpdate COMPLETE FUNCTION TRY: " & ex.ToString)
        End Try

    End Sub

#End Region


#Region "Einstellungen"

    ''' <summary>
    ''' Copies Preferences row id=1 into cSettings, applying defaults for empty or zero values and
    ''' passing the stored passwords through PassWord_EnCrypt. A missing column makes the reader
    ''' throw when the column is accessed by name, and so does a DBNull passed to Convert.ToBoolean.
    ''' Neither case is caught here, so the exception reaches the caller and the Using blocks close
    ''' the reader and the command. When no row matches, cSettings is left untouched.
    ''' </summary>
    Public Sub ReadSettings()

        ' Runs on the shared connection from GetConnection. Disposing the command at the end of
        ' the Using block does not close that connection.
        Using oleQuery As New OleDbCommand("SELECT * FROM Preferences WHERE id=1", GetConnection())

            Using oleReader As OleDbDataReader = oleQuery.ExecuteReader

                Do While oleReader.Read
                    With cSettings
                        ' NORMALE EINSTELLUNGEN
                        Dim mCrypt As New CryptEncrypt
                        ' The stored Adminpass, written through PassWord_Crypt by the upgrade
                        ' steps, is passed through PassWord_EnCrypt before being kept in the
                        ' settings.
                        Dim vpass As String = auslesen(oleReader("Adminpass"))
                        .AdminPass = mCrypt.PassWord_EnCrypt(vpass)
                        .Name = auslesen(oleReader("Name"))
                        .EMail = auslesen(oleReader("EMail"))
                        Try
                            .ResetAccount = auslesen(oleReader("ResetAccount"))
                            ' An empty ResetAccount becomes "Administrator". Errors while reading
                            ' it are shown in a message box, and the method carries on with the
                            ' remaining fields.
                            If .ResetAccount = "" Then
                                .ResetAccount = "Administrator"
                            End If
                        Catch ex As Exception
                            MessageBox.Show("ResetAccount: " & ex.ToString)
                        End Try

                        Try
                            .FontFace = auslesen(oleReader("Fontface"))
                        Catch ex As Exception
                            MessageBox.Show("Fontface: " & ex.ToString)
                        End Try

                        Try
                            .FontSize = auslesen(oleReader("Fontsize"))
                        Catch ex As Exception
                            MessageBox.Show("Fontsize: " & ex.ToString)
                        End Try

                        ' The global font variables change only when a non-empty value was stored,
                        ' so an empty column keeps whatever they held before.
                        If Not String.IsNullOrEmpty(.FontFace) Then
                            myFontFace = .FontFace
                        End If
                        If Not String.IsNullOrEmpty(.FontSize) Then
                            myFontSize = .FontSize
                        End If

                        ' Convert.ToBoolean throws on DBNull, so this line and every flag read
                        ' below depend on the column holding a value.
                        .chkForceIntExtAtreset = Convert.ToBoolean(oleReader("chkForceIntExtAtreset"))
                        .AllowTimeLine = Convert.ToBoolean(oleReader("AllowTimeline"))
                        .SubjectOnlyFromList = Convert.ToBoolean(oleReader("SubjectOnlyFromList"))

                        .ExchangeServer = auslesen(oleReader("ExchangeServer"))
                        .User = auslesen(oleReader("ExchangeUser"))
                        ' The Password column goes through the same PassWord_EnCrypt step as
                        ' Adminpass and MailPass.
                        .Password = mCrypt.PassWord_EnCrypt(auslesen(oleReader("Password")))
                        .Domain = auslesen(oleReader("Domain"))


                        .UseFBA2010 = Convert.ToBoolean(oleReader("useEx2010FBA"))
                        .UseSSL2010 = Convert.ToBoolean(oleReader("useEx2010SSL"))
                        .HideCategoryMail = auslesen(oleReader("HideCategoryMail"))

                        .AllowDelegateAccess = Convert.ToBoolean(oleReader("AllowDelegateAccess"))
                        .GroupDelegate = auslesen(oleReader("GroupDelegate"))
                        .DelegateConfig = auslesen(oleReader("DelegateConfig"))
                        .DelayTime = auslesen(oleReader("DelayTime"))

                        .ExchangeSrvVersion = auslesen(oleReader("ExServerversion"))

                        ' An empty server version falls back to "2003", the same value the
                        ' version-18 step writes when the old flag was False.
                        If .ExchangeSrvVersion = "" Then
                            .ExchangeSrvVersion = "2003"
                        End If


                        ' INI
                        .INI_Username = auslesen(oleReader("Username"))
                        .INI_Quantity = ZahlAuslesen(oleReader("Quantity"))
                        ' A stored Quantity of 0 is treated as unset and becomes 10. The same
                        ' applies to a value that ZahlAuslesen returns as 0.
                        If .INI_Quantity = 0 Then
                            .INI_Quantity = 10
                        End If
                        .INI_MaintenanceDate = auslesen(oleReader("MDate"))
                        .INI_MaintenanceDuration = ZahlAuslesen(oleReader("Maintenance"))
                        ' A stored maintenance duration of 0 becomes 1.
                        If .INI_MaintenanceDuration = 0 Then
                            .INI_MaintenanceDuration = 1
                        End If
                        .INI_Serial = auslesen(oleReader("Serial"))

                        .Dayfinder = ZahlAuslesen(oleReader("Dayfinder"))


                        ' Vertreter Steuerung
                        .StartDayOfWeek = ZahlAuslesen(oleReader("StartDayOfWeek"))
                        .DaysOfWeek = ZahlAuslesen(oleReader("DaysOfWeek"))

                        .SetOnly = Convert.ToBoolean(oleReader("SetOnly"))
                        .SetPublic = Convert.ToBoolean(oleReader("SetPublic"))
                        .SetLocal = Convert.ToBoolean(oleReader("SetLocal"))
                        .MultiServer = Convert.ToBoolean(oleReader("Multiserver"))
                        .DateFormatString = auslesen(oleReader("DFormatStr"))

                        .PublicFolder = auslesen(oleReader("Publicfolder"))
                        .PublicText = auslesen(oleReader("PublicText"))

                        .AllowEMailAccess = Convert.ToBoolean(oleReader("AllowEMailAccess"))
                        .AllowEMailAccessGroup = auslesen(oleReader("AllowEMailAccessGroup"))

                        .ShowCalendarOptions = Convert.ToBoolean(oleReader("chkShowCalendarOptions"))
                        .SendDelegateReport = Convert.ToBoolean(oleReader("chkSendDelegateReport"))

                        .AllowTask = Convert.ToBoolean(oleReader("chkAllowTask"))
                        .AllowCalendar = Convert.ToBoolean(oleReader("chkAllowCalendar"))

                        .ShowADPickerBn = Convert.ToBoolean(oleReader("chkShowADPickerBn"))
                        .ShowCNOUSelector = Convert.ToBoolean(oleReader("chkShowCNOUSelector"))
                        .ShowADGroupSelector = Convert.ToBoolean(oleReader("chkShowADGroupSelector"))
                        .ShowOUSelector = Convert.ToBoolean(oleReader("chkShowOUSelector"))

                        .UseHTMFormat = Convert.ToBoolean(oleReader("chkUseHTMFormat"))

                        .LowerCaseMail = Convert.ToBoolean(oleReader("LowerCaseMail"))

                        .chkResetOofRules = Convert.ToBoolean(oleReader("chkResetOofRules"))
                        .ResetOnResetAccount = Convert.ToBoolean(oleReader("ResetOnResetAccount"))
                        .SaveOOFState = Convert.ToBoolean(oleReader("SaveOOFState"))
                        .HideUserPreview = Convert.ToBoolean(oleReader("HideUserPreview"))
                        ' Also copies the flag into the SaveOOFState variable outside cSettings,
                        ' so code that reads that variable sees the value loaded here.
                        SaveOOFState = .SaveOOFState
                        .TemplateDir = auslesen(oleReader("TemplateDir"))

                        .MailLogsOverMail = Convert.ToBoolean(oleReader("MailLogsOverMail"))
                        .MailServer = auslesen(oleReader("MailServer"))
                        .MailUser = auslesen(oleReader("MailUser"))

                        Dim vStrPass As String = auslesen(oleReader("MailPass"))
                        ' The mail password follows the same PassWord_EnCrypt step as the other
                        ' stored passwords.
                        .MailPass = mCrypt.PassWord_EnCrypt(vStrPass)

                        .MailTo = auslesen(oleReader("MailTo"))
                        .MailFrom = auslesen(oleReader("MailFrom"))
                        .MailSubject = auslesen(oleReader("MailSubject"))

                        .AllowScheduled = Convert.ToBoolean(oleReader("AllowScheduled"))
                        .AllowDateTemplate = Convert.ToBoolean(oleReader("AllowDateTemplate"))
                        .PublicFolderIsRessourceMailbox = Convert.ToBoolean(oleReader("PublicFolderIsRessourceMailbox"))
                        .xtensionAttribut = auslesen(oleReader("xtensionAttribut"))
                        Try
                            ' This normalises the stored text through an integer. For example,
                            ' "07" becomes "7", while text that CInt cannot convert, such as
                            ' "abc", falls back to "15".
                            .xtensionAttribut = CInt(.xtensionAttribut).ToString
                        Catch ex As Exception
                            .xtensionAttribut = "15"
                        End Try
                    End With
                Loop
            End Using
        End Using

    End Sub

#End Region
#End Region
#Region "BuilCommand Funktionen"

    ''' <summary>
    ''' Formats the SQL with String.Format and binds it to the shared connection. Even when no args
    ''' are passed, the text is still parsed as a format string, so a literal brace in SQL has to be
    ''' doubled. Values are meant to go in as ? parameters added by the caller.
    ''' </summary>
    Private Function BuildCommand(ByVal format As String, ByVal ParamArray args() As Object) As OleDbCommand
        Return New OleDbCommand(String.Format(format, args), GetConnection)
    End Function

    ''' <summary>
    ''' Builds, runs and disposes a command in one call and returns the affected row count reported
    ''' by ExecuteNonQuery.
    ''' </summary>
    Private Function ExcecuteNonQuery(ByVal format As String, ByVal ParamArray args() As Object) As Integer
        Using command As OleDbCommand = BuildCommand(format, args)
            Return command.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Looks up users by exact UserName through a positional ? parameter. The returned
    ''' UsersDataReader wraps a reader that is still open, and the caller owns it and must dispose
    ''' it. The command itself is not disposed here.
    ''' </summary>
    Public Function SelectUserByName(ByVal username As String) As UsersDataReader

        Dim sSQL As String = "SELECT * FROM Users WHERE UserName=?"
        Dim command As OleDbCommand = BuildCommand(sSQL)
        ' A Nothing username is sent as an empty string, so the query runs and matches only rows
        ' whose UserName is empty.
        command.Parameters.AddWithValue("@UserName", If(username, String.Empty))
        Return New UsersDataReader(command.ExecuteReader())

    End Function
    ''' <summary>
    ''' Every row of the Users table, read into UsersTableReader items for the service users table.
    ''' </summary>
    Public Function SelectAllUsers() As List(Of UsersTableReader)
        Dim list As New List(Of UsersTableReader)
        ' The Using block disposes the UsersDataReader after the loop. Without an ORDER BY, the
        ' list order is whatever order the database returns the rows in.
        Using users As New UsersDataReader(BuildCommand("SELECT * FROM Users").ExecuteReader())
            Do While users.Read()
                list.Add(New UsersTableReader With {.Usr_id = users.Id, .Username = users.UserName, .Language = users.Language, _
                    .ShowForwardPanel = users.ShowForwardPanel, .ShowDateButton = users.ShowDateButton, _
                    .ShowHideGrpMnu = users.ShowHideGrpMnu, .ShowOnlyThisGrp = users.ShowOnlyThisGrp})
            Loop
        End Using
        Return list
    End Function
    ''' <summary>
    ''' Looks up groups by exact GroupName and, like SelectUserByName, hands the caller an open
    ''' GroupDataReader that the caller must dispose.
    ''' </summary>
    Public Function SelectGroupByName(ByVal groupname As String) As GroupDataReader

        ' The table name is bracketed, so the query does not depend on whether Groups is treated
        ' as a reserved word.
        Dim sSQL As String = "SELECT * FROM [Groups] WHERE GroupName=?"
        Dim command As OleDbCommand = BuildCommand(sSQL)
        command.Parameters.AddWithValue("@GroupName", If(groupname, String.Empty))
        Return New GroupDataReader(command.ExecuteReader())

    End Function
    ''' <summary>
    ''' Deletes every ToofUsers row whose Users value equals the argument. A Nothing argument is
    ''' sent as an empty string and removes only rows with an empty Users value.
    ''' </summary>
    Public Sub DeleteToffByUsers(ByVal users As String)
        ' "Delete * FROM" is the form this database dialect accepts. The value is bound through
        ' the positional ? parameter rather than concatenated into the SQL.
        Dim sSQL As String = "Delete * FROM ToofUsers WHERE Users=?"
        Using command As OleDbCommand = BuildCommand(sSQL)
            command.Parameters.AddWithValue("@Users", If(users, String.Empty))
            command.ExecuteNonQuery()
        End Using
    End Sub


#End Region
End Module
