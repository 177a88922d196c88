Imports System.Configuration
Imports System.ServiceProcess

''' <summary>
''' The Windows service: starts the pay-at-table link and stops it with the service.
''' </summary>
Public Class cEFTConnectService
    Inherits ServiceBase

    ''' <summary>
    ''' Created in OnStart and closed in OnStop, so it lives only as long as the running service.
    ''' </summary>
    Private m_objPayAtTable As cPaySensePayAtTable

    Public Sub New()
        ServiceName = "EFTConnect"
    End Sub

    ''' <summary>
    ''' The exe's folder, ending in a slash.
    ''' </summary>
    Public Shared Function AppPath() As String
        Dim szAppPath As String = IO.Path.GetDirectoryName(GetType(cEFTConnectService).Assembly.Location)
        cUtilities.CheckForLastSlash(szAppPath)
        Return szAppPath
    End Function

    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim szAppPath As String = AppPath()
        ' The folder is made before anything is logged, because each log line goes to a dated file
        ' inside LogFiles, and old files are cleared before the link starts writing new ones.
        cUtilities.CreateFolder(szAppPath & "LogFiles")
        cLog.ClearOldLogFiles(szAppPath)
        ' The setting is read once, at start, so a change to it takes effect only after a restart.
        cLog.LogToIP = cUtilities.StringFromVal(ConfigurationManager.AppSettings("LogToIP"))

        m_objPayAtTable = New cPaySensePayAtTable
        ' The handler is attached before Init, so any status that Init raises is already written
        ' to the file and sent over the network.
        AddHandler m_objPayAtTable.Status, Sub(objSender As Object, szStatus As String)
                                               cLog.Log(szAppPath, cLog.eLogType.ePayScense, szStatus)
                                               cLog.LogToIPAddress(szStatus)
                                           End Sub
        m_objPayAtTable.Init(szAppPath)
    End Sub

    Protected Overrides Sub OnStop()
        m_objPayAtTable.CloseService()
    End Sub

End Class
