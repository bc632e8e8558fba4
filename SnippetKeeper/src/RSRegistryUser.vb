' Keeps one per-user registry key under HKEY_CURRENT_USER\Software open and reads, writes and
' resets settings in it as plain strings, CRLF-separated multi-line text and 32-bit integers.
' OpenUserAppKey must succeed before any get, set or reset call, because each one checks the open
' flag first. No public method throws: each clears the last error on entry, stores the exception
' message on failure and returns False, an empty string or zero. Callers need GetLastError to tell
' a failure from a stored empty or zero value.
Imports Microsoft.Win32

Public Class RSRegistryUser

    Private _lastError As String
    Private _userappkey As RegistryKey
    ''' <summary>
    ''' Becomes True only after CreateSubKey returns, and False after a close or a failed open.
    ''' </summary>
    Private _regkeyopen As Boolean = False

    Public Function GetLastError() As String
        Return _lastError
    End Function

    Public Function IsRegKeyOpen() As Boolean
        Return _regkeyopen
    End Function

    Public Function OpenUserAppKey(ByVal strAppKey As String) As Boolean
        Try

            _lastError = ""
            ' CreateSubKey opens the key if it exists or creates it otherwise, opening it
            ' writable. The name is trimmed, so " MyApp " and "MyApp" reach the same key.
            _userappkey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\" & strAppKey.Trim)
            _regkeyopen = True

            Return True

        Catch ex As Exception

            'access denied of no write access to registry key
            _lastError = ex.Message
            _regkeyopen = False
            Return False

        End Try
    End Function

    Public Function SetUserAppValueString(ByVal strValueName As String, ByVal strValue As String) As Boolean
        Try
            _lastError = ""

            ' The guard throws a plain Exception so the shared catch records "Reg key is not
            ' open." as the last error.
            If IsRegKeyOpen() = False Then Throw New Exception("Reg key is not open.")

            _userappkey.SetValue(strValueName, strValue, RegistryValueKind.String)
            Return True

        Catch ex As Exception

            _lastError = ex.Message
            Return False

        End Try
    End Function

    Public Function SetUserAppValueMultiString(ByVal strValueName As String, ByVal strValue As String) As Boolean
        Try
            _lastError = ""

            If IsRegKeyOpen() = False Then Throw New Exception("Reg key is not open.")

            ' For example, "a" & vbCrLf & "b" is stored as two entries {"a", "b"}. Text with a
            ' lone LF stays in one entry, and an empty string becomes one empty entry.
            _userappkey.SetValue(strValueName, Split(strValue, vbCrLf), RegistryValueKind.MultiString)

            Return True

        Catch ex As Exception

            _lastError = ex.Message
            Return False

        End Try
    End Function

    Public Function SetUserAppValueDword(ByVal strValueName As String, ByVal iValue As Integer) As Boolean
        Try
            _lastError = ""

            If IsRegKeyOpen() = False Then Throw New Exception("Reg key is not open.")

            _userappkey.SetValue(strValueName, iValue, RegistryValueKind.DWord)

            Return True

        Catch ex As Exception

            _lastError = ex.Message
            Return False

        End Try
    End Function

    Public Function GetUserAppValueString(ByVal strValueName As String) As String

        Try
            _lastError = ""

            If IsRegKeyOpen() = False Then Throw New Exception("Reg key is not open.")

            ' GetValue returns Nothing for a missing name, so ToString throws and the catch
            ' returns "" with the error set. A DWORD value comes back as its decimal text.
            Return _userappkey.GetValue(strValueName).ToString

        Catch ex As Exception

            _lastError = ex.Message
            Return ""

        End Try

    End Function

    Public Function GetUserAppValueDword(ByVal strValueName As String) As Integer
        Try
            _lastError = ""

            If IsRegKeyOpen() = False Then Throw New Exception("Reg key is not open.")

            ' Convert.ToInt32(Nothing) gives 0, so a missing value returns 0 with no error set. A
            ' string value "42" converts to 42, while non-numeric text throws.
            Return Convert.ToInt32(_userappkey.GetValue(strValueName))

        Catch ex As Exception

            _lastError = ex.Message
            Return 0

        End Try

    End Function

    Public Function GetUserAppValueMultiString(ByVal strValueName As String) As String
        Try
            _lastError = ""

            If IsRegKeyOpen() = False Then Throw New Exception("Reg key is not open.")

            ' This reverses the split in SetUserAppValueMultiString. A missing value, or a value
            ' of another kind, fails the cast or the join and returns "".
            Return String.Join(vbCrLf, CType(_userappkey.GetValue(strValueName), String()))
        Catch ex As Exception
            _lastError = ex.Message
            Return ""
        End Try
    End Function

    Public Function ResetUserAppValueString(ByVal strValueName As String) As Boolean
        Try
            _lastError = ""

            If IsRegKeyOpen() = False Then Throw New Exception("Reg key is not open.")

            _userappkey.SetValue(strValueName, "", RegistryValueKind.String)

            Return True
        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try
    End Function

    Public Function ResetUserAppValueDword(ByVal strValueName As String) As Boolean
        Try
            _lastError = ""

            If IsRegKeyOpen() = False Then Throw New Exception("Reg key is not open.")

            _userappkey.SetValue(strValueName, 0, RegistryValueKind.DWord)

            Return True
        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try
    End Function

    Public Function ResetUserAppValueMultiString(ByVal strValueName As String) As Boolean
        Try
            _lastError = ""

            If IsRegKeyOpen() = False Then Throw New Exception("Reg key is not open.")
            ' An empty array stores a multi-string with no entries, which reads back as "".
            _userappkey.SetValue(strValueName, New String() {}, RegistryValueKind.MultiString)
            Return True
        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try
    End Function

    Public Function CloseUserAppKey() As Boolean

        Try
            _lastError = ""
            ' If no key was ever opened, _userappkey is Nothing and Close throws, so this returns
            ' False and leaves the flag as it was.
            _userappkey.Close()
            _regkeyopen = False
            Return True
        Catch ex As Exception
            _lastError = ex.Message
            Return False
        End Try
    End Function
End Class
