Imports System.Data
Imports System.Text.RegularExpressions
Imports Npgsql

' DatabaseAccess against the PostgreSQL server that tests/db-setup.sh prepares: host, port and
' password from SIGNATURE_DB_HOST, SIGNATURE_DB_PORT and SIGNATURE_DB_PASSWORD.
Public Class DatabaseTests

    ''' <summary>
    ''' An unset variable falls back to the default. A port that is not a whole number makes CInt
    ''' throw in the shared initializer, and then every test of the class fails.
    ''' </summary>
    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SIGNATURE_DB_HOST"), "localhost")
    Private Shared ReadOnly Port As Integer = CInt(If(Environment.GetEnvironmentVariable("SIGNATURE_DB_PORT"), "5432"))
    Private Shared ReadOnly Pwd As String = Environment.GetEnvironmentVariable("SIGNATURE_DB_PASSWORD")

    ''' <summary>Connects db; a failure's message box is closed and its text fails the test.</summary>
    Private Shared Sub Connect(db As DatabaseAccess)
        Dim ok As Boolean
        ' Ui.Answer runs the action and returns the text of each message box met on the way, so an
        ' empty result means Connect showed no error.
        Assert.Empty(Ui.Answer(Sub() ok = db.Connect(Host, Port, Pwd)))
        Assert.True(ok)
    End Sub

    ''' <summary>A connected DatabaseAccess on an emptied table signature.</summary>
    Private Shared Function Connected() As DatabaseAccess
        Dim db As New DatabaseAccess
        Connect(db)
        ' Deleting the rows does not reset the id sequence, so the tests read new ids back through
        ' "returning id_signature" instead of assuming 1.
        Sql(db, "delete from signature")
        Return db
    End Function

    ''' <summary>Runs text with values as @p0, @p1, ...; gives the first column of the first row.</summary>
    Private Shared Function Sql(db As DatabaseAccess, text As String, ParamArray values As Object()) As Object
        ' The command runs on the DatabaseAccess's own connection, so it sees what that object
        ' wrote and fails once Disconnect has been called.
        Using cmd As New NpgsqlCommand(text, db.Connection)
            For i = 0 To values.Length - 1
                ' Npgsql binds the name p0 to the marker @p0 in text, and AddWithValue takes the
                ' column type from the value's .NET type.
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The rows' columns as text, "|" between columns (NULLs left out), ";" between rows.</summary>
    Private Shared Function Rows(db As DatabaseAccess, columns As String) As String
        ' concat_ws drops NULL columns but keeps empty strings, so a row whose last column is ''
        ' still ends in "|". The column list is pasted into the SQL and so only takes names and
        ' expressions written in these tests.
        Return CStr(Sql(db, "select string_agg(concat_ws('|', " & columns & "), ';' order by id_signature) from signature"))
    End Function

    Private Shared Function NewFolder() As String
        ' The GUID in N format gives each call its own folder, so tests running side by side never
        ' share files.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "dbtest_" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    <Fact>
    Public Sub Connect_OpensWithRightPassword_WrongOneShowsMessage()
        Dim db As New DatabaseAccess
        Connect(db)
        Assert.Equal(ConnectionState.Open, db.Connection.State)
        db.Disconnect()
        Assert.Equal(ConnectionState.Closed, db.Connection.State)

        Dim ok As Boolean = True
        ' Appending text makes the password wrong, and Ui.Press(OK) answers the error box so that
        ' Connect can return.
        Dim captions = Ui.Answer(Sub() ok = db.Connect(Host, Port, Pwd & "falsch"), Ui.Press(DialogResult.OK))
        Assert.False(ok)
        ' 28P01 is PostgreSQL's code for a failed password check. The expected line is the
        ' localized error caption, a colon and the server's message.
        Assert.Equal({LocalizationStringKey.Error & ": 28P01: password authentication failed for user ""bellabex"""}, captions)
    End Sub

    <Fact>
    Public Sub AppendUniqueItems_AddsOnlyNewWords()
        Dim db = Connected()
        Dim id = CInt(Sql(db, "insert into signature (signaturename) values (@p0) returning id_signature", "Signature"))
        ' The comment's example, plus a repeat in other case, blanks and a new word.
        Assert.True(db.AppendUniqueItems(id, {"sign", "Stamp", "STAMP", "", "  ", "Pen"}))
        Assert.Equal("Signature Stamp Pen", Rows(db, "signaturename"))
        ' An id without a row: nothing to change, still True.
        Assert.True(db.AppendUniqueItems(id + 1, {"Neu"}))
        Assert.Equal("Signature Stamp Pen", Rows(db, "signaturename"))
        db.Disconnect()
    End Sub

    <Fact>
    Public Sub InsertRecord_UpdatesRowsThenInsertsNewRow()
        Dim db = Connected()
        ' The update changes the sender's rows; another sender's row stays as it was.
        Sql(db, "insert into signature (id_absender, version, filename, transferblocked, transfernr) values (7, 4, 'alt.pdf', true, 3), (3, 2, 'fremd.pdf', true, 1)")
        Dim von As New DateTime(2024, 1, 2, 3, 4, 5), bis As New DateTime(2025, 6, 7)
        Assert.True(db.InsertRecord(7, "C:\Archiv\neu.pdf", von, bis, "Meier", "Vertrag"))
        ' Traced: sender 7's old row goes from version 4 to 5, takes the new path and gets
        ' transferblocked false and transfernr 0. Sender 3's row is unchanged. The new row follows
        ' with version 5, an empty filename, true, 0, false, id_projekt 0 and "-" twice. The
        ' ::text casts print true/false where concat_ws alone would give PostgreSQL's t/f.
        Assert.Equal("7|5|C:\Archiv\neu.pdf|false|0;3|2|fremd.pdf|true|1;" &
                     "7|2024-01-02 03:04:05|2025-06-07 00:00:00|Meier|Vertrag|5||true|0|false|0|-|-",
                     Rows(db, "id_absender, validfrom, validto, signaturename, signaturebeschreibung, version, filename, " &
                              "transferblocked::text, transfernr, deleted::text, id_projekt, fileformat, creator"))
        db.Disconnect()
    End Sub

    <Fact>
    Public Sub InsertRecord_EmptyTableOrNullVersion()
        Dim db = Connected()
        ' Empty table: version stays 0, the update changes nothing and no row is inserted.
        Assert.False(db.InsertRecord(7, "a.pdf", Date.Today, Date.Today, "N", "B"))
        ' count(*) is bigint and arrives as Long, so the expected value is 0L; an Integer 0 would
        ' not equal it as Object.
        Assert.Equal(0L, Sql(db, "select count(*) from signature"))
        ' A NULL version counts as 0 and becomes 1, written to every row of the sender.
        Sql(db, "insert into signature (id_absender, filename) values (8, 'a.pdf'), (8, 'b.pdf')")
        Assert.True(db.InsertRecord(8, "c.pdf", Date.Today, Date.Today, "N", "B"))
        ' Both old rows of sender 8 get version 1 and filename c.pdf. The inserted third row has
        ' version 1 and an empty filename, kept by concat_ws as the trailing "|".
        Assert.Equal("8|1|c.pdf;8|1|c.pdf;8|1|", Rows(db, "id_absender, version, filename"))
        db.Disconnect()
    End Sub

    <Fact>
    Public Sub ErrorsComeBackAsMessageAndFalse()
        Dim db As New DatabaseAccess
        Dim results As New List(Of Boolean)
        ' Never connected: ids of zero or less get the hint before any query is tried.
        Dim captions = Ui.Answer(Sub()
                                     results.Add(db.AppendUniqueItems(0, {"x"}))
                                     results.Add(db.InsertRecord(-1, "a.pdf", Date.Today, Date.Today, "N", "B"))
                                 End Sub)
        ' The hint is the keys joined as written here, with no space between the id and the last
        ' key.
        Dim refused = Function(id As Integer) LocalizationStringKey.Hint & ": " & LocalizationStringKey.SignatureWithIDDoesNotExist &
                                              " ID:" & id & LocalizationStringKey.TheValueCouldNotBeExtractedFromTheDatabase
        Assert.Equal({refused(0), refused(-1)}, captions)
        ' Closed connection: the first query fails and its error is shown.
        Connect(db)
        db.Disconnect()
        captions = Ui.Answer(Sub()
                                 results.Add(db.AppendUniqueItems(1, {"x"}))
                                 results.Add(db.InsertRecord(1, "a.pdf", Date.Today, Date.Today, "N", "B"))
                             End Sub)
        Dim notOpen = LocalizationStringKey.Error & ": Connection is not open"
        Assert.Equal({notOpen, notOpen}, captions)
        ' Both a refused id and a failed query end in False, for each of the four calls.
        Assert.Equal({False, False, False, False}, results)
    End Sub

    <Fact>
    Public Sub GetOutputPath_UsesOutputPathFromIniBesideExecutable()
        ' Under the test runner Application.ExecutablePath is the runner's exe.
        Dim ini = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "SignatureServer.ini")
        Dim dir = NewFolder(), target = "x", info = "x"
        Dim db As New DatabaseAccess
        Try
            ' The ini is written beside the runner's executable, where GetOutputPath reads
            ' OutputPath, and the Finally deletes it again.
            File.WriteAllText(ini, "[Settings]" & vbCrLf & "OutputPath=" & dir & vbCrLf)
            Assert.True(db.GetOutputPath(5, "/tmp/in/scan.pdf", target, info))
            Assert.True(Directory.Exists(Path.Combine(dir, "Output")))
            ' The expected target is dir\Output\Signature_5_ followed by 8 digits, an underscore,
            ' 6 digits and .pdf.
            Assert.Matches("^" & Regex.Escape(dir & "\Output\") & "Signature_5_\d{8}_\d{6}\.pdf$", target)
            ' dir.Length + 8 skips the folder and the 8 characters of "\Output\", so info names
            ' only the new file after the source's file name.
            Assert.Equal("Datei scan.pdf -> " & target.Substring(dir.Length + 8), info)

            File.WriteAllText(ini, "[Settings]" & vbCrLf & "OutputPath=" & dir & "/fehlt" & vbCrLf)
            ' The folder fehlt does not exist, so the call returns False. Joining target and info
            ' checks in one assert that both were emptied.
            Assert.False(db.GetOutputPath(5, "/tmp/in/scan.pdf", target, info))
            Assert.Equal("", target & info)
        Finally
            File.Delete(ini)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub GetUniqueFilePath_KeepsOrStampsUnderArchiv()
        Dim db As New DatabaseAccess, target = "", rel = ""
        Dim dir = NewFolder()
        Dim source = dir & "\Archiv\3\Scans\a.pdf"
        ' With True, a source already under dir\Archiv\3 keeps its path, and rel is that path
        ' relative to the id's folder, starting with ".\".
        Assert.True(db.GetUniqueFilePath(dir, 3, source, target, rel, True))
        Assert.Equal(source, target)
        Assert.Equal(".\Scans\a.pdf", rel)

        Assert.True(db.GetUniqueFilePath(dir, 3, "/tmp/in/scan.pdf", target, rel, False))
        ' With False the file gets a new name under Dokumente: the base name, an underscore, 14
        ' digits and .pdf. The folder is created on the way, and a source without extension still
        ' ends in .pdf.
        Assert.Matches("^Dokumente\\scan_\d{14}\.pdf$", rel)
        Assert.Equal(dir & "\Archiv\3\" & rel, target)
        Assert.True(Directory.Exists(Path.Combine(dir, "Archiv", "3", "Dokumente")))
        Assert.True(db.GetUniqueFilePath(dir, 3, "/tmp/in/scan", target, rel, False))
        Assert.Matches("^Dokumente\\scan_\d{14}\.pdf$", rel)

        ' A missing base folder gives False and empties target and rel, as with GetOutputPath.
        Assert.False(db.GetUniqueFilePath(dir & "/fehlt", 3, "/tmp/in/scan.pdf", target, rel, False))
        Assert.Equal("", target & rel)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub EnsureTrailingSeparator_And_TrimCommonPrefix_AsCommented()
        Dim db As New DatabaseAccess
        ' A separator is added only when missing, and an empty string stays empty instead of
        ' becoming "\".
        Assert.Equal("C:\A\", db.EnsureTrailingSeparator("C:\A"))
        Assert.Equal("C:\A\", db.EnsureTrailingSeparator("C:\A\"))
        Assert.Equal("", db.EnsureTrailingSeparator(""))
        ' What follows the shared start is returned from whichever argument is longer. For "abc"
        ' and "xyz", with nothing shared, the first argument comes back whole.
        Assert.Equal("b.pdf", db.TrimCommonPrefix("C:\A\", "C:\A\b.pdf"))
        Assert.Equal("b.pdf", db.TrimCommonPrefix("C:\A\b.pdf", "C:\A\"))
        Assert.Equal("abc", db.TrimCommonPrefix("abc", "xyz"))
    End Sub

End Class
