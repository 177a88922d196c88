''' <summary>
''' Sets up UnhandledExceptionManager, then ServiceBase.Run blocks while cEFTConnectService runs as
''' a Windows service.
''' </summary>
Module modMain

    Public Sub Main()
        UnhandledExceptionManager.KillAppOnException = False
        UnhandledExceptionManager.[AddHandler](False)
        ServiceProcess.ServiceBase.Run(New cEFTConnectService)
    End Sub
End Module
