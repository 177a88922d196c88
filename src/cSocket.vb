Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' One TCP connection to the point-of-sale link at a time. Connect closes any connection still
''' open, so the same object serves every request of a terminal.
''' </summary>
Public Class cSocket

    Public Enum eErrorCodes
        eNoError = 0
        eNotConnected = 1
        eTimedOut = 2
        eReadFailed = 3
    End Enum

    Public Class cReadResult
        Public m_eErrorCode As eErrorCodes = eErrorCodes.eNoError
        ''' <summary>
        ''' The reply as sent, line ending included.
        ''' </summary>
        Public m_szData As String = String.Empty
    End Class

    Private m_objClient As TcpClient = Nothing

    Public Function Connect(ByVal szIP As String, ByVal iPort As Integer, ByVal iTimeOutSeconds As Integer) As Boolean
        Close()
        m_objClient = New TcpClient
        Try
            If m_objClient.ConnectAsync(szIP, iPort).Wait(iTimeOutSeconds * 1000) Then Return True
        Catch ex As Exception
        End Try
        Close()
        Return False
    End Function

    Public Function Send(ByVal szData As String) As Boolean
        Try
            Dim arrBytes() As Byte = Encoding.Default.GetBytes(szData)
            m_objClient.GetStream().Write(arrBytes, 0, arrBytes.Length)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects what the peer sends until the text holds szEndMarker and nothing more is waiting,
    ''' polling every iPollMilliseconds. Past iTimeOutSeconds the result is eTimedOut.
    ''' </summary>
    Public Function Read(ByVal iTimeOutSeconds As Integer, ByVal iPollMilliseconds As Integer, ByVal szEndMarker As String) As cReadResult
        Dim objResult As New cReadResult
        If m_objClient Is Nothing OrElse Not m_objClient.Connected Then
            objResult.m_eErrorCode = eErrorCodes.eNotConnected
            Return objResult
        End If
        Dim objTimer As New cTimer(iTimeOutSeconds)
        Dim arrBuffer(4095) As Byte
        Try
            Dim objStream As NetworkStream = m_objClient.GetStream()
            Do
                If objStream.DataAvailable Then
                    Dim iRead As Integer = objStream.Read(arrBuffer, 0, arrBuffer.Length)
                    objResult.m_szData &= Encoding.Default.GetString(arrBuffer, 0, iRead)
                ElseIf objResult.m_szData.Contains(szEndMarker) Then
                    Exit Do
                ElseIf objTimer.TimerNowDue Then
                    objResult.m_eErrorCode = eErrorCodes.eTimedOut
                    Exit Do
                Else
                    Thread.Sleep(iPollMilliseconds)
                End If
            Loop
        Catch ex As Exception
            objResult.m_eErrorCode = eErrorCodes.eReadFailed
        End Try
        Return objResult
    End Function

    Public Sub Close()
        If m_objClient IsNot Nothing Then
            m_objClient.Close()
            m_objClient = Nothing
        End If
    End Sub

End Class
