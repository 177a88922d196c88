' Stand-in for PosLink, the point-of-sale system's link server, which can't be had here. It listens
' on 127.0.0.1:29000 and answers EFTConnect's requests, one line on a connection of its own, from
' the terminals and open bills of the data file named on its command line (see poslink.txt):
'   Terminal|<SubTerminalID>|<TerminalID>|<Port>|<PosLinkIP>|<PosID>|<EftDeviceNo>
'   Bill|<Type>|<Offset>|<BillPos>|<Amount>|<Currency>|<item line>|<item line>...
' Fields are separated by Chr(4) and rows by Chr(5). It prints each request and what it did.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module modPosLink

    Private Const FIELD_SEP As Char = Chr(4)
    Private Const ROW_SEP As Char = Chr(5)
    Private Const SUCCESS As String = "0" & FIELD_SEP & FIELD_SEP

    Private Class cBill
        Public m_szStation As String
        Public m_iType As Integer
        Public m_lOffset As Long
        Public m_iBillPos As Integer
        Public m_dAmount As Decimal
        Public m_dPaid As Decimal
        Public m_szCurrency As String
        Public m_arrItems() As String
        ''' <summary>
        ''' 0 while the bill is not locked.
        ''' </summary>
        Public m_lTrackingID As Long

        Public ReadOnly Property Due As Decimal
            Get
                Return m_dAmount - m_dPaid
            End Get
        End Property
    End Class

    Private m_colTerminals As New List(Of String())
    Private m_colBills As New List(Of cBill)
    Private m_lLastTrackingID As Long = 0

    Sub Main(ByVal args() As String)
        For Each szLine As String In File.ReadAllLines(args(0))
            Dim arrFields() As String = szLine.Split("|"c)
            Select Case arrFields(0)
                Case "Terminal" : m_colTerminals.Add(arrFields)
                Case "Bill"
                    Dim objBill As New cBill With {.m_iType = CInt(arrFields(1)), .m_lOffset = CLng(arrFields(2)),
                        .m_iBillPos = CInt(arrFields(3)), .m_dAmount = Decimal.Parse(arrFields(4), Globalization.CultureInfo.InvariantCulture),
                        .m_szCurrency = arrFields(5), .m_arrItems = arrFields.Skip(6).ToArray()}
                    ' The station text as EFTConnect builds it: type letter, offset, "/" and position.
                    objBill.m_szStation = "CTB".Substring(objBill.m_iType - 1, 1) & objBill.m_lOffset
                    If objBill.m_iBillPos > 0 Then objBill.m_szStation &= "/" & objBill.m_iBillPos
                    m_colBills.Add(objBill)
            End Select
        Next

        Dim objListener As New TcpListener(IPAddress.Loopback, 29000)
        objListener.Start()
        Console.WriteLine("PosLink listening on 127.0.0.1:29000 with " & m_colTerminals.Count & " terminals and " & m_colBills.Count & " bills")
        Do
            Using objClient As TcpClient = objListener.AcceptTcpClient()
                Dim objStream As NetworkStream = objClient.GetStream()
                Dim szRequest As String = New StreamReader(objStream, Encoding.Default).ReadLine()
                If szRequest IsNot Nothing Then
                    Console.WriteLine("> " & Readable(szRequest))
                    Dim szReply As String = Answer(szRequest)
                    Console.WriteLine("< " & Readable(szReply))
                    Dim arrBytes() As Byte = Encoding.Default.GetBytes(szReply & vbCrLf)
                    objStream.Write(arrBytes, 0, arrBytes.Length)
                End If
            End Using
        Loop
    End Sub

    Private Function Readable(ByVal szText As String) As String
        Return szText.Replace(FIELD_SEP, "|").Replace(ROW_SEP, " ; ")
    End Function

    Private Function Failure(ByVal szError As String) As String
        Console.WriteLine("  " & szError)
        Return "1" & FIELD_SEP & szError & FIELD_SEP
    End Function

    Private Function LockedBill(ByVal szTrackingID As String) As cBill
        Return m_colBills.Find(Function(objBill) objBill.m_lTrackingID <> 0 AndAlso objBill.m_lTrackingID.ToString() = szTrackingID)
    End Function

    Private Function Answer(ByVal szRequest As String) As String
        Dim arrRows() As String = szRequest.Split(ROW_SEP)
        Dim arrFields() As String = arrRows(0).Split(FIELD_SEP)
        Dim objBill As cBill
        Select Case arrFields(0)
            Case "AppBoot"
                ' Version, SubTerminalID, TerminalID, Port, SerialBaud, PosLinkIP, PosID, EftDeviceNo.
                Return String.Concat(m_colTerminals.Select(Function(arrTerminal) String.Join(FIELD_SEP,
                    {"1", arrTerminal(1), arrTerminal(2), arrTerminal(3), "9600", arrTerminal(4), arrTerminal(5), arrTerminal(6)}) & ROW_SEP))

            Case "GetRemoteStationList"
                Return SUCCESS & String.Concat(m_colBills.Where(Function(objOpen) objOpen.Due > 0).Select(Function(objOpen) ROW_SEP &
                    objOpen.m_iType & FIELD_SEP & objOpen.m_lOffset & FIELD_SEP & objOpen.m_iBillPos & FIELD_SEP))

            Case "RemoteStationLock" ' TerminalID, StationID, ClerkID
                objBill = m_colBills.Find(Function(objOpen) objOpen.m_szStation = arrFields(2))
                If objBill Is Nothing Then Return Failure("Unknown station " & arrFields(2))
                If objBill.m_lTrackingID <> 0 Then Return Failure("Station " & objBill.m_szStation & " is already locked")
                m_lLastTrackingID += 1
                objBill.m_lTrackingID = m_lLastTrackingID
                Console.WriteLine("  Locked " & objBill.m_szStation & " under tracking ID " & objBill.m_lTrackingID)
                Return SUCCESS & objBill.Due.ToString("0.00") & FIELD_SEP & objBill.m_szCurrency & FIELD_SEP &
                    objBill.m_lTrackingID & FIELD_SEP & objBill.m_iBillPos & FIELD_SEP

            Case "RemoteStationUnLock" ' TerminalID, StationID, ClerkID, TrackingID, BillPos
                objBill = LockedBill(arrFields(4))
                If objBill Is Nothing Then Return Failure("No bill locked under tracking ID " & arrFields(4))
                objBill.m_lTrackingID = 0
                Console.WriteLine("  Unlocked " & objBill.m_szStation)
                Return SUCCESS

            Case "RemoteGetReceipt" ' TerminalID, TrackingID, BillPos
                objBill = LockedBill(arrFields(2))
                If objBill Is Nothing Then Return Failure("No bill locked under tracking ID " & arrFields(2))
                Return String.Join(ROW_SEP, {"Table " & objBill.m_szStation}.Concat(objBill.m_arrItems).Concat(
                    {"Total " & objBill.m_dAmount.ToString("0.00"), "Paid " & objBill.m_dPaid.ToString("0.00"), "Due " & objBill.Due.ToString("0.00")}))

            Case "RemoteStationOutcome" ' ..., TrackingID in field 12, then one SplitOutcome row a payment
                objBill = LockedBill(arrFields(12))
                If objBill Is Nothing Then Return Failure("No bill locked under tracking ID " & arrFields(12))
                For Each szRow As String In arrRows.Skip(1)
                    Dim arrSplit() As String = szRow.Split(FIELD_SEP)
                    If arrSplit(0) = "SplitOutcome" Then objBill.m_dPaid += CDec(arrSplit(2))
                Next
                objBill.m_lTrackingID = 0
                Console.WriteLine("  " & objBill.m_szStation & " paid " & objBill.m_dPaid.ToString("0.00") & ", due " & objBill.Due.ToString("0.00") & ", unlocked")
                Return SUCCESS

            Case "RemoteStationEOD" ' Sales, refunds, cash back, total, then one TextLine row a line
                Console.WriteLine("  End of day: sales " & arrFields(1) & ", refunds " & arrFields(2) & ", cash back " & arrFields(3) & ", total " & arrFields(4))
                For Each szRow As String In arrRows.Skip(1)
                    Dim arrLine() As String = szRow.Split(FIELD_SEP)
                    If arrLine(0) = "TextLine" Then Console.WriteLine("  " & arrLine(1))
                Next
                Return SUCCESS
        End Select
        Return Failure("Unknown request " & arrFields(0))
    End Function

End Module
