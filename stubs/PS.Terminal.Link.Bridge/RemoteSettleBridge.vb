' Stand-in for the terminal-link bridge library. Each subscription listens on 127.0.0.1 at its port
' for a card terminal, which sends one request a line, fields separated by "|", and gets one line
' back from the callback that EFTConnect registered.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports PS.Terminal.Link.Bridge.RemoteSettleTerminalService

Public Class AuthenticationDetails
End Class

Public Class TCPPortConfiguration
    Public Port As Integer
    Public TerminalId As String
End Class

Public Enum TerminalBrandType
    PaySense
End Enum

Public Class ApplicationConfiguration
    Public TerminalBrandType As TerminalBrandType
End Class

Public MustInherit Class PS_Terminal_Link_RemoteSettle_Callback
    Public MustOverride Function GetRemoteStationList(request As RemoteStationListRequest) As RemoteStationList
    Public MustOverride Function RemoteStationLock(request As RemoteStationLockRequest) As RemoteStationBillResponse
    Public MustOverride Sub RemoteStationUnLock(request As RemoteStationLockRequest)
    Public MustOverride Function GetReceipt(request As ReceiptRequest) As Receipt
    Public MustOverride Sub RemoteStationOutcome(outcome As TransactionFinalize)
    Public MustOverride Sub RemoteStationEOD(eodReport As EODReport)

    ''' <summary>
    ''' True while a bridge holding this callback is listening for its terminal.
    ''' </summary>
    Public Function PingBridge() As Boolean
        Return PS_Terminal_Link_RemoteSettleBridge.IsListening(Me)
    End Function
End Class

Public Class PS_Terminal_Link_RemoteSettleBridge
    Private Shared ReadOnly m_colListening As New List(Of PS_Terminal_Link_RemoteSettleBridge)
    Private m_objCallback As PS_Terminal_Link_RemoteSettle_Callback
    Private m_szTerminalId As String
    Private m_objListener As TcpListener
    Private m_objClient As TcpClient

    ''' <summary>
    ''' A new bridge for each subscription.
    ''' </summary>
    Public Shared ReadOnly Property Instance As PS_Terminal_Link_RemoteSettleBridge
        Get
            Return New PS_Terminal_Link_RemoteSettleBridge
        End Get
    End Property

    Friend Shared Function IsListening(objCallback As PS_Terminal_Link_RemoteSettle_Callback) As Boolean
        SyncLock m_colListening
            Return m_colListening.Exists(Function(objBridge) objBridge.m_objCallback Is objCallback)
        End SyncLock
    End Function

    Public Sub SetCallback(objCallback As PS_Terminal_Link_RemoteSettle_Callback)
        m_objCallback = objCallback
    End Sub

    Public Function Subscribe(credentials As AuthenticationDetails, config As TCPPortConfiguration, applicationConfig As ApplicationConfiguration) As SubscriptionResultTypes
        Try
            m_objListener = New TcpListener(IPAddress.Loopback, config.Port)
            m_objListener.Start()
        Catch ex As SocketException
            Return SubscriptionResultTypes.ServiceError
        End Try
        m_szTerminalId = config.TerminalId
        SyncLock m_colListening
            m_colListening.Add(Me)
        End SyncLock
        Dim objThread As New Thread(AddressOf Listen)
        objThread.IsBackground = True
        objThread.Start()
        Return SubscriptionResultTypes.SubscribedSuccessfully
    End Function

    Public Function Unsubscribe() As UnsubscribeResultTypes
        SyncLock m_colListening
            m_colListening.Remove(Me)
        End SyncLock
        m_objListener.Stop()
        If m_objClient IsNot Nothing Then m_objClient.Close()
        Return UnsubscribeResultTypes.UnsubscribedSuccessfully
    End Function

    Private Sub Listen()
        Do
            Try
                m_objClient = m_objListener.AcceptTcpClient()
            Catch ex As Exception
                ' Unsubscribe stopped the listener.
                Exit Sub
            End Try
            Try
                Serve(m_objClient)
            Catch ex As IOException
            Catch ex As ObjectDisposedException
            End Try
        Loop
    End Sub

    Private Sub Serve(objClient As TcpClient)
        Using objClient
            Dim objReader As New StreamReader(objClient.GetStream())
            Dim objWriter As New StreamWriter(objClient.GetStream())
            objWriter.AutoFlush = True
            Dim szLine As String = objReader.ReadLine()
            While szLine IsNot Nothing
                Dim szAnswer As String
                Try
                    szAnswer = Answer(szLine.Split("|"c))
                Catch ex As Exception
                    szAnswer = "Error|" & ex.Message
                End Try
                objWriter.Write(szAnswer & vbCrLf)
                szLine = objReader.ReadLine()
            End While
        End Using
    End Sub

    Private Function LockRequest(arrFields As String()) As RemoteStationLockRequest
        Return New RemoteStationLockRequest With {.TerminalId = m_szTerminalId, .StationID = arrFields(1), .ClerkID = CInt(arrFields(2))}
    End Function

    Private Function Answer(arrFields As String()) As String
        Select Case arrFields(0)
            Case "StationList"
                Dim objRequest As New RemoteStationListRequest With {.TerminalId = m_szTerminalId, .ClerkID = CInt(arrFields(1))}
                Return String.Join("|", m_objCallback.GetRemoteStationList(objRequest).Stations)
            Case "Lock"
                Dim objResponse As RemoteStationBillResponse = m_objCallback.RemoteStationLock(LockRequest(arrFields))
                Return objResponse.Confirmation.ToString() & "|" & objResponse.Amount & "|" & objResponse.Currency
            Case "UnLock"
                m_objCallback.RemoteStationUnLock(LockRequest(arrFields))
                Return "Done"
            Case "Receipt"
                Dim objReceipt As Receipt = m_objCallback.GetReceipt(New ReceiptRequest With {.TerminalId = m_szTerminalId})
                If objReceipt.Lines Is Nothing Then Return String.Empty
                Return String.Join("|", objReceipt.Lines.Select(Function(objLine) objLine.Text))
            Case "Outcome"
                Dim objOutcome As New TransactionFinalize With {.TerminalId = m_szTerminalId, .Status = arrFields(1),
                    .OriginalAmount = CLng(arrFields(2)), .GratuityAmount = CLng(arrFields(3)), .UnpaidAmount = CLng(arrFields(4)),
                    .AuthCode = arrFields(5), .Currency = arrFields(6), .PaymentType = arrFields(7),
                    .TransactionType = arrFields(8), .InputType = arrFields(9)}
                Dim colSplits As New List(Of SplitBillTransaction)
                For i As Integer = 10 To arrFields.Length - 5 Step 5
                    colSplits.Add(New SplitBillTransaction With {.Amount = CLng(arrFields(i)), .AuthCode = arrFields(i + 1),
                        .GratuityAmount = CLng(arrFields(i + 2)), .PaymentType = arrFields(i + 3), .TransactionType = arrFields(i + 4)})
                Next
                objOutcome.IsSplitBill = colSplits.Count > 0
                objOutcome.SplitBillTransactions = colSplits.ToArray()
                m_objCallback.RemoteStationOutcome(objOutcome)
                Return "Done"
            Case "EOD"
                Dim objReport As New EODReport With {.ReportIsValid = (arrFields(2) = "1"),
                    .SalesTotal = CLng(arrFields(3)), .RefundsTotal = CLng(arrFields(4)),
                    .CashBackTotal = CLng(arrFields(5)), .Total = CLng(arrFields(6)),
                    .Lines = arrFields.Skip(7).Select(Function(szText) New LineItem With {.Text = szText, .ContentType = ContentType.Text}).ToArray()}
                If arrFields(1).Length > 0 Then objReport.TerminalId = arrFields(1)
                m_objCallback.RemoteStationEOD(objReport)
                Return "Done"
        End Select
        Return "Unknown request"
    End Function
End Class
