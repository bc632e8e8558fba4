Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Tests of SnippetKeeper.RSRegistryUser, each under a key of its own that is removed afterwards.
''' </summary>
Public Class RSRegistryUserTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID suffix gives each test its own key under HKEY_CURRENT_USER\Software, so tests never
    ''' share values.
    ''' </summary>
    Private ReadOnly _appKey As String = "SnippetKeeperTests_" & Guid.NewGuid().ToString("N")
    Private ReadOnly _registry As New SnippetKeeper.RSRegistryUser

    ''' <summary>
    ''' The key is closed before its tree is deleted; False stops the delete from throwing when a
    ''' test never created the key.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _registry.CloseUserAppKey()
        Registry.CurrentUser.DeleteSubKeyTree("Software\" & _appKey, False)
    End Sub

    <Fact>
    Public Sub OpenAndCloseUserAppKey_ValuesLastIntoALaterOpen()
        ' Closing before any open fails and sets the last error.
        Assert.False(_registry.CloseUserAppKey())
        Assert.NotEqual("", _registry.GetLastError())

        Assert.True(_registry.OpenUserAppKey(_appKey), _registry.GetLastError())
        Assert.True(_registry.IsRegKeyOpen())
        _registry.SetUserAppValueString("DatabaseFile", "snippets.db")
        Assert.True(_registry.CloseUserAppKey())
        Assert.False(_registry.IsRegKeyOpen())

        ' Reopening the key reads a value written during the earlier open, so values last past
        ' CloseUserAppKey.
        Assert.True(_registry.OpenUserAppKey(_appKey))
        Assert.Equal("snippets.db", _registry.GetUserAppValueString("DatabaseFile"))
    End Sub

    <Fact>
    Public Sub StringValues_SetGetAndReset()
        _registry.OpenUserAppKey(_appKey)
        ' Quotes inside the value are stored and returned as they stand.
        Assert.True(_registry.SetUserAppValueString("Name", "a ""quoted"" name"))
        Assert.Equal("a ""quoted"" name", _registry.GetUserAppValueString("Name"))
        Assert.True(_registry.ResetUserAppValueString("Name"))
        ' A reset value reads as "" with no error, while a value that was never written (below)
        ' reads as "" with an error set; only GetLastError tells the two apart.
        Assert.Equal("", _registry.GetUserAppValueString("Name"))
        Assert.Equal("", _registry.GetLastError())

        Assert.Equal("", _registry.GetUserAppValueString("NoSuchValue"))
        Assert.NotEqual("", _registry.GetLastError())
    End Sub

    <Fact>
    Public Sub DwordValues_SetGetAndReset_OnlyOnAnOpenKey()
        ' DWORD calls need an open key; while it is closed, set returns False and get returns 0,
        ' each with the same message.
        Assert.False(_registry.SetUserAppValueDword("Count", 42))
        Assert.Equal("Reg key is not open.", _registry.GetLastError())
        Assert.Equal(0, _registry.GetUserAppValueDword("Count"))
        Assert.Equal("Reg key is not open.", _registry.GetLastError())

        _registry.OpenUserAppKey(_appKey)
        Assert.True(_registry.SetUserAppValueDword("Count", 42))
        Assert.Equal(42, _registry.GetUserAppValueDword("Count"))
        ' Resetting a DWORD makes it read back as 0.
        Assert.True(_registry.ResetUserAppValueDword("Count"))
        Assert.Equal(0, _registry.GetUserAppValueDword("Count"))
    End Sub

    <Fact>
    Public Sub MultiStringValues_KeepTheLines()
        Dim sLines As String = "first line" & vbCrLf & "second line"
        ' Multi-string values also need an open key.
        Assert.False(_registry.SetUserAppValueMultiString("Recent", sLines))
        Assert.Equal("Reg key is not open.", _registry.GetLastError())

        _registry.OpenUserAppKey(_appKey)
        Assert.True(_registry.SetUserAppValueMultiString("Recent", sLines), _registry.GetLastError())
        ' A second instance opening the same key sees the value, and the lines come back joined
        ' with CR LF.
        Dim oLater As New SnippetKeeper.RSRegistryUser
        oLater.OpenUserAppKey(_appKey)
        Assert.Equal(sLines, oLater.GetUserAppValueMultiString("Recent"))

        Assert.True(_registry.ResetUserAppValueMultiString("Recent"), _registry.GetLastError())
        ' After a reset the other instance reads "" with no error, so the value is emptied, not
        ' removed.
        Assert.Equal("", oLater.GetUserAppValueMultiString("Recent"))
        Assert.Equal("", oLater.GetLastError())
    End Sub

End Class
