' Wraps one System.Data.SQLite connection held by each instance, and offers file-level operations
' (create, delete, encrypt, back up), ad hoc SQL execution, simple transactions and a per-key
' counter stored in NextNumberTable. OpenConnection builds the connection string from a template
' and sets the connected flag. The query methods check that flag before doing anything, and
' CloseConnection clears it. Most public methods catch every exception, store its message in
' mvLastError and return a failure value (False, Nothing, -2 or an empty string) instead of
' throwing, so callers read GetLastError after a failed call. Some methods also leave status text
' in mvLastError on success, and the counter methods are built on ExecuteSqlQuery and on commands
' run against the same shared connection.
Option Explicit On
Option Infer Off

Imports System.Data.SQLite

''' <summary>
''' All methods share the Friend fields below, so one call's error text or record count is
''' overwritten by the next call on the same instance.
''' </summary>
Public Class DbSqLiteDataAccess
#Region "Internal Variables"
    ''' <summary>
    ''' Rebuilt from the template below by OpenConnection or SetDatabaseEncryption, and holds the
    ''' last string built.
    ''' </summary>
    Friend mvConnectionString As String = ""
    ''' <summary>
    ''' The two placeholders are replaced by the trimmed file name and version text. For example,
    ''' C:\Data\App.db with the default version gives Data Source=C:\Data\App.db;Version=3;
    ''' </summary>
    Friend mvConnectionStringTemplate As String = "Data Source=@@dbfilename;@@dbversion;"
    ''' <summary>
    ''' Created once with the instance and reused by every open; each command or adapter created
    ''' elsewhere in the class is bound to this connection.
    ''' </summary>
    Friend mvDataConnection As New SQLiteConnection
    Friend mvDataAdapter As SQLiteDataAdapter
    Friend mvDataCommand As SQLiteCommand
    ''' <summary>
    ''' Set by BeginTransaction and used by CommitTransaction and RollbackTransaction; until the
    ''' first BeginTransaction it is Nothing, and commit or rollback then return False.
    ''' </summary>
    Friend mvTransaction As SQLiteTransaction
    ''' <summary>
    ''' Cleared at the start of most methods and filled with the exception message on failure; some
    ''' methods also put success or status text here.
    ''' </summary>
    Friend mvLastError As String = ""
    ''' <summary>
    ''' Set only by OpenConnection and CloseConnection; IsConnected returns it, and the SQL methods
    ''' refuse to run while it is False.
    ''' </summary>
    Friend bConnected As Boolean
    ''' <summary>
    ''' Rows changed by the last ExecuteSqlNonQuery or InsertNameWithTextBlock; both reset it to 0
    ''' first, so a failed call reads as 0.
    ''' </summary>
    Friend mvRecordsAffected As Integer
#End Region

