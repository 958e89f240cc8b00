' Builds an SQLite database file from the SQL script in a fresh temporary folder, opens it through
' a Jet OLE DB connection string, runs the update routine and checks the version, raw rows and the
' settings read back. The constructor and Dispose create and delete the folder around each test.
' The Sqlite helper both seeds the file and reads raw column values, apart from the code under
' test.
Imports Update4to5

' The version 1 database of ci-oof.sql lifted to version 30 by MakeDataBaseUpdate.
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' The "N" format gives a GUID without hyphens, and xUnit builds a new instance per test, so no
    ''' two tests share a database file.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "db-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly db As String = Path.Combine(folder, "ci-oof.mdb")

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' The script path is resolved from the test assembly's folder, and sqlite3 creates the
        ' database file on this first call.
        Sqlite(File.ReadAllText(Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "../../002_Update4to5/src/ci-oof.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub Update_From1To30_AddsColumnsAndSubjects_EncryptsPasswords()
        ' One user row is seeded before the update, so the defaults of the added columns can be
        ' checked further down.
        Sqlite("INSERT INTO UserProperties (sAMAccountName) VALUES ('jdoe');")
        Dim conStr As String = "Data Source=" & db & ";Provider=Microsoft.Jet.OLEDB.4.0;"
        OofDb.ConnectDb(conStr)
        connProvider = New AccessDBConnectionProvider(conStr)
        ' Precondition: the script leaves the database at version 1.
        Assert.Equal(1, OofDb.GetDBVersion())

        OofDb.MakeDataBaseUpdate()

        Assert.Equal(30, OofDb.GetDBVersion())
        ' sqlite3 prints columns separated by "|" and ends rows with a newline, so Trim and Split
        ' give {Adminpass, PassWord}.
        Dim stored() As String = Sqlite("SELECT Adminpass, [PassWord] FROM Preferences WHERE id=1;").Trim().Split("|"c)
        ' The raw stored values differ from the plain texts that ReadSettings returns below, so
        ' the update rewrote them.
        Assert.NotEqual("admin", stored(0))
        Assert.NotEqual("Admin#2024", stored(1))
        Assert.Equal("Holiday" & vbLf & "Training", Sqlite("SELECT Subject FROM [DEF_Subject_en-EN] ORDER BY Subject;").Trim())
        ' The -1 is how a True boolean is stored.
        Assert.Equal("-1|2|0|(UTC+01:00) Amsterdam, Berlin, Bern, Rom, Stockholm, Wien",
                     Sqlite("SELECT OutOfOffice, extSend, AppointmentType, TimeZone FROM UserProperties;").Trim())

        OofDb.ReadSettings()
        With cSettings
            Assert.Equal("admin", .AdminPass)
            Assert.Equal("Admin#2024", .Password)
            Assert.Equal("2007", .ExchangeSrvVersion)
            Assert.Equal("@@sn, @@givenName", .PublicText)
            Assert.Equal("dd.MM.yyyy", .DateFormatString)
            Assert.Equal("3;3;3;3;3;3", .DelegateConfig)
            Assert.Equal("15", .xtensionAttribut)
            Assert.True(.SaveOOFState)
            Assert.False(.SetPublic)
        End With
    End Sub

    ''' <summary>
    ''' Runs SQL on the database file with the sqlite3 shell and returns what it prints.
    ''' </summary>
    Private Function Sqlite(ByVal sql As String) As String
        Dim start As New Diagnostics.ProcessStartInfo("sqlite3", """" & db & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using shell As Diagnostics.Process = Diagnostics.Process.Start(start)
            shell.StandardInput.Write(sql)
            ' Closing standard input ends the script, so sqlite3 exits and ReadToEnd returns.
            shell.StandardInput.Close()
            Dim output As String = shell.StandardOutput.ReadToEnd()
            ' Waiting only after reading everything keeps a full output pipe from blocking the
            ' shell.
            shell.WaitForExit()
            Return output
        End Using
    End Function

End Class
