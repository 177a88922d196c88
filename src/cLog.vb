' Writes timestamped log lines to daily files under a LogFiles folder of a given application path,
' and can also send a delimited record as a single UDP datagram to a configured IP address. A
' shared table maps each log type to a file-name suffix; it is filled lazily by InitLogFiles,
' which ClearOldLogFiles, GetLogFileName and the constructor call before using it. File writes and
' table setup share one lock, so concurrent Log calls append whole lines one at a time. UDP sends
' go through the nested cLogToIP class and are serialized by that class's own lock.
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets

Public Class cLog

    ''' <summary>
    ''' Each member is a key into m_arrLogFiles; InitLogFiles registers a suffix for the one value
    ''' defined here.
    ''' </summary>
    Public Enum eLogType As Byte
        ePayScense = 0
    End Enum

    ''' <summary>
    ''' Pairs a log type with the suffix appended to the daily file name and used in the cleanup
    ''' wildcard.
    ''' </summary>
    Private Class cLogFileType
        Private m_szFileName As String
        Private m_eLogID As eLogType

        Public ReadOnly Property FileName() As String
            Get
                ' Callers concatenate the result into paths, so an unset name is returned as an
                ' empty string.
                If m_szFileName Is Nothing Then
                    Return String.Empty
                End If
                Return m_szFileName
            End Get
        End Property

        Public Sub New(ByVal szFileName As String, ByVal eLogfileType As eLogType)
            m_szFileName = szFileName
            m_eLogID = eLogfileType
        End Sub

    End Class

    ''' <summary>
    ''' An empty value turns UDP logging off, because LogToIPAddress returns at once when its length
    ''' is zero.
    ''' </summary>
    Private Shared m_szLogToIP As String = String.Empty

    ''' <summary>
    ''' Keys are eLogType values and values are cLogFileType objects, added only by AddLogFile.
    ''' </summary>
    Private Shared m_arrLogFiles As Hashtable = New Hashtable()

    Public Shared Property LogToIP() As String
        Get
            Return m_szLogToIP
        End Get
        Set(ByVal value As String)
            m_szLogToIP = value
        End Set
    End Property


    ''' <summary>
    ''' Guards both file appends in Log and the one-time fill of m_arrLogFiles in InitLogFiles.
    ''' </summary>
    Private Shared m_objLock As Object = New Object()

    ''' <summary>
    ''' szAppPath is joined directly to "LogFiles\", so it must already end with a path separator.
    ''' </summary>
    Public Shared Sub ClearOldLogFiles(ByVal szAppPath As String)
        InitLogFiles()
        For Each entry As System.Collections.DictionaryEntry In m_arrLogFiles
            Dim fileType As cLogFileType = CType(entry.Value, cLogFileType)
            ' For the PaymentSense suffix the wildcard is "*PaymentSense.Log", which matches the
            ' date-prefixed names Log creates.
            Dim szWildCard As String = "*" & fileType.FileName & ".Log"
            Call cUtilities.DeleteFilesFromFolder(szAppPath & "LogFiles\", szWildCard, 40)
        Next
    End Sub

    Private Shared Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        ' ASCII encoding turns each non-ASCII character into a question mark, so the datagram
        ' holds one byte per character.
        Return (New ASCIIEncoding()).GetBytes(stringToConvert)
    End Function

    ''' <summary>
    ''' cLogToIP is an optional class that Log statements use for logging to another ip address
    ''' using Udp Communication
    ''' </summary>
    ''' <remarks></remarks>
    Private Class cLogToIP
        Private m_szMessage As String
        Private m_szIP As String

        ''' <summary>
        ''' This shared lock is separate from cLog.m_objLock, so a slow UDP send does not hold up
        ''' file logging, but only one datagram is sent at a time across all instances.
        ''' </summary>
        Public Shared m_objLock As Object = New Object()

        ' Starts network data transmit
        Private Function DataTransmit(ByVal szText As String, ByVal IP As String) As Boolean
            Dim nBytes As Integer
            Dim nBytesSent As Integer = 0
            ' The datagram goes to port 6000 on the target address.
            Dim nPortRec As Integer = 6000
            Dim nPortSend As Integer = 6001

            ' Convert data to byte array.
            Dim arrBytesToSend() As Byte
            Try
                arrBytesToSend = cLog.ConvertStringToByteArray(szText)
            Catch ex As Exception
                arrBytesToSend = Nothing
            End Try

            ' Any failure in encoding, socket setup, address parsing or sending leaves nBytesSent
            ' at zero and the function returns False.
            If arrBytesToSend IsNot Nothing Then
                ' Socket not yet created
                Dim socketSend As Socket
                ' Create socket
                Try
                    socketSend = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                    ' Two seconds receive and send timeouts.
                    socketSend.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 2000)
                    socketSend.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 2000)
                Catch ex As Exception
                    socketSend = Nothing
                End Try
                If socketSend IsNot Nothing Then
                    If nPortSend > 0 Then
                        ' UDP broadcast socket.
                        socketSend.EnableBroadcast = True
                        ' Change default I/O buffer sizes.
                        socketSend.SendBufferSize = 65010
                        socketSend.ReceiveBufferSize = 65010
                        ' Check for permission to use socket.
                        Try
                            Dim socketPermission As New SocketPermission(System.Security.Permissions.PermissionState.Unrestricted)
                            ' An exception from the permission demand is swallowed, so the send is
                            ' attempted either way.
                            socketPermission.Demand()
                        Catch ex As Exception
                        End Try
                        ' Create endpoint
                        Dim remoteEP As IPEndPoint
                        Try
                            ' IPAddress.Parse only accepts a literal address; a host name throws
                            ' here and no datagram is sent.
                            remoteEP = New IPEndPoint(System.Net.IPAddress.Parse(IP), nPortRec)
                        Catch ex As Exception
                            remoteEP = Nothing
                        End Try
                        If remoteEP IsNot Nothing Then
                            ' Send output data.
                            Try
                                nBytes = socketSend.SendTo(arrBytesToSend, 0, arrBytesToSend.Length, SocketFlags.None, remoteEP)
                            Catch ex As Exception
                                ' Any negative value fails the check below, so a failed send is
                                ' reported only through the False result.
                                nBytes = -99 ' example error number.
                            End Try

                            If nBytes > 0 Then
                                ' Accumulate total number of bytes sent.
                                nBytesSent += nBytes
                            End If
                        End If
                    End If

                    ' Close socket.
                    Try
                        ' The socket is closed whether or not the send worked, so each message
                        ' uses a fresh socket.
                        socketSend.Close()
                    Catch ex As Exception
                    End Try
                End If
            End If

            If nBytesSent > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        Public Sub Start()
            ' DoWork runs on the caller's thread, so LogToIPAddress blocks until the send finishes
            ' or times out.
            Call Me.DoWork()
        End Sub

        Private Sub DoWork()

            SyncLock m_objLock
                Call DataTransmit(Me.m_szMessage, Me.m_szIP)
            End SyncLock

        End Sub

        Public Sub New(ByVal szMessage As String, ByVal szIP As String)
            Me.m_szMessage = szMessage
            Me.m_szIP = szIP
        End Sub

    End Class

    Public Shared Sub LogToIPAddress(ByVal szLogMessage As String)
        'Setup LogHeader
        If LogToIP.Length = 0 Then Exit Sub
        Dim szLogHeader As String = String.Empty
        ' Chr(31) separates fields, so any inside the message become commas to keep the field
        ' count fixed; "a" Chr(31) "b" is sent as "a,b".
        Dim szCleanMessage As String = szLogMessage.Replace(Chr(31), ",")
        'Format LogHeader
        'Level
        szLogHeader = szLogHeader & "7" & Chr(31)
        'DateTime
        szLogHeader = szLogHeader & System.DateTime.Now & Chr(31)
        'UID
        szLogHeader = szLogHeader & "XXXXX" & Chr(31)
        'Id
        szLogHeader = szLogHeader & "XXXX" & Chr(31)
        'Line
        szLogHeader = szLogHeader & "0" & Chr(31)
        'Text
        szLogHeader = szLogHeader & szCleanMessage & Chr(31)
        'RichText
        szLogHeader = szLogHeader & String.Empty & Chr(31)
        'Lang
        szLogHeader = szLogHeader & "0" & Chr(31)
        'Flags
        szLogHeader = szLogHeader & "0" & Chr(31)


        ' The nine fields, each ending in Chr(31), form the whole datagram payload.
        Dim oLog As New cLogToIP(szLogHeader, LogToIP)
        Call oLog.Start()
    End Sub

    Private Shared Function GetLogFileName(ByVal eLogFile As eLogType) As String

        Dim oLogFile As cLogFileType = Nothing
        ' Log calls this while holding m_objLock, and InitLogFiles takes that lock again; SyncLock
        ' is re-entrant for the same thread, so this does not deadlock.
        InitLogFiles()
        If (m_arrLogFiles.ContainsKey(eLogFile)) Then
            oLogFile = CType(m_arrLogFiles.Item(eLogFile), cLogFileType)
        End If
        If Not oLogFile Is Nothing Then
            Return oLogFile.FileName
        Else
            ' An unregistered type yields a file named only by the date plus ".Log".
            Return String.Empty
        End If

    End Function

    Public Shared Sub Log(ByVal szAppPath As String, ByVal eLogFile As eLogType, ByVal szMessage As String)

        ' Missing path or empty message means nothing is written and no error is raised.
        If szAppPath Is Nothing OrElse szAppPath.Length = 0 Then
            Exit Sub
        End If

        If szMessage Is Nothing OrElse szMessage.Length = 0 Then
            Exit Sub
        End If

        SyncLock m_objLock
            Dim sw As StreamWriter = Nothing
            Dim szFileName As String = String.Empty
            Dim s As String = String.Empty
            ' The id is padded to ten digits, so thread 12 is written as 0000000012.
            Dim intThreadId As Integer = Thread.CurrentThread.ManagedThreadId
            ' create file name
            szFileName = Date.Now.Year & Date.Now.Month.ToString().PadLeft(2, "0"c) & Date.Now.Day.ToString().PadLeft(2, "0"c) & GetLogFileName(eLogFile) & ".Log"
            ' open/create file
            Try
                ' The file is opened in append mode; if it cannot be opened, for example because
                ' the LogFiles folder does not exist, the message is dropped silently.
                sw = New StreamWriter(szAppPath & "LogFiles\" & szFileName, True, Encoding.Default)
            Catch ex As Exception
                sw = Nothing
            End Try

            If sw IsNot Nothing Then
                ' Removing CR and LF keeps each call to one physical line, so each line is one
                ' record of date|time|thread|message.
                szMessage = szMessage.Replace(vbLf, "")
                szMessage = szMessage.Replace(vbCr, "")
                ' write log date
                s = s & Date.Now.ToShortDateString() & "|"
                ' write log time
                s = s & Date.Now.Hour.ToString().PadLeft(2, "0"c) & ":" & Date.Now.Minute.ToString().PadLeft(2, "0"c) & ":" & Date.Now.Second.ToString().PadLeft(2, "0"c) & "|"
                ' thread-id
                s = s & intThreadId.ToString().PadLeft(10, "0"c) & "|"
                ' write log 
                s = s & szMessage
                ' A write failure is ignored, and the writer is still handed to CloseStreamWriter
                ' below.
                Try
                    ' write
                    sw.WriteLine(s)
                Catch ex As Exception
                End Try
                ' close file
                Call cUtilities.CloseStreamWriter(sw)
            End If
        End SyncLock
    End Sub

    Private Shared Sub AddLogFile(ByVal szFileName As String, ByVal eType As eLogType)
        ' A duplicate type is ignored, so the first registered suffix stays.
        If m_arrLogFiles.ContainsKey(eType) = False Then
            m_arrLogFiles.Add(eType, New cLogFileType(szFileName, eType))
        End If
    End Sub

    Public Shared Sub InitLogFiles()
        ' Registration happens only while the table is empty, under the lock that Log holds.
        SyncLock m_objLock
            ' Because the check is made under the lock, the PaymentSense entry is added once
            ' however many threads call this.
            If m_arrLogFiles.Count = 0 Then
                AddLogFile("PaymentSense", eLogType.ePayScense)
            End If
        End SyncLock
    End Sub

    Public Sub New()
        ' Every member is shared; creating an instance only makes sure the table is filled.
        InitLogFiles()
    End Sub


End Class