#Region "Connection / Close"

    ''' <summary>
    ''' Closes the shared connection when the flag says it is open. When not connected, the thrown
    ''' exception is caught, its message stored, and Exit Function returns the default False; the
    ''' flag ends up False either way.
    ''' </summary>
    Public Function CloseConnection() As Boolean
        Try
            mvLastError = ""
            If IsConnected() = False Then
                Throw New Exception("Not connected to database.")
            End If

            'clean up
            mvDataConnection.Close()
            bConnected = False
            Return True
        Catch ex As Exception
            mvLastError = ex.Message
            bConnected = False
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Requires an existing file, builds the connection string from the template, opens the shared
    ''' connection and returns the resulting flag; any failure leaves the flag False and the message
    ''' in mvLastError.
    ''' </summary>
    Public Function OpenConnection(ByVal sDbFileName As String, Optional ByVal sDbVersion As String = "Version=3") As Boolean
        Try
            mvLastError = ""
            If System.IO.File.Exists(sDbFileName) = False Then
                Throw New Exception("SQLite database file " & sDbFileName.Trim() & " does not exist.")
            End If


            ' Starting from the template each time keeps the placeholders available for the next
            ' open, since mvConnectionString itself is overwritten.
            mvConnectionString = mvConnectionStringTemplate
            mvConnectionString = mvConnectionString.Replace("@@dbfilename", sDbFileName.Trim)
            mvConnectionString = mvConnectionString.Replace("@@dbversion", sDbVersion.Trim)


            mvDataConnection.ConnectionString = mvConnectionString

            mvDataConnection.Open()

            bConnected = True
            Return bConnected
        Catch ex As Exception
            mvLastError = ex.Message
            bConnected = False
            Return bConnected
        End Try
    End Function
    ''' <summary>
    ''' Opens the shared connection on the given file, calls ChangePassword to set the password,
    ''' then closes it again. The connected flag is not changed here, so this is meant to be called
    ''' while no connection is open.
    ''' </summary>
    Public Function SetDatabaseEncryption(ByVal sDbFileName As String, ByVal sPassword As String, Optional ByVal sDbVersion As String = "Version=3") As Boolean
        Try
            mvLastError = ""
            If System.IO.File.Exists(sDbFileName) = False Then
                Throw New Exception("SQLite database file " & sDbFileName.Trim() & " does not exist.")
            End If


            mvConnectionString = mvConnectionStringTemplate
            mvConnectionString = mvConnectionString.Replace("@@dbfilename", sDbFileName.Trim)
            mvConnectionString = mvConnectionString.Replace("@@dbversion", sDbVersion.Trim)


            mvDataConnection.ConnectionString = mvConnectionString
            mvDataConnection.Open()
            'encrypt the database with the password
            mvDataConnection.ChangePassword(sPassword)
            mvDataConnection.Close()

            Return True
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Refuses to overwrite an existing file; CreateFile then makes a new database file that
    ''' OpenConnection can open.
    ''' </summary>
    Public Function CreateDatabaseFile(ByVal sDbFileName As String) As Boolean
        Try
            mvLastError = ""
            If System.IO.File.Exists(sDbFileName) = True Then
                Throw New Exception("SQLite database file " & sDbFileName.Trim() & " already exists.")
            End If
            SQLite.SQLiteConnection.CreateFile(sDbFileName)

            Return True
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the database file after confirming it exists; a missing file counts as an error and
    ''' returns False.
    ''' </summary>
    Public Function DeleteDatabaseFile(ByVal sDbFileName As String) As Boolean
        Try
            mvLastError = ""
            If System.IO.File.Exists(sDbFileName) = False Then
                Throw New Exception("SQLite database file " & sDbFileName.Trim() & " does not exist.")
            End If

            System.IO.File.Delete(sDbFileName)

            Return True
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does no compression: it returns True with the status text left in mvLastError when the file
    ''' exists, and False with the not-found message otherwise.
    ''' </summary>
    Public Function CompressDatabaseFile(ByVal sDbFileName As String) As Boolean
        Try
            mvLastError = ""
            mvLastError = "SQLite compression has been depracated in the provider. This method still exists for future use."
            If System.IO.File.Exists(sDbFileName) = False Then
                Throw New Exception("SQLite database file " & sDbFileName.Trim() & " does not exist.")
            End If

            Return True
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Performs no work and returns False with mvLastError left empty.
    ''' </summary>
    Public Function DecompressDatabaseFile(ByVal sDbFileName As String) As Boolean
        Try
            mvLastError = ""

            Return False
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Status and Error Functions"

    ''' <summary>
    ''' Reports the flag kept by OpenConnection and CloseConnection rather than asking the
    ''' connection object for its state.
    ''' </summary>
    Public Function IsConnected() As Boolean
        Return bConnected
    End Function

#End Region

