Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class SocketTests

    <Fact>
    Public Sub ReadTimesOutWithoutTheEndMarker()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Try
            Dim objSocket As New cSocket
            Assert.True(objSocket.Connect("127.0.0.1", CType(objListener.LocalEndpoint, IPEndPoint).Port, 5))
            Using objPeer As TcpClient = objListener.AcceptTcpClient()
                ' These three bytes are the "A" and line ending the assertion expects, with no
                ' Chr(4), so Read keeps polling until its one-second timer runs out and still
                ' returns the text it got.
                objPeer.GetStream().Write({65, 13, 10}, 0, 3)
                Dim objResult As cSocket.cReadResult = objSocket.Read(1, 10, Chr(4))
                Assert.Equal(cSocket.eErrorCodes.eTimedOut, objResult.m_eErrorCode)
                Assert.Equal("A" & vbCrLf, objResult.m_szData)
            End Using
            objSocket.Close()
        Finally
            objListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ARefusedConnectionLeavesNothingToRead()
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim iPort As Integer = CType(objListener.LocalEndpoint, IPEndPoint).Port
        ' Stopping the listener leaves a port that refuses connections, so Connect fails at once
        ' and does not wait out the five seconds.
        objListener.Stop()
        Dim objSocket As New cSocket
        Assert.False(objSocket.Connect("127.0.0.1", iPort, 5))
        ' Connect's failure path closes and clears the client, so Send's null stream call is
        ' caught as False and Read reports eNotConnected.
        Assert.False(objSocket.Send("AppBoot"))
        Assert.Equal(cSocket.eErrorCodes.eNotConnected, objSocket.Read(1, 10, Chr(4)).m_eErrorCode)
    End Sub

End Class
