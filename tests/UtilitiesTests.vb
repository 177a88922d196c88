Imports System.IO
Imports System.ServiceProcess
Imports Xunit

Public Class UtilitiesTests

    <Fact>
    Public Sub ConversionsGiveTheirDefaultForBadInput()
        Assert.True(cUtilities.StringToBool("yes"))
        ' The test expects a padded " 1" to give False, so StringToBool does not trim its input
        ' before reading it.
        Assert.False(cUtilities.StringToBool(" 1"))
        Assert.False(cUtilities.StringToBool(Nothing))
        ' "2.5" gives 2 and not 3, and text that is not a number, such as "T15", falls back to 0.
        Assert.Equal(2, cUtilities.StringToInt("2.5"))
        Assert.Equal(0, cUtilities.StringToInt("T15"))
        ' LongToVal divides by 100, so 12345 becomes 123.45.
        Assert.Equal(123.45, cUtilities.LongToVal(12345))
    End Sub

    <Fact>
    Public Sub CheckForLastSlashAddsOneSlashOnlyToAPathWithout()
        Dim szPath As String = "C:\Temp"
        ' szPath must be passed ByRef, because the asserts read the changed variable.
        cUtilities.CheckForLastSlash(szPath)
        Assert.Equal("C:\Temp\", szPath)
        cUtilities.CheckForLastSlash(szPath)
        Assert.Equal("C:\Temp\", szPath)
        ' Nothing comes back as an empty string with no slash added.
        szPath = Nothing
        cUtilities.CheckForLastSlash(szPath)
        Assert.Equal(String.Empty, szPath)
    End Sub

    <Fact>
    Public Sub DeleteFilesFromFolderDeletesMatchingFilesOlderThanTheDays()
        Dim szFolder As String = NewAppPath() & "LogFiles"
        For Each szName As String In {"old.Log", "new.Log", "old.txt"}
            File.WriteAllText(Path.Combine(szFolder, szName), "x")
            ' Only the "old" files are backdated 8 days, past the 7-day cutoff.
            If szName.StartsWith("old") Then File.SetLastWriteTime(Path.Combine(szFolder, szName), Date.Now.AddDays(-8))
        Next
        ' old.Log is the only file both matching *.Log and older than 7 days; old.txt is left out
        ' by the pattern.
        Assert.Equal(1L, cUtilities.DeleteFilesFromFolder(szFolder, "*.Log", 7))
        Assert.False(File.Exists(Path.Combine(szFolder, "old.Log")))
        ' With 0 days, new.Log, written moments ago, still counts as old enough to delete.
        Assert.Equal(1L, cUtilities.DeleteFilesFromFolder(szFolder, "*.Log", 0))
        ' A missing folder gives 0 rather than an exception.
        Assert.Equal(0L, cUtilities.DeleteFilesFromFolder(szFolder & "/missing", "*.Log", 0))
        Assert.True(File.Exists(Path.Combine(szFolder, "old.txt")))
    End Sub

    <Fact>
    Public Sub TimerIsDueOnlyOnceItsTimeIsUp()
        Assert.True(New cTimer(0).TimerNowDue)
        Assert.False(New cTimer(60).TimerNowDue)
        ' TimeOutMinutes turns 150 into 2.
        Assert.Equal(2, New cTimer(150).TimeOutMinutes)
    End Sub

    <Fact>
    Public Sub StateStringNamesEachServiceState()
        Dim objService As New cWindowsService("EFTConnect", "EFTConnect", String.Empty, String.Empty)
        Assert.Equal("Running", objService.StateString(ServiceControllerStatus.Running))
        Assert.Equal("Waiting For Service To Start", objService.StateString(ServiceControllerStatus.Stopped))
        ' A value outside the enum gets the fallback text with its number appended.
        Assert.Equal("Unknown Service Status 99", objService.StateString(CType(99, ServiceControllerStatus)))
    End Sub

End Class
