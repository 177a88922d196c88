Imports System.IO
Imports Xunit

Public Class ServiceTests

    ''' <summary>
    ''' The service as mono-service runs it: OnStart subscribes each terminal that AppBoot names,
    ''' and SIGTERM stops it, closing the terminals' ports.
    ''' </summary>
    <Fact>
    Public Sub StartSubscribesEachTerminalAndStopClosesTheirPorts()
        Using objPosLink As New cPosLinkProcess
            ' Removing LogFiles first lets the later assertion prove that OnStart created it.
            If Directory.Exists(Path.Combine(BinPath, "LogFiles")) Then Directory.Delete(Path.Combine(BinPath, "LogFiles"), True)
            Dim szLock As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            ' mono-service writes its process ID into the -l lock file, which the kill in Finally
            ' reads.
            Dim objInfo As New ProcessStartInfo("mono-service", "-l:" & szLock & " """ & Path.Combine(BinPath, "EFTConnect.exe") & """")
            objInfo.UseShellExecute = False
            objInfo.EnvironmentVariables("MONO_IOMAP") = "all"
            ' The ports are polled with WaitUntil because subscribing may still be under way after
            ' mono-service returns.
            Process.Start(objInfo).WaitForExit()
            Try
                Assert.True(objPosLink.Said("> AppBoot"))
                Assert.True(WaitUntil(Function() PortOpen(29101) AndAlso PortOpen(29102)))
                Assert.True(Directory.Exists(Path.Combine(BinPath, "LogFiles")))
            Finally
                ' kill with no signal sends SIGTERM, and the lock file disappearing shows that the
                ' service has exited.
                Process.Start("kill", File.ReadAllText(szLock)).WaitForExit()
            End Try
            Assert.True(WaitUntil(Function() Not File.Exists(szLock)))
            Assert.False(PortOpen(29101) OrElse PortOpen(29102))
        End Using
    End Sub

End Class