#Region "Other Functions"
    ''' <summary>
    ''' Runs any SQL through a data adapter on the shared connection and returns the filled table,
    ''' or Nothing on failure, so callers must test for Nothing before reading Rows. The Using block
    ''' disposes only the adapter, and the returned table stays usable.
    ''' </summary>
    Public Function ExecuteSqlQuery(ByVal sSQL As String) As DataTable

        Try
            mvLastError = ""

            If IsConnected() = False Then
                Throw New Exception("Not connected to database.")
            End If

            'Create the DataAdapter & DataTable
            Using daDataAdapter As New SQLiteDataAdapter(sSQL, mvDataConnection)
                Dim dt As New DataTable
                'Fill the DataTable.

                daDataAdapter.Fill(dt)

                Return dt

            End Using


        Catch ex As Exception
            mvLastError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Asks SQLite for the rowid of the most recent successful insert on this connection, so it
    ''' must run on the same connection after the insert. It returns -2 on any error.
    ''' </summary>
    Public Function GetLastInsertRowid() As Integer
        Dim sSQL As String = "select last_insert_rowid()"
        Dim sResult As String = ""

        Try
            mvLastError = ""

            If IsConnected() = False Then
                Throw New Exception("Not connected to database.")
            End If

            Using dbcommand As New SQLiteCommand(sSQL, mvDataConnection)
                ' The scalar is turned to text and back to Integer; a rowid beyond the Integer
                ' range makes the conversion throw, which is reported as -2.
                sResult = CStr(dbcommand.ExecuteScalar)
                Return Convert.ToInt32(sResult)
            End Using
        Catch ex As Exception
            mvLastError = ex.Message
            Return -2
        End Try

    End Function
    ''' <summary>
    ''' Runs a statement that returns no rows and records the affected count for GetRecordsAffected;
    ''' any SQL error returns False with the message stored.
    ''' </summary>
    Public Function ExecuteSqlNonQuery(ByVal sSQL As String) As Boolean
        Try
            mvLastError = ""
            mvRecordsAffected = 0

            If IsConnected() = False Then
                Throw New Exception("Not connected to database.")
            End If

            Using dbcommand As New SQLiteCommand(sSQL, mvDataConnection)
                mvRecordsAffected = dbcommand.ExecuteNonQuery
                Return True
            End Using

        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Next Number Functions"
    ' Simulates the next number system object in various applications. 
    ' You can do a GetNextNumber(NextNumberKey) and it will simply return the next number starting
    ' with 1. Each call that is made, the next number is incremented.

    Public Function GetNextNumber(ByVal sAppKey As String) As Integer
        ' Returns the stored value plus one after writing it back, or -2 on any failure. Because
        ' CreateNextNumber inserts a missing key with value 0, a new key yields 1 on its first
        ' call.
        Try
            mvLastError = ""

            If IsConnected() = False Then
                Throw New Exception("Not connected to database.")
            End If
            'try to create it - Only creates if not found - if found then this function returns true 
            If CreateNextNumber(Trim(sAppKey)) = False Then
                Throw New Exception(GetLastError())
            End If
            'Get current settings from the NextNumberTable
            Dim sSQL As String
            ' Quotes in the key are doubled, so a key like ab'c becomes 'ab''c' and stays one SQL
            ' literal; every counter query escapes the key the same way.
            sSQL = "Select * FROM NextNumberTable WHERE NextNumberKey = '" & Replace(Trim(sAppKey), "'", "''") & "'"

            Dim dt As DataTable
            dt = ExecuteSqlQuery(sSQL)
            ' Exactly one row must exist for the key; zero rows and several rows both end here and
            ' return -2.
            If dt.Rows.Count < 1 Or dt.Rows.Count > 1 Then
                Throw New Exception("More than one next number record found.")
            End If
            Dim row As DataRow
            'if a record is returned, get the older settings

            Dim dtOLDtimestamp As DateTime
            Dim iNEWintValue As Integer
            Dim dtNEWtimestamp As DateTime

            'get the current values
            row = dt.Rows(0)
            ' The old timestamp is kept so the update below can confirm the row has not changed
            ' since it was read.
            dtOLDtimestamp = CDate(row.Item("NextNumberTimestamp"))
            ' For example, a stored value of 4 gives 5, which is written back and returned.
            iNEWintValue = CInt(row.Item("NextNumberValue") + 1)
            dtNEWtimestamp = Now

            'try to UPDATE the number after reserving the next value by INCREMENTING the value
            'check by getting comity count and see if only 1 row affected
            sSQL = "Update NextNumberTable SET " & "NextNumberValue = " & iNEWintValue & "," & "NextNumberTimestamp='" & dtNEWtimestamp.ToString & "'" & " WHERE NextNumberKey = '" & Replace(Trim(sAppKey), "'", "''") & "' and NextNumberTimestamp='" & dtOLDtimestamp.ToString & "'"

            Dim iResultCount As Integer
            ' The WHERE clause also matches the old timestamp text. If another writer updated the
            ' row in between, zero rows change and the call returns -2 instead of handing out the
            ' same number twice.
            Using dbcommand As New SQLiteCommand(sSQL, mvDataConnection)
                iResultCount = dbcommand.ExecuteNonQuery()
                If iResultCount <> 1 Then
                    Throw New Exception(iResultCount & " rows were updated when trying to set new next number. GetNextNumber failed.")
                End If
                'only return upon 1 row affected by the update

                Return iNEWintValue
            End Using
        Catch ex As Exception
            mvLastError = ex.Message
            Return -2
        End Try

    End Function
    ''' <summary>
    ''' Makes sure a counter row exists for the key. When one is found it returns True without
    ''' changes and leaves a status message in mvLastError; otherwise it inserts the row with value
    ''' 0 and the current time. A query or insert failure returns False.
    ''' </summary>
    Public Function CreateNextNumber(ByVal sAppKey As String) As Boolean
        Try
            mvLastError = ""

            If IsConnected() = False Then
                Throw New Exception("Not connected to database.")
            End If

            'Try to get the record if found, 
            'Get current settings from the NextNumberTable
            Dim sSQL As String
            sSQL = "Select * FROM NextNumberTable WHERE NextNumberKey = '" & Replace(Trim(sAppKey), "'", "''") & "'"

            Dim dt As DataTable
            dt = ExecuteSqlQuery(sSQL)
            ' ExecuteSqlQuery returns Nothing on failure and has already stored the reason, which
            ' is rethrown here so the catch keeps it.
            If dt Is Nothing Then Throw New Exception(GetLastError())
            If dt.Rows.Count < 1 Then
                'do nothing
            Else
                mvLastError = "Record already found for app key " & sAppKey
                'return true since it aleady exists, that is all we wanted to be sure it exists
                Return True
            End If

            'if a record is not returned do an insert
            Dim dtNEWtimestamp As DateTime

            dtNEWtimestamp = Now

            sSQL = "insert into NextNumberTable (NextNumberKey,NextNumberValue,NextNumberTimestamp) " & "VALUES('" & Replace(Trim(sAppKey), "'", "''") & "',0,'" & dtNEWtimestamp.ToString & "')"

            Dim iResultCount As Integer
            Using dbcommand As New SQLiteCommand(sSQL, mvDataConnection)
                iResultCount = dbcommand.ExecuteNonQuery()
                ' Success means exactly one inserted row.
                If iResultCount <> 1 Then
                    'the insert failed
                    Throw New Exception(iResultCount & " rows were inserted when trying to set new next number. CreateNextNumber failed.")
                End If

                Return True
            End Using


        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes the counter row for the key. A missing row counts as success, with a status message
    ''' left in mvLastError.
    ''' </summary>
    Public Function DeleteNextNumber(ByVal sAppKey As String) As Boolean
        Try
            mvLastError = ""

            If IsConnected() = False Then
                Throw New Exception("Not connected to database.")
            End If


            'Try to get the record if found, 
            'Get current settings from the NextNumberTable
            Dim sSQL As String
            sSQL = "Select * FROM NextNumberTable WHERE NextNumberKey = '" & Replace(Trim(sAppKey), "'", "''") & "'"

            Dim dt As DataTable
            dt = ExecuteSqlQuery(sSQL)
            If dt Is Nothing Then Throw New Exception(GetLastError())
            If dt.Rows.Count < 1 Then
                'do nothing
                mvLastError = "Record not found for app key " & sAppKey
                'return true since it aleady deleted, that is all our goal
                Return True
            End If

            sSQL = "delete from NextNumberTable where NextNumberKey = '" & Replace(Trim(sAppKey), "'", "''") & "'"
            Dim iResultCount As Integer
            Using dbcommand As New SQLiteCommand(sSQL, mvDataConnection)

                iResultCount = dbcommand.ExecuteNonQuery

                ' If the key matched several rows, all of them are already deleted when this check
                ' fails and returns False.
                If iResultCount <> 1 Then ' then bad
                    Throw New Exception(iResultCount & " rows were deleted when trying to set new next number. CreateNextNumber failed.")
                End If

                Return True
            End Using
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Transaction Functions"

    ''' <summary>
    ''' Starts a transaction on the shared connection and keeps it for commit or rollback; it fails
    ''' when the connection is not open. It does not clear mvLastError first, so older text remains
    ''' after success.
    ''' </summary>
    Public Function BeginTransaction() As Boolean
        Try
            mvTransaction = mvDataConnection.BeginTransaction()
            Return True

        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Commits the transaction from BeginTransaction; without one, mvTransaction is Nothing and the
    ''' resulting exception returns False.
    ''' </summary>
    Public Function CommitTransaction() As Boolean
        Try
            'Commits the database changes associated with a transaction and ends the transaction
            mvTransaction.Commit()
            Return True
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Rolls back the stored transaction, with the same Nothing case as CommitTransaction.
    ''' </summary>
    Public Function RollbackTransaction() As Boolean
        Try
            'Rolls back a transaction
            mvTransaction.Rollback()
            Return True
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try

    End Function


