Imports System.IO
Imports Xunit

''' <summary>
''' Tests of GarnoTo.DbSqLiteDataAccess, each on database files in a folder of its own.
''' </summary>
Public Class DbSqLiteDataAccessTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, and the GUID suffix gives each one its own
    ''' folder, so no test sees another's files.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "GarnoToTests_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The connection state of this object carries from call to call within one test.
    ''' </summary>
    Private ReadOnly _db As New GarnoTo.DbSqLiteDataAccess

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    ''' <summary>
    ''' The connection is closed before the folder goes, so the database file is not held open
    ''' during the delete; a False result from CloseConnection when nothing is open is ignored.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _db.CloseConnection()
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' Creates and opens test.db in the test folder, failing the test with the last error at either
    ''' step, and returns the path.
    ''' </summary>
    Private Function OpenNewDatabase() As String
        Dim sFile As String = Path.Combine(_folder, "test.db")
        Assert.True(_db.CreateDatabaseFile(sFile), _db.GetLastError())
        Assert.True(_db.OpenConnection(sFile), _db.GetLastError())
        Return sFile
    End Function

    <Fact>
    Public Sub CreateDatabaseFile_MakesAnEmptyFile_AndRefusesAnExistingOne()
        Dim sFile As String = Path.Combine(_folder, "new.db")
        Assert.True(_db.CreateDatabaseFile(sFile))
        ' A fresh database file has zero length, so CreateDatabaseFile writes no pages itself.
        Assert.Equal(0L, New FileInfo(sFile).Length)

        ' A second create on the same path is refused, and the message names the path.
        Assert.False(_db.CreateDatabaseFile(sFile))
        Assert.Equal("SQLite database file " & sFile & " already exists.", _db.GetLastError())
    End Sub

    <Fact>
    Public Sub DeleteDatabaseFile_RemovesTheFile_AndRefusesAMissingOne()
        Dim sFile As String = Path.Combine(_folder, "gone.db")
        _db.CreateDatabaseFile(sFile)
        Assert.True(_db.DeleteDatabaseFile(sFile))
        Assert.False(File.Exists(sFile))

        Assert.False(_db.DeleteDatabaseFile(sFile))
        Assert.Equal("SQLite database file " & sFile & " does not exist.", _db.GetLastError())
    End Sub

    <Fact>
    Public Sub OpenAndCloseConnection_TrackTheConnection()
        ' Opening a file that does not exist fails and leaves the object unconnected, so
        ' OpenConnection never creates the file.
        Assert.False(_db.OpenConnection(Path.Combine(_folder, "missing.db")))
        Assert.False(_db.IsConnected())

        OpenNewDatabase()
        Assert.True(_db.IsConnected())
        Assert.True(_db.CloseConnection())
        Assert.False(_db.IsConnected())

        ' A second close fails with its own message instead of passing silently.
        Assert.False(_db.CloseConnection())
        Assert.Equal("Not connected to database.", _db.GetLastError())
    End Sub

    <Fact>
    Public Sub SetDatabaseEncryption_LocksTheFileBehindThePassword()
        Dim sFile As String = OpenNewDatabase()
        _db.CreateSnippetsDatabaseTable()
        ' A row written before encryption shows that SetDatabaseEncryption keeps the data.
        _db.ExecuteSqlNonQuery("INSERT INTO Snippets (SnippetDesc) VALUES ('kept')")
        _db.CloseConnection()

        ' SetDatabaseEncryption works on a path, so the connection is closed first.
        Assert.True(_db.SetDatabaseEncryption(sFile, "s3cret"), _db.GetLastError())

        ' Neither a missing nor a wrong password is checked at open time here; the failure shows
        ' up at the first query, which returns Nothing with a message.
        For Each sVersion As String In {"Version=3", "Version=3;Password=wrong"}
            _db.OpenConnection(sFile, sVersion)
            Assert.Null(_db.ExecuteSqlQuery("SELECT * FROM Snippets"))
            Assert.NotEqual("", _db.GetLastError())
            _db.CloseConnection()
        Next

        ' The right password in the connection version string opens the file and the earlier row
        ' reads back.
        Assert.True(_db.OpenConnection(sFile, "Version=3;Password=s3cret"), _db.GetLastError())
        Dim dt As DataTable = _db.ExecuteSqlQuery("SELECT SnippetDesc FROM Snippets")
        Assert.Equal("kept", dt.Rows(0)("SnippetDesc"))

        Assert.False(_db.SetDatabaseEncryption(Path.Combine(_folder, "missing.db"), "s3cret"))
        Assert.EndsWith("does not exist.", _db.GetLastError())
    End Sub

    <Fact>
    Public Sub CompressAndDecompress_AreDeprecated_AndLeaveTheFileAlone()
        Dim sFile As String = OpenNewDatabase()
        _db.CreateSnippetsDatabaseTable()
        Dim lLength As Long = New FileInfo(sFile).Length

        ' The compress call returns True but sets a message containing "depracated" and leaves the
        ' file length unchanged; decompress returns False.
        Assert.True(_db.CompressDatabaseFile(sFile))
        Assert.Contains("depracated", _db.GetLastError())
        Assert.Equal(lLength, New FileInfo(sFile).Length)
        Assert.False(_db.DecompressDatabaseFile(sFile))

        Assert.False(_db.CompressDatabaseFile(Path.Combine(_folder, "missing.db")))
        Assert.EndsWith("does not exist.", _db.GetLastError())
    End Sub

    <Fact>
    Public Sub ExecuteSqlQuery_ReturnsTheRows_OrNothingOnFailure()
        ' Without a connection the query result is Nothing, not an empty table.
        Assert.Null(_db.ExecuteSqlQuery("SELECT 1"))
        Assert.Equal("Not connected to database.", _db.GetLastError())

        OpenNewDatabase()
        ' One call can run several statements separated by semicolons.
        _db.ExecuteSqlNonQuery("CREATE TABLE Item (Name TEXT); INSERT INTO Item VALUES ('a'), ('b')")
        Dim dt As DataTable = _db.ExecuteSqlQuery("SELECT Name FROM Item ORDER BY Name")
        ' ORDER BY makes the row order fixed, so the sequence can be compared directly.
        Assert.Equal({"a", "b"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))

        Assert.Null(_db.ExecuteSqlQuery("SELECT * FROM NoSuchTable"))
        Assert.Contains("no such table", _db.GetLastError())
    End Sub

    <Fact>
    Public Sub ExecuteSqlNonQuery_CountsTheRowsItChanged()
        OpenNewDatabase()
        Assert.True(_db.ExecuteSqlNonQuery("CREATE TABLE Item (Name TEXT)"))
        Assert.True(_db.ExecuteSqlNonQuery("INSERT INTO Item VALUES ('a'), ('b'), ('c')"))
        ' The count comes back as a string; a three-row insert gives "3".
        Assert.Equal("3", _db.GetRecordsAffected())

        Assert.False(_db.ExecuteSqlNonQuery("INSERT INTO NoSuchTable VALUES (1)"))
        ' After a failed statement the count is reset to "0".
        Assert.Equal("0", _db.GetRecordsAffected())
        Assert.Contains("no such table", _db.GetLastError())
    End Sub

    <Fact>
    Public Sub GetLastInsertRowid_GivesTheNewRowsId()
        ' -2 is the result when there is no connection.
        Assert.Equal(-2, _db.GetLastInsertRowid())

        OpenNewDatabase()
        _db.CreateSnippetsDatabaseTable()
        _db.ExecuteSqlNonQuery("INSERT INTO Snippets (SnippetDesc) VALUES ('one'), ('two')")
        ' On a new table the second of two inserted rows gets rowid 2.
        Assert.Equal(2, _db.GetLastInsertRowid())
    End Sub

    <Fact>
    Public Sub InsertNameWithTextBlock_StoresTheTextAsItStands()
        ' The text holds an apostrophe, double quotes, CR LF, a semicolon and a DROP statement;
        ' reading it back unchanged shows it is bound as @TextField1 and never spliced into the
        ' SQL.
        Dim sText As String = "It's a ""quoted"" block;" & vbCrLf & "DROP TABLE Snippets;" & vbLf
        Assert.False(_db.InsertNameWithTextBlock("INSERT INTO Snippets (SnippetText) VALUES (@TextField1)", sText))
        Assert.Equal("Not connected to database.", _db.GetLastError())

        OpenNewDatabase()
        _db.CreateSnippetsDatabaseTable()
        ' Literal values and the @TextField1 parameter can be mixed in one statement.
        Assert.True(_db.InsertNameWithTextBlock("INSERT INTO Snippets (SnippetDesc, SnippetText) VALUES ('block', @TextField1)", sText), _db.GetLastError())
        Assert.Equal("1", _db.GetRecordsAffected())
        Assert.Equal(sText, _db.ExecuteSqlQuery("SELECT SnippetText FROM Snippets").Rows(0)("SnippetText"))
    End Sub

    Private Sub CreateNextNumberTable()
        ' The table definition is read from NextNumberTable.sql in the test output folder, so that
        ' file must be copied there.
        Dim sSQL As String = _db.ReadTextFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NextNumberTable.sql"))
        Assert.True(_db.ExecuteSqlNonQuery(sSQL), _db.GetLastError())
    End Sub

    <Fact>
    Public Sub GetNextNumber_CountsEachKeyOnItsOwn()
        OpenNewDatabase()
        CreateNextNumberTable()
        ' Each key counts from 1 on its own, and a key with an apostrophe is handled like any
        ' other.
        Assert.Equal(1, _db.GetNextNumber("Invoice"))
        Assert.Equal(1, _db.GetNextNumber("O'Brien"))
        Assert.Equal(2, _db.GetNextNumber("Invoice"))
        ' CreateNextNumber on a key that already exists returns True without resetting it or using
        ' up a number, so the next value is 3.
        Assert.True(_db.CreateNextNumber("Invoice"))
        Assert.Equal(3, _db.GetNextNumber("Invoice"))
        Assert.Equal(2, _db.GetNextNumber("O'Brien"))
    End Sub

    <Fact>
    Public Sub DeleteNextNumber_RestartsTheKey()
        OpenNewDatabase()
        CreateNextNumberTable()
        _db.GetNextNumber("Invoice")
        _db.GetNextNumber("Invoice")
        ' Deleting a key makes its count start again at 1.
        Assert.True(_db.DeleteNextNumber("Invoice"))
        Assert.Equal(1, _db.GetNextNumber("Invoice"))

        ' Deleting a key that was never created still returns True.
        Assert.True(_db.DeleteNextNumber("NoSuchKey"))
    End Sub

    <Fact>
    Public Sub GetNextNumber_FailsWithoutTheTable()
        OpenNewDatabase()
        ' Without the table the result is -2 and the last error is set.
        Assert.Equal(-2, _db.GetNextNumber("Invoice"))
        Assert.NotEqual("", _db.GetLastError())
    End Sub

    <Fact>
    Public Sub Transactions_CommitKeeps_RollbackDrops()
        OpenNewDatabase()
        _db.ExecuteSqlNonQuery("CREATE TABLE Item (Name TEXT)")

        Assert.True(_db.BeginTransaction())
        _db.ExecuteSqlNonQuery("INSERT INTO Item VALUES ('kept')")
        Assert.True(_db.CommitTransaction())

        Assert.True(_db.BeginTransaction())
        _db.ExecuteSqlNonQuery("INSERT INTO Item VALUES ('dropped')")
        Assert.True(_db.RollbackTransaction())

        Dim dt As DataTable = _db.ExecuteSqlQuery("SELECT Name FROM Item")
        ' Only the committed row is left; the rolled-back insert is gone.
        Assert.Equal("kept", Assert.Single(dt.Rows.Cast(Of DataRow)())("Name"))

        ' Commit with no open transaction fails with a message.
        Assert.False(_db.CommitTransaction())
        Assert.NotEqual("", _db.GetLastError())
    End Sub

    <Fact>
    Public Sub ReadTextFile_GivesTheText_OrEmptyWithAMessage()
        Dim sFile As String = Path.Combine(_folder, "notes.txt")
        File.WriteAllText(sFile, "line one" & vbCrLf & "line two")
        ' The text comes back with its line breaks intact, and a successful read clears the last
        ' error to "".
        Assert.Equal("line one" & vbCrLf & "line two", _db.ReadTextFile(sFile))
        Assert.Equal("", _db.GetLastError())

        ' A missing file gives "" and a message that ends with the file name.
        Assert.Equal("", _db.ReadTextFile(Path.Combine(_folder, "missing.txt")))
        Assert.EndsWith("missing.txt does not exist.", _db.GetLastError())
    End Sub

    <Fact>
    Public Sub SnippetsTable_IsCreatedOnce()
        OpenNewDatabase()
        Assert.False(_db.CheckTableExists("Snippets"))
        Assert.True(_db.CreateSnippetsDatabaseTable())
        ' The name is matched even with spaces around it.
        Assert.True(_db.CheckTableExists(" Snippets "))

        ' A second create fails with "already exists" instead of replacing the table.
        Assert.False(_db.CreateSnippetsDatabaseTable())
        Assert.Contains("already exists", _db.GetLastError())
    End Sub

    <Fact>
    Public Sub BackupDatabaseFile_CopiesUnderTheBackupName()
        Dim sFile As String = OpenNewDatabase()
        _db.CreateSnippetsDatabaseTable()
        ' The connection is closed before the file is copied.
        _db.CloseConnection()
        Dim sBackupFolder As String = Directory.CreateDirectory(Path.Combine(_folder, "bak")).FullName

        Assert.True(_db.BackupDatabaseFile(sFile, sBackupFolder), _db.GetLastError())
        Dim sStamped As String = Assert.Single(Directory.GetFiles(sBackupFolder))
        ' The default backup name is the base name, "_BAK_" and 19 digits, then the original
        ' extension; equal lengths show a full copy.
        Assert.Matches("^test_BAK_\d{19}\.db$", Path.GetFileName(sStamped))
        Assert.Equal(New FileInfo(sFile).Length, New FileInfo(sStamped).Length)

        ' Given "OLD" as the suffix, the name becomes test_OLD.db; the fourth argument decides
        ' whether an existing backup is overwritten (False refuses, True replaces).
        Assert.True(_db.BackupDatabaseFile(sFile, sBackupFolder, False, False, "OLD"), _db.GetLastError())
        Assert.True(File.Exists(Path.Combine(sBackupFolder, "test_OLD.db")))
        Assert.False(_db.BackupDatabaseFile(sFile, sBackupFolder, False, False, "OLD"))
        Assert.Contains("already exists and replace not selected", _db.GetLastError())
        Assert.True(_db.BackupDatabaseFile(sFile, sBackupFolder, False, True, "OLD"), _db.GetLastError())

        ' A missing source cancels the backup with a message.
        Assert.False(_db.BackupDatabaseFile(Path.Combine(_folder, "missing.db"), sBackupFolder))
        Assert.Contains("does not exist. Backup process cancelled.", _db.GetLastError())
    End Sub

End Class
