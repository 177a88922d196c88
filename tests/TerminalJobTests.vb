Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports PS.Terminal.Link.Bridge.RemoteSettleTerminalService
Imports Xunit

''' <summary>
''' Each terminal job as the service joins it: Init subscribes the terminals that PosLink's AppBoot
''' names, a terminal's request reaches the override through the bridge, goes on to PosLink, and
''' the answer comes back. Terminal 11111111 is on port 29101 and 11111112 on 29102.
''' </summary>
Public Class TerminalJobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own server process, app
    ''' folder and subscriptions, and Dispose tears them down.
    ''' </summary>
    Private ReadOnly m_objPosLink As New cPosLinkProcess
    Private ReadOnly m_szAppPath As String = NewAppPath()
    Private ReadOnly m_objPayAtTable As New cPaySensePayAtTable

    Public Sub New()
        ' Init runs in the constructor, so every test starts with both terminals subscribed from
        ' the AppBoot answer.
        m_objPayAtTable.Init(m_szAppPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_objPayAtTable.CloseService()
        m_objPosLink.Dispose()
    End Sub

    <Fact>
    Public Sub SubscribesAgainOnlyForAFirstDeviceOrAChangedPortOrPosLinkIP()
        ' The same terminal, port and IP that AppBoot gave is refused with this message, while the
        ' new port 29103 moves the subscription and closes 29102.
        Assert.Equal("Service Already Running On This PTID", m_objPayAtTable.SubScribeTerminal("11111112", 29102, "127.0.0.1", 1, 2).m_szError)
        Assert.False(m_objPayAtTable.SubScribeTerminal("11111112", 29103, "127.0.0.1", 1, 2).m_bError)
        Assert.False(PortOpen(29102))
        Assert.True(PortOpen(29103))
        ' Changing only the link IP also subscribes again without error.
        Assert.False(m_objPayAtTable.SubScribeTerminal("11111112", 29103, "localhost", 1, 2).m_bError)
        ' A row at device position 0 unsubscribes every terminal first.
        Assert.False(m_objPayAtTable.SubScribeTerminal("11111112", 29103, "localhost", 0, 2).m_bError)
        ' Port 29101 stays closed, which shows that terminal 11111111 was not subscribed again
        ' after the position-0 row cleared it.
        Assert.False(PortOpen(29101))
        Assert.True(PortOpen(29103))
    End Sub

    <Fact>
    Public Sub TableListNamesEachBillWithSomethingDue()
        ' The bridge joins the station names with "|" in the order the server lists the bills that
        ' still have something due.
        Assert.Equal("C7|T15/3|B2", Ask(29101, "StationList|5"))
    End Sub

    <Fact>
    Public Sub TableListKeepsABillRowThatHasNoBillPosition()
        ' The usual server is stopped so that this listener on 29000 can stand in for it with a
        ' reply made by hand.
        m_objPosLink.Dispose()
        Dim objListener As New TcpListener(IPAddress.Loopback, 29000)
        objListener.Start()
        Try
            Dim objPosLink As Task = Task.Run(Sub()
                                                  Using objPeer As TcpClient = objListener.AcceptTcpClient()
                                                      Call New StreamReader(objPeer.GetStream()).ReadLine()
                                                      ' After the success header each row gives type,
                                                      ' offset and position: row 1,7 has no position and
                                                      ' still becomes C7, while 2,15,3 becomes T15/3.
                                                      Dim szReply As String = "0" & Chr(4) & Chr(5) & "1" & Chr(4) & "7" & Chr(5) & "2" & Chr(4) & "15" & Chr(4) & "3" & Chr(4) & vbCrLf
                                                      ' szReply.Length serves as the byte count because
                                                      ' ASCII encodes each character in one byte.
                                                      objPeer.GetStream().Write(Text.Encoding.ASCII.GetBytes(szReply), 0, szReply.Length)
                                                  End Using
                                              End Sub)
            Assert.Equal("C7|T15/3", Ask(29101, "StationList|5"))
            objPosLink.Wait()
        Finally
            objListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub LockAnswersTheDueInPenceAndARefusedLockForgetsTheEarlierBill()
        ' The bill's 42.00 due is answered as 4200 pence.
        Assert.Equal("OK|4200|826", Ask(29101, "Lock|T15/3|5"))
        Assert.Equal("OK|680|826", Ask(29102, "Lock|B2|9"))
        ' T15/3 is still locked by the other terminal, so the lock is refused with NotOK and an
        ' amount of 0.
        Assert.Equal("NotOK|0|826", Ask(29102, "Lock|T15/3|9"))
        ' The unlock after the refused lock no longer names B2's tracking ID, so B2 stays locked.
        Assert.Equal("Done", Ask(29102, "UnLock|T15/3|9"))
        ' The unlock still answers Done even though the server reports that it found no bill.
        Assert.True(m_objPosLink.Said("No bill locked under tracking ID 0"))
        ' B2 was never unlocked, so a second terminal is refused too.
        Assert.Equal("NotOK|0|826", Ask(29101, "Lock|B2|5"))
    End Sub

    <Fact>
    Public Sub UnlockFreesTheBillForAnotherTerminal()
        Assert.Equal("OK|1250|826", Ask(29101, "Lock|C7|5"))
        Assert.Equal("Done", Ask(29101, "UnLock|C7|5"))
        ' Once C7 is unlocked, another terminal can lock it at the same due.
        Assert.Equal("OK|1250|826", Ask(29102, "Lock|C7|9"))
    End Sub

    <Fact>
    Public Sub ReceiptHoldsTheLockedBillsLines()
        Ask(29101, "Lock|T15/3|5")
        ' Each row the server returns becomes one receipt line: the table, its items, then total,
        ' paid and due.
        Assert.Equal("Table T15/3|Steak 24.00|Red wine 18.00|Total 42.00|Paid 0.00|Due 42.00", Ask(29101, "Receipt"))
        ' The reply's line ending stays out of the last line.
        Assert.Equal("Due 42.00", m_objPayAtTable.GetReceipt(New ReceiptRequest With {.TerminalId = "11111111"}).Lines.Last().Text)
    End Sub

    <Fact>
    Public Sub OutcomeTakesThePaymentOffTheDue()
        Ask(29101, "Lock|T15/3|5")
        ' The 1000 pence paid brings the 42.00 due down to 32.00, and the next lock answers 3200;
        ' that this lock succeeds also shows the outcome released the bill.
        Assert.Equal("Done", Ask(29101, "Outcome|Approved|1000|0|3200|A1|826|Card|Sale|Chip"))
        Assert.Equal("OK|3200|826", Ask(29101, "Lock|T15/3|5"))
    End Sub

    <Fact>
    Public Sub SplitOutcomePaidInFullLeavesTheTableList()
        Ask(29101, "Lock|C7|5")
        ' Splits of 500 and 750 add up to 1250, the whole of C7's 12.50, so C7 drops out of the
        ' list.
        Assert.Equal("Done", Ask(29101, "Outcome|Approved|1250|0|0|A2|826|Card|Sale|Chip|500|S1|0|Card|Sale|750|S2|100|Card|Sale"))
        Assert.Equal("T15/3|B2", Ask(29101, "StationList|5"))
    End Sub

    <Fact>
    Public Sub EndOfDayWithATerminalIdReachesPosLinkOnlyWhenValid()
        ' A report with 0 in the validity field is still answered Done, but its line never reaches
        ' the server.
        Assert.Equal("Done", Ask(29101, "EOD|11111111|0|100|0|0|100|Invalid report"))
        Assert.Equal("Done", Ask(29101, "EOD|11111111|1|12345|500|0|11845|Sales 123.45"))
        ' The server prints pence as whole units, so 12345 shows as 123.45 and 11845 as 118.45,
        ' and refunds of 500 show as 5.
        Assert.True(m_objPosLink.Said("End of day: sales 123.45, refunds 5, cash back 0, total 118.45"))
        Assert.True(m_objPosLink.Said("Sales 123.45"))
        Assert.False(m_objPosLink.Said("Invalid report"))
    End Sub

    <Fact>
    Public Sub EndOfDayWithoutATerminalIdTakesItFromTheTIDLine()
        ' A report with an empty terminal ID and no TID line is answered Done but not passed on;
        ' adding the TID line lets it through.
        Assert.Equal("Done", Ask(29101, "EOD||1|100|0|0|100|Report without an ID"))
        Assert.Equal("Done", Ask(29101, "EOD||1|100|0|0|100|Report|TID: 11111112"))
        Assert.True(m_objPosLink.Said("TID: 11111112"))
        Assert.False(m_objPosLink.Said("Report without an ID"))
    End Sub

    <Fact>
    Public Sub WithoutPosLinkTheTableListIsEmptyAndTheErrorLogged()
        m_objPosLink.Dispose()
        ' Without the server the bridge still answers, with an empty list, and the connection
        ' failure is written to the dated log file.
        Assert.Equal(String.Empty, Ask(29101, "StationList|5"))
        Dim szLog As String = File.ReadAllText(Directory.GetFiles(m_szAppPath & "LogFiles", "*PaymentSense.Log").Single())
        Assert.Contains("GetRemoteStationList Error - Failed To Connect To PosLink", szLog)
    End Sub

End Class