#End Region

#Region "Additional"
    ''' <summary>
    ''' Returns the text set by the most recent method that set it, which may be an error or a
    ''' status message from a successful call.
    ''' </summary>
    Public Function GetLastError() As String
        GetLastError = mvLastError
    End Function
    ''' <summary>
    ''' Returns the count as text, for example "3" after an update of three rows.
    ''' </summary>
    Public Function GetRecordsAffected() As String
        Return CStr(mvRecordsAffected)
    End Function


    ''' <summary>
    ''' Runs caller-supplied SQL with one string parameter named TextField1 bound to sTextBlock, so
    ''' the text block travels as a parameter value instead of being joined into the SQL. The
    ''' statement must contain a placeholder with that name.
    ''' </summary>
    Public Function InsertNameWithTextBlock(sSQL As String, sTextBlock As String) As Boolean
        Try
            mvLastError = ""
            mvRecordsAffected = 0
            If IsConnected() = False Then
                Throw New Exception("Not connected to database.")
            End If
            Using dbcommand As New SQLiteCommand(sSQL, mvDataConnection)
                dbcommand.Parameters.Add("TextField1", DbType.String)
                dbcommand.Parameters("TextField1").Value = sTextBlock
                mvRecordsAffected = dbcommand.ExecuteNonQuery
                Return True
            End Using
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the whole file as a string, or an empty string on failure. An empty file also gives
    ''' an empty string, so GetLastError tells the two apart.
    ''' </summary>
    Public Function ReadTextFile(ByVal sFile As String) As String
        Dim sContents As String
        Try
            mvLastError = ""

            If System.IO.File.Exists(sFile) = False Then
                Throw New Exception("File " & sFile & " does not exist.")
            End If
            Using objReader As New System.IO.StreamReader(sFile)
                sContents = objReader.ReadToEnd
            End Using
            Return sContents
        Catch ex As Exception
            mvLastError = ex.Message
            Return ""
        End Try
    End Function
