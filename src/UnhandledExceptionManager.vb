''' <summary>
''' Writes any exception that nothing caught to the program's log and, for a console app, to the
''' console. The program is ended only when KillAppOnException is True.
''' </summary>
Public Class UnhandledExceptionManager

    Public Shared Property KillAppOnException As Boolean = True

    Private Shared m_bConsoleApp As Boolean

    Public Shared Sub [AddHandler](ByVal bConsoleApp As Boolean)
        m_bConsoleApp = bConsoleApp
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
    End Sub

    Private Shared Sub OnUnhandledException(ByVal objSender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim szMessage As String = "Unhandled Exception: " & e.ExceptionObject.ToString()
        cLog.Log(cEFTConnectService.AppPath(), cLog.eLogType.ePayScense, szMessage)
        If m_bConsoleApp Then Console.WriteLine(szMessage)
        If KillAppOnException Then Environment.Exit(1)
    End Sub

End Class
