''' <summary>
''' Stores a text file as a snippet: Example.exe database-file text-file
''' The database path is kept under HKEY_CURRENT_USER\Software\SnippetKeeper and read back from there.
''' </summary>
Module Program

    ''' <summary>
    ''' Returns the process exit code: 2 when there are not exactly two arguments, 1 for any failure
    ''' reported through Failed, and 0 once the rows have been listed.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("Usage: Example.exe <database file> <text file>")
            Return 2
        End If

        Dim oRegistry As New SnippetKeeper.RSRegistryUser
        If oRegistry.OpenUserAppKey("SnippetKeeper") = False Then Return Failed(oRegistry.GetLastError())
        If oRegistry.SetUserAppValueString("DatabaseFile", args(0)) = False Then Return Failed(oRegistry.GetLastError())
        ' The path is read back from the registry rather than taken from args(0), so a failed
        ' write or read stops the run before the database is touched; an empty result counts as
        ' failure.
        Dim sDbFileName As String = oRegistry.GetUserAppValueString("DatabaseFile")
        If sDbFileName = "" Then Return Failed(oRegistry.GetLastError())
        oRegistry.CloseUserAppKey()

        Dim oDb As New GarnoTo.DbSqLiteDataAccess
        ' AndAlso runs CreateDatabaseFile only for a missing file, so an existing database is
        ' reused as it stands.
        If System.IO.File.Exists(sDbFileName) = False AndAlso oDb.CreateDatabaseFile(sDbFileName) = False Then Return Failed(oDb.GetLastError())
        If oDb.OpenConnection(sDbFileName) = False Then Return Failed(oDb.GetLastError())
        If oDb.CheckTableExists("Snippets") = False AndAlso oDb.CreateSnippetsDatabaseTable() = False Then Return Failed(oDb.GetLastError())

        Dim sText As String = oDb.ReadTextFile(args(1))
        ' ReadTextFile reports failure through the last error and not its result, so an empty text
        ' file still passes this check.
        If oDb.GetLastError() <> "" Then Return Failed(oDb.GetLastError())
        If oDb.InsertNameWithTextBlock("INSERT INTO Snippets (SnippetText) VALUES (@TextField1)", sText) = False Then Return Failed(oDb.GetLastError())
        ' last_insert_rowid() refers to the insert just above on this connection, so no other
        ' insert may run between the two statements or the wrong row gets the description.
        If oDb.InsertNameWithTextBlock("UPDATE Snippets SET SnippetDesc = @TextField1 WHERE ID = last_insert_rowid()", System.IO.Path.GetFileName(args(1))) = False Then Return Failed(oDb.GetLastError())

        Dim dtSnippets As DataTable = oDb.ExecuteSqlQuery("SELECT ID, SnippetDesc FROM Snippets ORDER BY ID")
        If dtSnippets Is Nothing Then Return Failed(oDb.GetLastError())
        For Each row As DataRow In dtSnippets.Rows
            Console.WriteLine(row("ID") & vbTab & row("SnippetDesc"))
        Next
        oDb.CloseConnection()
        Return 0
    End Function

    ''' <summary>
    ''' Writes the message to standard error and returns 1, so each caller can fail with a single
    ''' Return Failed(...).
    ''' </summary>
    Private Function Failed(ByVal sMessage As String) As Integer
        Console.Error.WriteLine(sMessage)
        Return 1
    End Function

End Module
