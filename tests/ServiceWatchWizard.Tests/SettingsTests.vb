Imports Microsoft.Win32

Public Class SettingsTests
    ''' <summary>
    ''' The GUID gives each test instance its own key under HKCU, so values from earlier runs or
    ''' other tests are never read.
    ''' </summary>
    Private ReadOnly strKey As String = "Software\ServiceWatchWizard.Tests\" & Guid.NewGuid().ToString("N")

    <Fact>
    Public Sub SetRegValueCreatesTheKeyAndGetRegValueReadsItBack()
        ' Before the key exists, reading a value is expected to give an empty string.
        Assert.Equal("", GetRegValue(RegistryHive.CurrentUser, strKey, "Interval"))

        ' False is the expected result for a successful write, which also creates the key.
        Assert.False(SetRegValue(RegistryHive.CurrentUser, strKey, "Interval", "60"))
        Assert.Equal("60", GetRegValue(RegistryHive.CurrentUser, strKey, "Interval"))
    End Sub

    <Fact>
    Public Sub DeleteRegKeyLeavesTheKeyEmpty()
        SetRegValue(RegistryHive.CurrentUser, strKey, "Interval", "60")

        Assert.False(DeleteRegKey(RegistryHive.CurrentUser, strKey))
        ' OpenSubKey would return Nothing if the key itself were gone. This line therefore also
        ' checks that the key remains, only with no values.
        Assert.Empty(Registry.CurrentUser.OpenSubKey(strKey).GetValueNames())
    End Sub

    <Fact>
    Public Sub DeleteRegKeyOfAKeyWithAChildKeyShowsTheError()
        ' Creates a child key so that the key being deleted has a subkey.
        Registry.CurrentUser.CreateSubKey(strKey & "\Child")
        Dim blnResult As Boolean = False
        Dim strErrInfo As String = ""

        Assert.Equal(1, CountMessageBoxes(Sub() blnResult = DeleteRegKey(RegistryHive.CurrentUser, strKey, strErrInfo)))
        Assert.True(blnResult)
        ' The error text is expected to name the key path.
        Assert.Contains(strKey, strErrInfo)
    End Sub

    <Fact>
    Public Sub LogEventWritesBothEntriesToTheNamedLog()
        ' A fresh log name for each run means the log holds only the two entries written below.
        Dim strLogName As String = "SWTests" & Guid.NewGuid().ToString("N").Substring(0, 8)

        LogEvent("Service stopped", strLogName & "Source", strLogName, EventLogEntryType.Warning)
        LogEvent("Service started", strLogName & "Source", strLogName, EventLogEntryType.Information)

        ' The entries are expected in the order they were written, each with its own type and the
        ' shared source.
        Dim entries As EventLogEntry() = New EventLog(strLogName).Entries.Cast(Of EventLogEntry).ToArray()
        Assert.Equal({"Service stopped", "Service started"}, entries.Select(Function(entry) entry.Message))
        Assert.Equal({"Warning", "Information"}, entries.Select(Function(entry) entry.EntryType.ToString))
        Assert.All(entries, Sub(entry) Assert.Equal(strLogName & "Source", entry.Source))
    End Sub
End Class