#End Region
#Region "Database Backup"
    ''' <summary>
    ''' Creates the Snippets table through ExecuteSqlNonQuery, so a connection must be open. If the
    ''' table already exists, SQLite reports an error and this returns False; CheckTableExists can
    ''' be called first.
    ''' </summary>
    Public Function CreateSnippetsDatabaseTable() As Boolean
        Try

            mvLastError = ""
            Dim sSQL As String = "CREATE TABLE 'Snippets' ('ID'" & vbTab & "INTEGER Not NULL PRIMARY KEY AUTOINCREMENT UNIQUE,'SnippetDesc'" & vbTab & "TEXT, 'SnippetText' TEXT,'SnippetNotes'" & vbTab & "TEXT,'SnippetCategory' TEXT,'SnippetType' TEXT)"
            If Me.ExecuteSqlNonQuery(sSQL) = False Then Throw New Exception(Me.GetLastError)
            Return True
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks the name up in sqlite_master and returns True only when exactly one table row matches.
    ''' A failed query, including one refused because there is no connection, also returns False,
    ''' and ExecuteSqlQuery leaves the reason in mvLastError.
    ''' </summary>
    Public Function CheckTableExists(ByVal sTableName As String) As Boolean
        Try
            mvLastError = ""

            Dim dtTableResult As DataTable
            Dim sSQLCheck As String = "SELECT name FROM sqlite_master WHERE type='table' AND name='@@tablename'"
            ' Quotes in the name are doubled so it stays a single SQL literal, and surrounding
            ' spaces are trimmed.
            sSQLCheck = sSQLCheck.Replace("@@tablename", sTableName.Trim.Replace("'", "''"))
            dtTableResult = Me.ExecuteSqlQuery(sSQLCheck)

            If dtTableResult IsNot Nothing Then
                If dtTableResult.Rows.Count = 1 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the database file into the destination directory under a name built from the source
    ''' name and the suffix, optionally with a timestamp. It then checks the copy by comparing file
    ''' lengths. On success, mvLastError holds a message naming both files.
    ''' </summary>
    Public Function BackupDatabaseFile(ByVal strSqLiteFile As String, ByVal strDestinationDirectory As String,
                                       Optional uniquetimestampfile As Boolean = True,
                                       Optional replace As Boolean = False,
                                       Optional strBackupSuffix As String = "BAK") As Boolean
        Dim strDestinationFile As String = ""
        Try
            mvLastError = ""
            ' A blank suffix falls back to BAK, so the backup name always carries a suffix.
            If strBackupSuffix.Trim = "" Then
                strBackupSuffix = "BAK"
            End If
            If System.IO.File.Exists(strSqLiteFile) = False Then
                Throw New Exception(String.Format("Source file {0} does not exist. Backup process cancelled.", strSqLiteFile))
            End If

            If uniquetimestampfile = True Then
                ' For example, D:\Data\Snippets.db backed up to D:\Bak gives
                ' D:\Bak\Snippets_BAK_<stamp>.db, where the stamp is the current time in
                ' yyyyMMddHHmmssfffff format.
                strDestinationFile = strDestinationDirectory.Trim & "\" & System.IO.Path.GetFileNameWithoutExtension(strSqLiteFile) & "_" & strBackupSuffix.Trim & "_" & Format(Now, "yyyyMMddHHmmssfffff") & System.IO.Path.GetExtension(strSqLiteFile)
            Else
                ' Without a timestamp the name is fixed: for example, D:\Data\Snippets.db backed
                ' up to D:\Bak gives D:\Bak\Snippets_BAK.db. Repeated backups therefore collide
                ' unless replace is True.
                strDestinationFile = strDestinationDirectory.Trim & "\" & System.IO.Path.GetFileNameWithoutExtension(strSqLiteFile) & "_" & strBackupSuffix.Trim & System.IO.Path.GetExtension(strSqLiteFile)
            End If
            ' The comparison ignores case and surrounding spaces, so copying a file onto itself is
            ' refused.
            If strSqLiteFile.ToLower.Trim = strDestinationFile.ToLower.Trim Then
                Throw New Exception(String.Format("Source file and Destination file names are the same: {0}. Backup process cancelled.", strSqLiteFile))
            End If

            ' With replace set, the old backup is deleted first, because File.Copy without an
            ' overwrite flag fails when the target exists.
            If System.IO.File.Exists(strDestinationFile) = True Then
                'retries should be handled by caller
                If replace = True Then
                    System.IO.File.Delete(strDestinationFile)
                Else
                    'see if file exists and throw an exception
                    Throw New Exception(String.Format("Destination Backup file {0} already exists and replace not selected. Backup process cancelled.", strDestinationFile))
                End If
            End If

            System.IO.File.Copy(strSqLiteFile, strDestinationFile)

            'Always do a file check
            Dim infoSourceFile As New System.IO.FileInfo(strSqLiteFile)
            Dim infoDestinationFile As New System.IO.FileInfo(strDestinationFile)
            ' Equal lengths are the only check made; file contents are not compared.
            If infoSourceFile.Length <> infoDestinationFile.Length Then
                Throw New Exception(String.Format("Error. Files were copied, but {0} size is {1} bytes and {2} size is {3} bytes.", strSqLiteFile, infoSourceFile.Length, strDestinationFile, infoDestinationFile.Length))
            End If

            'success
            mvLastError = String.Format("File {0} backed up to {1}", strSqLiteFile, strDestinationFile)
            Return True
        Catch ex As Exception
            mvLastError = ex.Message
            Return False
        End Try

    End Function
#End Region

End Class
