' Installs, removes and controls one Windows service named by ServiceName, with its display text,
' executable path and dependency list held in fields set by the constructor or the properties.
' Installing and removing go through the Service Control Manager by P/Invoke into advapi32, while
' state checks, starting and stopping use System.ServiceProcess.ServiceController.
' UninstallService calls StopService first and deletes only once the service has stopped, and
' InstallService skips creation when ServiceInstalled already finds the name. The start and stop
' helpers poll the status once a second and give up after roughly two minutes, or after one minute
' in WaitForStart.
Option Strict On
Option Explicit On

' Call InstallService from cWindowsService class to install as Windows service
' Call UninstallService from cWindowsService class to remove from services
Public Class cWindowsService

    ' Advapi32.dll function definitions
    ' All marked as entrypoints.
    Declare Auto Function OpenSCManager Lib "advapi32.dll" Alias "OpenSCManager" (ByVal sMachName As String, ByVal sDbName As String, ByVal iAccess As Integer) As IntPtr
    ''' <summary>
    ''' Handles are held as IntPtr, so they keep all their bits in a 64-bit process, and
    ''' IntPtr.Zero means the call failed.
    ''' </summary>
    Declare Auto Function CloseServiceHandle Lib "advapi32.dll" Alias "CloseServiceHandle" (ByVal sHandle As IntPtr) As Integer
    ''' <summary>
    ''' Declare Auto lets the runtime pick the Unicode entry point, so String arguments go out as
    ''' wide strings, and vbNullString arguments arrive as null pointers.
    ''' </summary>
    Declare Auto Function CreateService Lib "advapi32.dll" Alias "CreateService" (ByVal hSCM As IntPtr, ByVal sName As String, ByVal sDisplay As String, ByVal iAccess As Integer, ByVal iSvcType As Integer, ByVal iStartType As Integer, ByVal iError As Integer, ByVal sPath As String, ByVal sGroup As String, ByVal iTag As IntPtr, ByVal sDepends As String, ByVal sUser As String, ByVal sPass As String) As IntPtr
    Declare Auto Function OpenService Lib "advapi32.dll" Alias "OpenService" (ByVal hSCManager As IntPtr, ByVal lpServiceName As String, ByVal dwDesiredAccess As Integer) As IntPtr
    Declare Auto Function DeleteService Lib "advapi32.dll" Alias "DeleteService" (ByVal hSvc As IntPtr) As Boolean
    Declare Auto Function GetLastError Lib "KERNEL32" Alias "GetLastError" () As Integer

    ' constants
    Private Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000

    Private Const SC_MANAGER_CONNECT As Integer = &H1
    Private Const SC_MANAGER_CREATE_SERVICE As Integer = &H2
    Private Const SC_MANAGER_ENUMERATE_SERVICE As Integer = &H4
    Private Const SC_MANAGER_LOCK As Integer = &H8
    Private Const SC_MANAGER_QUERY_LOCK_STATUS As Integer = &H10
    Private Const SC_MANAGER_MODIFY_BOOT_CONFIG As Integer = &H20
    ''' <summary>
    ''' Equals STANDARD_RIGHTS_REQUIRED plus the six manager bits above: &amp;HF0000 + &amp;H3F =
    ''' &amp;HF003F. Asking for every right makes OpenSCManager return a zero handle unless the
    ''' process has administrative rights.
    ''' </summary>
    Private Const SC_MANAGER_ALL_ACCESS As Integer = &HF003F

    Private Const SERVICE_QUERY_CONFIG As Integer = &H1
    Private Const SERVICE_CHANGE_CONFIG As Integer = &H2
    Private Const SERVICE_QUERY_STATUS As Integer = &H4
    Private Const SERVICE_ENUMERATE_DEPENDENTS As Integer = &H8
    Private Const SERVICE_START As Integer = &H10
    Private Const SERVICE_STOP As Integer = &H20
    Private Const SERVICE_PAUSE_CONTINUE As Integer = &H40
    Private Const SERVICE_INTERROGATE As Integer = &H80
    Private Const SERVICE_USER_DEFINED_CONTROL As Integer = &H100
    ''' <summary>
    ''' Likewise &amp;HF0000 + &amp;H1FF, the standard rights plus every per-service bit above. It
    ''' is requested for both the created and the opened service handle.
    ''' </summary>
    Private Const SERVICE_ALL_ACCESS As Integer = &HF01FF


    ''' <summary>
    ''' Settings passed to CreateService: the service runs in its own process, starts automatically
    ''' at system startup, and a failure to start is logged without halting startup.
    ''' </summary>
    Private Const SERVICE_WIN32_OWN_PROCESS As Integer = &H10
    Private Const SERVICE_AUTO_START As Integer = &H2
    Private Const SERVICE_ERROR_NORMAL As Integer = &H1

    ' member variables
    Private m_szServiceName As String = "ServiceName"
    ''' <summary>
    ''' The constructor overwrites all four of these defaults with its arguments.
    ''' </summary>
    Private m_szDisplayName As String = "Service Display Text"
    Private m_szEXELocation As String = String.Empty
    ''' <summary>
    ''' Holds either one service name or several names separated by vbNullChar; InstallService
    ''' appends the final terminator.
    ''' </summary>
    Private m_szDependancy As String = String.Empty

    Public Property EXELocation() As String
        Get
            Return m_szEXELocation
        End Get
        Set(ByVal Value As String)
            m_szEXELocation = Value
        End Set
    End Property
    Public Property Dependancy() As String
        Get
            Return m_szDependancy
        End Get
        Set(ByVal Value As String)
            m_szDependancy = Value
        End Set
    End Property
    Public Property DisplayName() As String
        Get
            Return m_szDisplayName
        End Get
        Set(ByVal Value As String)
            m_szDisplayName = Value
        End Set
    End Property
    Public Property ServiceName() As String
        Get
            Return m_szServiceName
        End Get
        Set(ByVal Value As String)
            m_szServiceName = Value
        End Set
    End Property

    ''' <summary>
    ''' A service that already has this name counts as success and is left unchanged, even if its
    ''' settings differ from these properties.
    ''' </summary>
    Public Function InstallService() As Boolean

        ' check to see if service is already installed, return true if it exists
        If ServiceInstalled() = True Then
            Return True
        End If

        ' dependency parameter marshalling
        Dim szDepends As String
        Dim iSCMhandle As IntPtr
        Dim iSVChandle As IntPtr
        ' Passing vbNullString for both machine and database opens the active services database on
        ' the local computer.
        Dim server As String = vbNullString
        Dim db As String = vbNullString

        ' get a handle to service control mgr.
        iSCMhandle = OpenSCManager(server, db, SC_MANAGER_ALL_ACCESS)

        ' if OpenSCManager returned a handle:
        If (iSCMhandle = IntPtr.Zero) Then
            Return False
        End If

        ' open an existing service or create new.
        ' marshal dependancy list into null-delimited
        ' sequence.

        szDepends = Nothing

        If Not m_szDependancy Is Nothing Then
            If m_szDependancy.Length > 0 Then
                ' The dependency argument is a list of null-terminated names that ends with an
                ' extra null. The marshaller ends the string with one null, so appending
                ' vbNullChar supplies the second: "SvcA" goes out as "SvcA\0\0". With no
                ' dependency the argument stays Nothing and is passed as a null pointer, meaning
                ' none.
                szDepends = m_szDependancy & vbNullChar
            End If
        End If

        ' The service gets no load-order group and no tag. A null account and password make it run
        ' as LocalSystem. EXELocation is stored exactly as given as the binary path the manager
        ' launches.
        iSVChandle = CreateService(iSCMhandle, ServiceName, DisplayName, SERVICE_ALL_ACCESS, SERVICE_WIN32_OWN_PROCESS, SERVICE_AUTO_START, SERVICE_ERROR_NORMAL, m_szEXELocation, vbNullString, IntPtr.Zero, szDepends, vbNullString, vbNullString)

        ' if CreateService returned a handle
        If (iSVChandle = IntPtr.Zero) Then
            ' Each exit after OpenSCManager succeeds closes the handles it opened, the service
            ' handle before the manager handle.
            CloseServiceHandle(iSCMhandle)
            Return False
        End If

        CloseServiceHandle(iSVChandle)
        CloseServiceHandle(iSCMhandle)

        Return True

    End Function

    ''' <summary>
    ''' Returns True when no service of that name exists. Returns False when the service does not
    ''' stop within the StopService wait or any manager call fails.
    ''' </summary>
    Public Function UninstallService() As Boolean
        Dim iHandle As IntPtr
        Dim iHandlesvc As IntPtr

        ' Check to see if service is installed, return true if it's not there
        If ServiceInstalled() = False Then
            Return True
        End If

        ' The service is installed, so try to stop it.  If not drop out!
        If StopService() = False Then
            Return False
        End If

        ' Setup handless and try to delete the service
        iHandle = OpenSCManager(vbNullString, vbNullString, SC_MANAGER_ALL_ACCESS)

        ' if OpenSCManager returned a handle
        If (iHandle = IntPtr.Zero) Then
            Return False
        End If

        ' A zero handle here, for instance when the service disappeared after ServiceInstalled
        ' ran, makes the method return False.
        iHandlesvc = OpenService(iHandle, ServiceName, SERVICE_ALL_ACCESS)

        ' if OpenService returned a handle

        If (iHandlesvc = IntPtr.Zero) Then
            ' Assume already deleted in some way
            CloseServiceHandle(iHandle)
            Return False
        End If

        ' DeleteService only marks the service for deletion; the manager removes it once every
        ' handle to it, including the one closed below, has been released.
        If Not DeleteService(iHandlesvc) Then
            ' Assume already deleted in some way
            CloseServiceHandle(iHandlesvc)
            CloseServiceHandle(iHandle)
            Return False
        End If

        CloseServiceHandle(iHandlesvc)
        CloseServiceHandle(iHandle)

        Return True

    End Function

    ''' <summary>
    ''' Lists every service through GetServices and compares ServiceName without regard to case, so
    ''' "MySvc" matches "mysvc"; DisplayName plays no part. ServiceExists probes the single name
    ''' instead of listing.
    ''' </summary>
    Public Function ServiceInstalled() As Boolean
        Dim aServices As ServiceProcess.ServiceController()
        Dim oSVC As ServiceProcess.ServiceController

        aServices = ServiceProcess.ServiceController.GetServices()

        For Each oSVC In aServices
            If oSVC.ServiceName.ToLower = ServiceName.ToLower Then
                Return True
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' Returns the current status, or Stopped when the controller cannot be built or the name
    ''' cannot be resolved. A missing service therefore looks the same as a stopped one.
    ''' </summary>
    Public Function ServiceState() As ServiceProcess.ServiceControllerStatus
        Dim oSVC As ServiceProcess.ServiceController
        Dim eState As ServiceProcess.ServiceControllerStatus

        eState = ServiceProcess.ServiceControllerStatus.Stopped
        oSVC = Nothing

        Try
            oSVC = New System.ServiceProcess.ServiceController(ServiceName)
        Catch e As Exception
            oSVC = Nothing
        End Try

        If Not oSVC Is Nothing Then
            Dim szSVC As String
            Dim bFailed As Boolean

            szSVC = String.Empty
            bFailed = False

            Try
                ' Reading ServiceName makes the controller look the service up, which throws when
                ' no such service exists. Every method below that builds a controller uses the
                ' same probe before touching Status.
                szSVC = oSVC.ServiceName
            Catch e As Exception
                bFailed = True
            End Try

            If bFailed = False Then
                eState = oSVC.Status
            End If

            oSVC.Dispose()
            oSVC = Nothing

        End If

        Return eState

    End Function

    ''' <summary>
    ''' Stops the service unless it is already Stopped, then starts it unless it is Running, waiting
    ''' after each step. Returns False when either wait runs out or the name cannot be resolved. A
    ''' Stop call that throws skips the stop wait and goes straight to the start step.
    ''' </summary>
    Public Function Restart() As Boolean

        Dim bTimedOut As Boolean
        Dim iWaitCtr As Integer
        Dim oSVC As ServiceProcess.ServiceController

        iWaitCtr = 0
        bTimedOut = False
        oSVC = Nothing

        Try
            oSVC = New System.ServiceProcess.ServiceController(ServiceName)
        Catch e As Exception
            oSVC = Nothing
        End Try

        If Not oSVC Is Nothing Then
            Dim szSVC As String
            Dim bFailed As Boolean

            szSVC = String.Empty
            bFailed = False

            Try
                szSVC = oSVC.ServiceName
            Catch e As Exception
                bFailed = True
            End Try

            If bFailed = False Then

                Dim bStopFailed As Boolean

                bStopFailed = False

                If oSVC.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                    Try
                        oSVC.Stop()
                    Catch ex As Exception
                        bStopFailed = True
                    End Try

                    ' Wait for the service to stop
                    If bStopFailed = False Then
                        iWaitCtr = 0
                        ' The counter rises after each one-second sleep and the loop quits once it
                        ' passes 120, so the wait lasts about 121 seconds. Refresh is needed
                        ' because Status otherwise keeps the value the controller cached.
                        While (oSVC.Status <> ServiceProcess.ServiceControllerStatus.Stopped)
                            System.Threading.Thread.Sleep(1000)
                            iWaitCtr = iWaitCtr + 1
                            If iWaitCtr > 120 Then
                                bTimedOut = True
                                Exit While
                            End If
                            oSVC.Refresh()
                        End While
                    End If

                End If

                ' The start is attempted even after a timed-out stop; Status here is the last
                ' value the controller read.
                If oSVC.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                    Try
                        ' Start errors are ignored; only the wait loop below decides whether the
                        ' service came up.
                        oSVC.Start()
                    Catch ex As Exception
                    End Try

                    ' Wait for the service to start
                    iWaitCtr = 0
                    While (oSVC.Status <> ServiceProcess.ServiceControllerStatus.Running)
                        System.Threading.Thread.Sleep(1000)
                        iWaitCtr = iWaitCtr + 1
                        If iWaitCtr > 120 Then
                            bTimedOut = True
                            Exit While
                        End If
                        oSVC.Refresh()
                    End While

                End If

            Else
                bTimedOut = True
            End If

            oSVC.Dispose()
            oSVC = Nothing

        End If

        Return Not bTimedOut

    End Function

    ''' <summary>
    ''' Called by UninstallService before deleting. Stop errors are ignored and the loop waits up to
    ''' about 121 seconds for Stopped. A timeout or an unresolved name returns False, which blocks
    ''' the uninstall.
    ''' </summary>
    Private Function StopService() As Boolean

        Dim bTimedOut As Boolean
        Dim iWaitCtr As Integer
        Dim oSVC As ServiceProcess.ServiceController

        iWaitCtr = 0
        bTimedOut = False
        oSVC = Nothing

        Try
            oSVC = New System.ServiceProcess.ServiceController(ServiceName)
        Catch e As Exception
            oSVC = Nothing
        End Try

        If Not oSVC Is Nothing Then
            Dim szSVC As String
            Dim bFailed As Boolean

            szSVC = String.Empty
            bFailed = False

            Try
                szSVC = oSVC.ServiceName
            Catch e As Exception
                bFailed = True
            End Try

            If bFailed = False Then
                If oSVC.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                    Try
                        oSVC.Stop()
                    Catch ex As Exception
                    End Try

                    ' Wait for a while to see if it stops
                    iWaitCtr = 0
                    While (oSVC.Status <> ServiceProcess.ServiceControllerStatus.Stopped)
                        System.Threading.Thread.Sleep(1000)
                        iWaitCtr = iWaitCtr + 1
                        If iWaitCtr > 120 Then
                            bTimedOut = True
                            Exit While
                        End If
                        oSVC.Refresh()
                    End While

                End If

            Else
                bTimedOut = True
            End If

            oSVC.Dispose()
            oSVC = Nothing

        End If

        Return Not bTimedOut

    End Function

    ''' <summary>
    ''' Turns a status into display text. Stopped reads as "Waiting For Service To Start" and
    ''' StartPending as "Service Starting". A value outside the enum gives the prefix plus its
    ''' number, e.g. 99 gives "Unknown Service Status 99".
    ''' </summary>
    Public Function StateString(ByVal eState As ServiceProcess.ServiceControllerStatus) As String

        StateString = String.Empty

        Select Case eState
            Case ServiceProcess.ServiceControllerStatus.ContinuePending : StateString = "ContinuePending"
            Case ServiceProcess.ServiceControllerStatus.Paused : StateString = "Paused"
            Case ServiceProcess.ServiceControllerStatus.PausePending : StateString = "PausePending"
            Case ServiceProcess.ServiceControllerStatus.Running : StateString = "Running"
            Case ServiceProcess.ServiceControllerStatus.StartPending : StateString = "Service Starting"
            Case ServiceProcess.ServiceControllerStatus.Stopped : StateString = "Waiting For Service To Start"
            Case ServiceProcess.ServiceControllerStatus.StopPending : StateString = "StopPending"
            Case Else : StateString = "Unknown Service Status " & CInt(eState)
        End Select

    End Function
    ''' <summary>
    ''' Calls Start only when the service is Stopped; in pending or paused states it just waits. The
    ''' limit is a one-minute clock deadline rather than a count, so time spent inside each poll
    ''' counts against it. Each poll that still sees a state other than Running passes the status
    ''' name to cLog.LogToIPAddress before checking the deadline and sleeping one second.
    ''' </summary>
    Public Function WaitForStart() As Boolean

        Dim bTimedOut As Boolean
        Dim oSVC As ServiceProcess.ServiceController
        Dim dTime As Date

        bTimedOut = False
        oSVC = Nothing

        Try
            oSVC = New System.ServiceProcess.ServiceController(ServiceName)
        Catch e As Exception
            oSVC = Nothing
        End Try

        If Not oSVC Is Nothing Then
            Dim szSVC As String
            Dim bFailed As Boolean

            szSVC = String.Empty
            bFailed = False

            Try
                szSVC = oSVC.ServiceName
            Catch e As Exception
                bFailed = True
            End Try

            If bFailed = False Then

                If oSVC.Status <> ServiceProcess.ServiceControllerStatus.Running Then

                    If oSVC.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                        Try
                            oSVC.Start()
                            oSVC.Refresh()
                        Catch ex As Exception
                            ' Assume already started or not available. Also assume 
                            ' write error to event log already
                        End Try
                    End If

                    ' Wait for the service to start
                    dTime = Date.Now.AddMinutes(1)
                    ' Refresh comes before each check, so the loop ends as soon as the manager
                    ' reports Running, with no trailing sleep.
                    While (oSVC.Status <> ServiceProcess.ServiceControllerStatus.Running)
                        oSVC.Refresh()
                        If oSVC.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                            cLog.LogToIPAddress(oSVC.Status.ToString)

                            If Date.Compare(Date.Now, dTime) > 0 Then
                                bTimedOut = True
                                Exit While
                            End If
                            System.Threading.Thread.Sleep(1000)
                        End If
                    End While

                End If

            Else
                bTimedOut = True
            End If

            oSVC.Dispose()
            oSVC = Nothing

        End If

        Return Not bTimedOut

    End Function

    ''' <summary>
    ''' Returns True only when the name resolves through the controller lookup; a failure to
    ''' construct the controller or to look the name up leaves it False.
    ''' </summary>
    Public Function ServiceExists() As Boolean
        Dim bExists As Boolean
        Dim oSVC As ServiceProcess.ServiceController

        oSVC = Nothing
        bExists = False

        Try
            oSVC = New System.ServiceProcess.ServiceController(ServiceName)
        Catch e As Exception
            oSVC = Nothing
        End Try

        If Not oSVC Is Nothing Then
            Dim szSVC As String

            szSVC = String.Empty

            Try
                szSVC = oSVC.ServiceName
                bExists = True
            Catch e As Exception
            End Try

            oSVC.Dispose()
            oSVC = Nothing

        End If

        Return bExists

    End Function

    ''' <summary>
    ''' Does nothing and returns True when the service is already Running. With bWaitForStart False,
    ''' the result is True as soon as Start has been tried, even if the call threw. With True it
    ''' waits up to about 121 seconds, as Restart does. An unresolved name returns False.
    ''' </summary>
    Public Function StartService(ByVal bWaitForStart As Boolean) As Boolean

        Dim bTimedOut As Boolean
        Dim iWaitCtr As Integer
        Dim oSVC As ServiceProcess.ServiceController

        iWaitCtr = 0
        bTimedOut = False
        oSVC = Nothing

        Try
            oSVC = New System.ServiceProcess.ServiceController(ServiceName)
        Catch e As Exception
            oSVC = Nothing
        End Try

        If Not oSVC Is Nothing Then
            Dim szSVC As String
            Dim bFailed As Boolean

            szSVC = String.Empty
            bFailed = False

            Try
                szSVC = oSVC.ServiceName
            Catch e As Exception
                bFailed = True
            End Try

            If bFailed = False Then

                If oSVC.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                    Try
                        oSVC.Start()
                    Catch ex As Exception
                        ' Assume already started or not available. Also assume 
                        ' write error to event log already
                    End Try

                    ' Wait for the service to start
                    If bWaitForStart = True Then
                        iWaitCtr = 0

                        While (oSVC.Status <> ServiceProcess.ServiceControllerStatus.Running)
                            System.Threading.Thread.Sleep(1000)
                            iWaitCtr = iWaitCtr + 1
                            If iWaitCtr > 120 Then
                                bTimedOut = True
                                Exit While
                            End If
                            oSVC.Refresh()
                        End While
                    End If

                End If

            Else
                bTimedOut = True
            End If

            oSVC.Dispose()
            oSVC = Nothing

        End If

        Return Not bTimedOut

    End Function

    ''' <summary>
    ''' Stores all four values as given. A Nothing dependency means none. ServiceName is used by
    ''' every lookup, and ServiceInstalled calls ToLower on it, so it must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal szServiceName As String, ByVal szDisplayName As String, ByVal szEXELocation As String, ByVal szDependancy As String)
        MyBase.New()

        m_szServiceName = szServiceName
        m_szDisplayName = szDisplayName
        m_szEXELocation = szEXELocation
        m_szDependancy = szDependancy

    End Sub

End Class
