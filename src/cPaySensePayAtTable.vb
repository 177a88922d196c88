' Connects a card terminal bridge to a POS link service over TCP for remote stations (tables) and
' their bills. cPaySensePayAtTable overrides the bridge callback. Each override finds or creates a
' per-terminal cTerminalSubscriptions entry in a hashtable and sends the request to port 29000 as
' one line of Chr(4)-separated fields and Chr(5)-separated rows. It then maps the reply back into
' the bridge's types. Init must run first: it starts the ping loop and asks the local POS link
' which terminals to subscribe. A successful lock stores a tracking ID and bill position on the
' entry, and later unlock, receipt and outcome requests send them.
Imports System.Threading
Imports PS.Terminal.Link.Bridge
Imports PS.Terminal.Link.Bridge.RemoteSettleTerminalService

Public Class cPaySensePayAtTable
    Inherits PS_Terminal_Link_RemoteSettle_Callback
    ''' <summary>
    ''' Raised with readable text when a terminal is subscribed or unsubscribed and when a station
    ''' is locked or unlocked; handlers run on the thread that made that call.
    ''' </summary>
    Event Status(ByVal objSender As Object, ByVal szStatus As String)

    ''' <summary>
    ''' One entry per terminal ID, holding that terminal's bridge subscription and POS link address.
    ''' Each request is a separate connect, send, read and close on the entry's own socket object.
    ''' </summary>
    Private Class cTerminalSubscriptions
        ''' <summary>
        ''' One bill row from the station list reply: a type code, an offset and an optional bill
        ''' position.
        ''' </summary>
        Public Class cBillItem
            Public m_iType As Integer
            Public m_lOffset As Long
            Public m_iBillPos As Integer
            ''' <summary>
            ''' Builds the station label: C, T or B for type 1, 2 or 3, then the offset, then "/"
            ''' and the bill position when above zero. Type 2, offset 15, position 3 gives "T15/3".
            ''' An unknown type gets neither letter nor offset, so type 4 with position 2 gives "/2"
            ''' and with position 0 gives an empty string.
            ''' </summary>
            Public ReadOnly Property BillString As String
                Get
                    Dim szBillString As String = String.Empty
                    Select Case m_iType
                        Case 1 : szBillString = "C"
                        Case 2 : szBillString = "T"
                        Case 3 : szBillString = "B"
                    End Select
                    If (szBillString.Length > 0) Then
                        szBillString &= m_lOffset
                    End If
                    If (m_iBillPos > 0) Then
                        szBillString &= "/" & m_iBillPos
                    End If
                    ' Labels over 8 characters are dropped entirely rather than cut: "C1234567" (8
                    ' characters) is kept, but "C1234567/1" (10 characters) becomes empty.
                    If (szBillString.Length > 8) Then
                        szBillString = String.Empty
                    End If
                    Return szBillString
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Parsed reply of GetRemoteStationList. m_arrBills and m_arrStringData are filled
        ''' together, so index n of each describes the same row. Both stay Nothing when no bill row
        ''' is accepted.
        ''' </summary>
        Public Class cGetRemoteStationListResult
            Public m_bError As Boolean
            Public m_szError As String
            Public m_arrBills() As cBillItem
            Public m_szData As String
            Public m_arrStringData() As String
        End Class
        ''' <summary>
        ''' Result of the last Subscribe call, or UnsubscribedSuccessfully once UnSubscribe has run;
        ''' used for messages and the success check.
        ''' </summary>
        Public m_eSubScribeStatus As RemoteSettleTerminalService.SubscriptionResultTypes
        Private m_szTerminalID As String
        ''' <summary>
        ''' Port given at subscription; SubScribeTerminal compares it with the requested port to
        ''' decide whether to resubscribe.
        ''' </summary>
        Public m_iPort As Integer
        Private m_szPoslinkIP As String
        ''' <summary>
        ''' The bridge object while subscribed. Nothing means not subscribed, and SubScribeTerminal
        ''' only subscribes when it is Nothing.
        ''' </summary>
        Public m_objService As PS_Terminal_Link_RemoteSettleBridge = Nothing
        ''' <summary>
        ''' Reused by every POS link request on this terminal; each request connects it and closes
        ''' it again before returning.
        ''' </summary>
        Private m_objTcpClient As New cSocket
        ''' <summary>
        ''' Set from reply fields 4 and 5 of a successful lock and zeroed at the start of every
        ''' lock; sent with unlock, receipt and outcome requests.
        ''' </summary>
        Public m_lCurrentTrackingID As Long
        Public m_lCurrentBillPos As Long
        ''' <summary>
        ''' Clerk of the last successful lock, sent with the outcome request.
        ''' </summary>
        Public m_lClerkID As Long

        ''' <summary>
        ''' Separates fields within a row; Chr(5) separates rows, both in requests and in replies.
        ''' </summary>
        Private Const FIELD_SEP As Char = Chr(4)

        ''' <summary>
        ''' Never returns Nothing, so the ID can be concatenated straight into requests and
        ''' messages.
        ''' </summary>
        Public Property TerminalID As String
            Get
                If (m_szTerminalID Is Nothing) Then
                    Return String.Empty
                Else
                    Return m_szTerminalID
                End If
            End Get

            Set(value As String)
                m_szTerminalID = value
            End Set
        End Property

        ''' <summary>
        ''' An unset or empty address falls back to the local machine.
        ''' </summary>
        Public Property PoslinkIP As String
            Get
                If (m_szPoslinkIP Is Nothing) Then
                    Return "127.0.0.1"
                Else
                    If (m_szPoslinkIP.Length = 0) Then
                        Return "127.0.0.1"
                    End If
                End If
                Return m_szPoslinkIP
            End Get
            Set(value As String)
                m_szPoslinkIP = value
            End Set
        End Property

        ''' <summary>
        ''' Asks the POS link for the bills of a terminal and clerk. Reply row 0 is the status:
        ''' field 0 "1" means error, and field 1 is the message. Each later row is type, offset and
        ''' optional bill position. Connect, send and read failures set m_bError and m_szError
        ''' instead of throwing.
        ''' </summary>
        Public Function GetRemoteStationList(request As RemoteStationListRequest) As cGetRemoteStationListResult
            Dim objReadResult As cSocket.cReadResult
            Dim objStation As cGetRemoteStationListResult = New cGetRemoteStationListResult

            If (m_objTcpClient.Connect(Me.PoslinkIP, 29000, 10)) Then
                Dim szData As String = "GetRemoteStationList" & FIELD_SEP & request.TerminalId & FIELD_SEP & request.ClerkID
                If (Me.m_objTcpClient.Send(szData & vbCrLf)) Then
                    objReadResult = Me.m_objTcpClient.Read(10, 10, FIELD_SEP)
                    If (objReadResult.m_eErrorCode = cSocket.eErrorCodes.eNoError) Then
                        objStation.m_szData = objReadResult.m_szData
                        ' Line breaks are removed before splitting so the last field of the last
                        ' row carries no CR or LF.
                        objStation.m_szData = objStation.m_szData.Replace(vbCrLf, "")

                        Dim arrRows() As String = objStation.m_szData.Split(Chr(5))
                        If (arrRows.Length >= 1) Then
                            Dim szFromPoslink As String = arrRows(0)
                            Dim arrFields() As String = szFromPoslink.Split(FIELD_SEP)
                            For i As Integer = 0 To arrFields.Length - 1
                                Dim szField As String = arrFields(i)
                                If (szField IsNot Nothing) Then
                                    Select Case i
                                        ' Any value other than "1", including an empty field,
                                        ' counts as success; the error text is taken only when the
                                        ' flag was set.
                                        Case 0 : If (szField = "1") Then objStation.m_bError = True Else objStation.m_bError = False
                                        Case 1 : If (objStation.m_bError) Then objStation.m_szError = szField
                                    End Select
                                End If
                            Next

                            ' Bill rows are parsed even when row 0 reported an error; the outer
                            ' GetRemoteStationList decides whether to use them.
                            For i As Integer = 0 To arrRows.Length - 1
                                If (i > 0) Then
                                    Dim szRow As String = arrRows(i)
                                    szRow = szRow.Replace(Chr(5), "")
                                    szRow = szRow.Replace(vbLf, "")
                                    szRow = szRow.Replace(vbCr, "")
                                    arrFields = szRow.Split(FIELD_SEP)
                                    ' Rows with fewer than two fields are skipped, so they add no
                                    ' station to the list. A row without field 2 keeps bill
                                    ' position 0.
                                    If (arrFields.Length >= 2) Then
                                        Dim iNDX As Integer
                                        If (objStation.m_arrBills Is Nothing) Then
                                            iNDX = 0
                                        Else
                                            iNDX = objStation.m_arrBills.Length
                                        End If
                                        ' The array grows by one element per accepted row, and
                                        ' ReDim Preserve copies it each time.
                                        ReDim Preserve objStation.m_arrBills(iNDX)
                                        objStation.m_arrBills(iNDX) = New cBillItem
                                        objStation.m_arrBills(iNDX).m_iType = cUtilities.StringToLong(arrFields(0))
                                        objStation.m_arrBills(iNDX).m_lOffset = cUtilities.StringToLong(arrFields(1))
                                        If (arrFields.Length > 2) Then objStation.m_arrBills(iNDX).m_iBillPos = cUtilities.StringToLong(arrFields(2))
                                        If (objStation.m_arrStringData Is Nothing) Then
                                            iNDX = 0
                                        Else
                                            iNDX = objStation.m_arrStringData.Length
                                        End If
                                        ReDim Preserve objStation.m_arrStringData(iNDX)
                                        ' iNDX now indexes m_arrStringData, but both arrays grow
                                        ' in step, so it also points at the bill just added.
                                        objStation.m_arrStringData(iNDX) = objStation.m_arrBills(iNDX).BillString
                                    End If
                                End If
                            Next
                        End If
                    Else
                        objStation.m_bError = True
                        objStation.m_szError = "Failed To Get Data Error: " & objReadResult.m_eErrorCode
                    End If
                Else
                    objStation.m_bError = True
                    objStation.m_szError = "Failed To Send To PosLink"
                End If
            Else
                objStation.m_bError = True
                objStation.m_szError = "Failed To Connect To PosLink"
            End If
            ' Close runs on every path, including a failed connect.
            Me.m_objTcpClient.Close()
            Return objStation
        End Function

        ''' <summary>
        ''' Reply of a request answered with one row of FIELD_SEP fields: field 0 is the error flag
        ''' and field 1 the error text. Later fields are read by position through the indexed
        ''' properties.
        ''' </summary>
        Public Class cCallResult
            Public m_bError As Boolean
            Public m_szError As String = String.Empty
            Private m_szData As String = String.Empty
            Public Property DataString As String
                Get
                    If (m_szData Is Nothing) Then Return String.Empty
                    Return m_szData
                End Get

                Set(value As String)
                    ' Stores the reply with CRLF pairs removed, so a trailing line ending does not
                    ' stick to the last field.
                    m_szData = value
                    m_szData = m_szData.Replace(vbCrLf, "")
                End Set
            End Property

            ''' <summary>
            ''' Default property, so result(2) means DoubleValue(2). Each call splits DataString
            ''' again. A missing position, or text CDbl cannot parse under the current culture,
            ''' gives 0. A negative position throws inside the Try and also gives 0.
            ''' </summary>
            Default Public ReadOnly Property DoubleValue(ByVal iPos As Integer) As Double
                Get
                    Dim szData() As String = Me.DataString.Split(FIELD_SEP)
                    Dim dReturn As Double = 0
                    If (iPos < szData.Length) Then
                        Try
                            dReturn = CDbl(szData(iPos))
                        Catch ex As Exception
                        End Try
                    End If
                    Return dReturn
                End Get
            End Property

            ''' <summary>
            ''' Same rules as DoubleValue: a position past the end, a negative position or
            ''' unparseable text gives 0. CLng rounds text with a fractional part to a whole number.
            ''' </summary>
            Public ReadOnly Property LongValue(ByVal iPos As Integer) As Long
                Get
                    Dim szData() As String = Me.DataString.Split(FIELD_SEP)
                    Dim lReturn As Long = 0
                    If (iPos < szData.Length) Then
                        Try
                            lReturn = CLng(szData(iPos))
                        Catch ex As Exception
                        End Try
                    End If
                    Return lReturn
                End Get
            End Property

            ''' <summary>
            ''' Same rules as LongValue; text outside Integer's range overflows inside the Try and
            ''' also gives 0.
            ''' </summary>
            Public ReadOnly Property IntValue(ByVal iPos As Integer) As Integer
                Get
                    Dim szData() As String = Me.DataString.Split(FIELD_SEP)
                    Dim iReturn As Integer = 0
                    If (iPos < szData.Length) Then
                        Try
                            iReturn = CInt(szData(iPos))
                        Catch ex As Exception
                        End Try
                    End If
                    Return iReturn
                End Get
            End Property

            ''' <summary>
            ''' Returns the field text unchanged; a position past the end or below zero gives an
            ''' empty string instead of an exception.
            ''' </summary>
            Public ReadOnly Property StringValue(ByVal iPos As Integer) As String
                Get
                    Dim szData() As String = Me.DataString.Split(FIELD_SEP)
                    Dim szReturn As String = String.Empty
                    If (iPos < szData.Length) Then
                        Try
                            szReturn = szData(iPos)
                        Catch ex As Exception
                        End Try
                    End If
                    If (szReturn Is Nothing) Then szReturn = String.Empty
                    Return szReturn
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Tells the POS link to release a station. Besides the request's station and clerk, it
        ''' sends this entry's TerminalID and the tracking ID and bill position stored by the last
        ''' lock. After a failed lock these are 0 and 0. Only the error flag and text of the reply
        ''' are read.
        ''' </summary>
        Public Function RemoteStationUnLock(request As RemoteStationLockRequest,
                                            objTerminal As cTerminalSubscriptions) As cCallResult
            Dim objReadResult As cSocket.cReadResult
            Dim objResult As New cCallResult

            If (m_objTcpClient.Connect(Me.PoslinkIP, 29000, 10)) Then
                If (Me.m_objTcpClient.Send("RemoteStationUnLock" & FIELD_SEP & Me.TerminalID & FIELD_SEP & request.StationID & FIELD_SEP & request.ClerkID & FIELD_SEP & objTerminal.m_lCurrentTrackingID & FIELD_SEP & objTerminal.m_lCurrentBillPos & FIELD_SEP & vbCrLf)) Then
                    objReadResult = Me.m_objTcpClient.Read(10, 10, FIELD_SEP)
                    If (objReadResult.m_eErrorCode = cSocket.eErrorCodes.eNoError) Then
                        objResult.DataString = objReadResult.m_szData
                        Dim arrFields As String() = objResult.DataString.Split(FIELD_SEP)
                        For i As Integer = 0 To arrFields.Length - 1
                            Dim szData As String = arrFields(i)
                            If (szData IsNot Nothing) Then
                                Select Case i
                                    Case 0 : If (szData = "1") Then objResult.m_bError = True Else objResult.m_bError = False
                                    Case 1 : If (objResult.m_bError) Then objResult.m_szError = szData
                                End Select
                            End If
                        Next
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = "Failed To Get Data Error: " & objReadResult.m_eErrorCode
                    End If
                Else
                    objResult.m_bError = True
                    objResult.m_szError = "Failed To Send To PosLink"
                End If
            Else
                objResult.m_bError = True
                objResult.m_szError = "Failed To Connect To PosLink"
            End If
            Me.m_objTcpClient.Close()
            Return objResult
        End Function

        ''' <summary>
        ''' Sends one LF-terminated message to port 10001 of the given address on a socket of its
        ''' own. Returns True when the send succeeds and, if bWait is set, a following read also
        ''' completes without error. Any connect, send or read failure gives False.
        ''' </summary>
        Private Function SendPrintData(ByVal szIP As String, ByVal szData As String, bWait As Boolean) As Boolean
            Dim objTcpClient As New cSocket
            Dim bReturn As Boolean
            If (objTcpClient.Connect(szIP, 10001, 10)) Then
                If (objTcpClient.Send(szData & vbLf)) Then
                    If (bWait) Then
                        Dim objReadResult As cSocket.cReadResult = objTcpClient.Read(20, 10, FIELD_SEP)
                        If (objReadResult.m_eErrorCode = cSocket.eErrorCodes.eNoError) Then
                            bReturn = True
                        End If
                    Else
                        bReturn = True
                    End If
                End If
            End If
            objTcpClient.Close()
            Return bReturn
        End Function

        ''' <summary>
        ''' Forwards an end-of-day report as one request. It starts with a header row of the four
        ''' totals. Then comes one "TextLine" row per report line with its text, line ID, barcode,
        ''' content and graphic types and sort order. Each row ends with Chr(5), and only the error
        ''' flag and text are read back.
        ''' </summary>
        Public Function RemoteStationEOD(ByVal eodReport As RemoteSettleTerminalService.EODReport) As cCallResult
            Dim objReadResult As cSocket.cReadResult
            Dim objResult As New cCallResult
            If (m_objTcpClient.Connect(Me.PoslinkIP, 29000, 10)) Then
                Dim szData As String = String.Empty
                ' The totals pass through LongToVal, while the line fields below are concatenated
                ' in their default string form.
                szData = "RemoteStationEOD" & FIELD_SEP &
                         cUtilities.LongToVal(eodReport.SalesTotal) & FIELD_SEP &
                         cUtilities.LongToVal(eodReport.RefundsTotal) & FIELD_SEP &
                         cUtilities.LongToVal(eodReport.CashBackTotal) & FIELD_SEP &
                         cUtilities.LongToVal(eodReport.Total) & Chr(5)
                For Each objLine As RemoteSettleTerminalService.LineItem In eodReport.Lines
                    Dim szLine As String = String.Empty
                    szLine &= "TextLine" & FIELD_SEP
                    szLine &= objLine.Text & FIELD_SEP
                    szLine &= objLine.LineID & FIELD_SEP
                    szLine &= objLine.BarcodeType & FIELD_SEP
                    szLine &= objLine.ContentType & FIELD_SEP
                    szLine &= objLine.GraphicType & FIELD_SEP
                    szLine &= objLine.SortOrderId & FIELD_SEP
                    szLine &= Chr(5)
                    szData &= szLine
                Next
                If (m_objTcpClient.Send(szData & vbCrLf)) Then
                    objReadResult = Me.m_objTcpClient.Read(10, 10, FIELD_SEP)
                    If (objReadResult.m_eErrorCode = cSocket.eErrorCodes.eNoError) Then
                        objResult.DataString = objReadResult.m_szData
                        Dim arrFields As String() = objResult.DataString.Split(FIELD_SEP)
                        For i As Integer = 0 To arrFields.Length - 1
                            Dim szResultData As String = arrFields(i)
                            If (szResultData IsNot Nothing) Then
                                Select Case i
                                    Case 0 : If (szResultData = "1") Then objResult.m_bError = True Else objResult.m_bError = False
                                    Case 1 : If (objResult.m_bError) Then objResult.m_szError = szResultData
                                End Select
                            End If
                        Next
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = "Failed To Get Data Error: " & objReadResult.m_eErrorCode
                    End If
                Else
                    objResult.m_bError = True
                    objResult.m_szError = "Failed To Send To PosLink"
                End If
            Else
                objResult.m_bError = True
                objResult.m_szError = "Failed To Connect To PosLink"
            End If
            Me.m_objTcpClient.Close()
            Return objResult
        End Function

        ''' <summary>
        ''' Reports the final payment for the bill locked on this terminal. The header row holds the
        ''' outcome fields, then the stored tracking ID, bill position and clerk. One "SplitOutcome"
        ''' row follows per payment part. Entry and exit are both logged; the exit line holds either
        ''' the error or the full request text.
        ''' </summary>
        Public Function RemoteStationOutcome(ByVal szAppPath As String, ByVal outcome As TransactionFinalize, ByVal objTerminal As cTerminalSubscriptions) As cCallResult
            Dim objReadResult As cSocket.cReadResult
            Dim objResult As New cCallResult
            Dim szPassToPoslink As String = String.Empty
            cLog.Log(szAppPath, cLog.eLogType.ePayScense, "In Got RemoteStationOutcome")
            If (m_objTcpClient.Connect(Me.PoslinkIP, 29000, 10)) Then
                szPassToPoslink = "RemoteStationOutcome" & FIELD_SEP &
                             outcome.TerminalId & FIELD_SEP &
                             outcome.AuthCode & FIELD_SEP &
                             outcome.Currency & FIELD_SEP &
                             outcome.GratuityAmount & FIELD_SEP &
                             outcome.InputType & FIELD_SEP &
                             outcome.IsSplitBill & FIELD_SEP &
                             outcome.OriginalAmount & FIELD_SEP &
                             outcome.Status & FIELD_SEP &
                             outcome.UnpaidAmount & FIELD_SEP &
                             outcome.PaymentType & FIELD_SEP &
                             outcome.TransactionType & FIELD_SEP &
                             objTerminal.m_lCurrentTrackingID & FIELD_SEP &
                             objTerminal.m_lCurrentBillPos & FIELD_SEP &
                             objTerminal.m_lClerkID & FIELD_SEP
                szPassToPoslink &= Chr(5)
                ' A split bill sends one row per non-null split transaction, numbered by its
                ' 0-based array index. A null entry is skipped but keeps its number, so entries 0
                ' and 2 of three send rows 0 and 2. A split bill without a transaction array sends
                ' the header row alone.
                If (outcome.IsSplitBill) Then
                    If (outcome.SplitBillTransactions IsNot Nothing) Then
                        For i As Integer = 0 To outcome.SplitBillTransactions.Length - 1
                            Dim splitItem As SplitBillTransaction = outcome.SplitBillTransactions(i)
                            If (splitItem IsNot Nothing) Then
                                szPassToPoslink &= "SplitOutcome" & FIELD_SEP &
                                            i & FIELD_SEP &
                                            cUtilities.LongToVal(splitItem.Amount) & FIELD_SEP &
                                            cUtilities.StringFromVal(splitItem.AuthCode) & FIELD_SEP &
                                            cUtilities.LongToVal(splitItem.GratuityAmount) & FIELD_SEP &
                                            cUtilities.StringFromVal(splitItem.PaymentType) & FIELD_SEP &
                                            cUtilities.StringFromVal(splitItem.TransactionType) & FIELD_SEP
                                szPassToPoslink &= Chr(5)
                            End If
                        Next
                    End If
                Else
                    ' A single payment sends one row numbered 1, built from the outcome's own
                    ' amount, auth code, gratuity and types.
                    szPassToPoslink &= "SplitOutcome" & FIELD_SEP &
                                  1 & FIELD_SEP &
                                  cUtilities.LongToVal(outcome.OriginalAmount) & FIELD_SEP &
                                  cUtilities.StringFromVal(outcome.AuthCode) & FIELD_SEP &
                                  cUtilities.LongToVal(outcome.GratuityAmount) & FIELD_SEP &
                                  cUtilities.StringFromVal(outcome.PaymentType) & FIELD_SEP &
                                  cUtilities.StringFromVal(outcome.TransactionType) & FIELD_SEP
                    szPassToPoslink &= Chr(5)
                End If
                If (m_objTcpClient.Send(szPassToPoslink & vbCrLf)) Then
                    objReadResult = Me.m_objTcpClient.Read(10, 10, FIELD_SEP)
                    If (objReadResult.m_eErrorCode = cSocket.eErrorCodes.eNoError) Then
                        objResult.DataString = objReadResult.m_szData
                        Dim arrFields As String() = objResult.DataString.Split(FIELD_SEP)
                        For i As Integer = 0 To arrFields.Length - 1
                            Dim szData As String = arrFields(i)
                            If (szData IsNot Nothing) Then
                                Select Case i
                                    Case 0 : If (szData = "1") Then objResult.m_bError = True Else objResult.m_bError = False
                                    Case 1 : If (objResult.m_bError) Then objResult.m_szError = szData
                                End Select
                            End If
                        Next
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = "Failed To Get Data Error: " & objReadResult.m_eErrorCode
                    End If
                Else
                    objResult.m_bError = True
                    objResult.m_szError = "Failed To Send To PosLink"
                End If
            Else
                objResult.m_bError = True
                objResult.m_szError = "Failed To Connect To PosLink"
            End If
            Me.m_objTcpClient.Close()
            If (objResult.m_bError) Then
                cLog.Log(szAppPath, cLog.eLogType.ePayScense, "Out Got RemoteStationOutcome Error: " & objResult.m_szError)
            Else
                ' On success the logged text is the request that was sent, not the reply.
                cLog.Log(szAppPath, cLog.eLogType.ePayScense, "Out Got RemoteStationOutcome Data: " & szPassToPoslink)
            End If
            Return objResult
        End Function

        ''' <summary>
        ''' Receipt reply: m_szData holds the text with CRLF pairs removed, and m_arrLines holds
        ''' that text split on Chr(5).
        ''' </summary>
        Public Class cGetReceiptResult
            Public m_szData As String
            Public m_bError As Boolean
            Public m_szError As String = String.Empty
            Public m_arrLines() As String
        End Class

        ''' <summary>
        ''' Fetches the receipt for the bill identified by the stored tracking ID and bill position.
        ''' It passes vbCr to Read where the other requests pass FIELD_SEP. The reply is not checked
        ''' for an error flag; every Chr(5)-separated piece becomes a line.
        ''' </summary>
        Public Function GetReceipt(ByVal objTerminal As cTerminalSubscriptions) As cGetReceiptResult
            Dim objResult As New cGetReceiptResult
            Dim objReadResult As cSocket.cReadResult
            If (m_objTcpClient.Connect(Me.PoslinkIP, 29000, 10)) Then
                If (m_objTcpClient.Send("RemoteGetReceipt" & FIELD_SEP & Me.TerminalID & FIELD_SEP & objTerminal.m_lCurrentTrackingID & FIELD_SEP & objTerminal.m_lCurrentBillPos & FIELD_SEP & vbCrLf)) Then
                    objReadResult = Me.m_objTcpClient.Read(10, 10, vbCr)
                    If (objReadResult.m_eErrorCode = cSocket.eErrorCodes.eNoError) Then
                        objResult.m_szData = objReadResult.m_szData.Replace(vbCrLf, "")

                        ' Split always yields at least one element, so a successful read of empty
                        ' text gives one empty line.
                        objResult.m_arrLines = objResult.m_szData.Split(Chr(5))
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = "Failed To Get Data Error: " & objReadResult.m_eErrorCode
                    End If
                Else
                    objResult.m_bError = True
                    objResult.m_szError = "Failed To Send To PosLink"
                End If
            Else
                objResult.m_bError = True
                objResult.m_szError = "Failed To Connect To PosLink"
            End If
            Me.m_objTcpClient.Close()
            Return objResult
        End Function

        ''' <summary>
        ''' Asks the POS link to lock a station for a clerk. Only the error flag and text are read
        ''' here. The amount, currency, tracking ID and bill position in fields 2 to 5 are read by
        ''' the outer RemoteStationLock through the indexed properties.
        ''' </summary>
        Public Function RemoteStationLock(request As RemoteStationLockRequest,
                                          objTerminal As cTerminalSubscriptions) As cCallResult
            Dim objReadResult As cSocket.cReadResult
            Dim objResult As New cCallResult

            If (m_objTcpClient.Connect(Me.PoslinkIP, 29000, 10)) Then
                If (Me.m_objTcpClient.Send("RemoteStationLock" & FIELD_SEP & Me.TerminalID & FIELD_SEP & request.StationID & FIELD_SEP & request.ClerkID & FIELD_SEP & vbCrLf)) Then
                    objReadResult = Me.m_objTcpClient.Read(10, 10, FIELD_SEP)
                    If (objReadResult.m_eErrorCode = cSocket.eErrorCodes.eNoError) Then
                        objResult.DataString = objReadResult.m_szData
                        Dim arrFields As String() = objResult.DataString.Split(FIELD_SEP)
                        For i As Integer = 0 To arrFields.Length - 1
                            Dim szData As String = arrFields(i)
                            If (szData IsNot Nothing) Then
                                Select Case i
                                    Case 0 : If (szData = "1") Then objResult.m_bError = True Else objResult.m_bError = False
                                    Case 1 : If (objResult.m_bError) Then objResult.m_szError = szData
                                End Select
                            End If
                        Next
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = "Failed To Get Data Error: " & objReadResult.m_eErrorCode
                    End If
                Else
                    objResult.m_bError = True
                    objResult.m_szError = "Failed To Send To PosLink"
                End If
            Else
                objResult.m_bError = True
                objResult.m_szError = "Failed To Connect To PosLink"
            End If
            Me.m_objTcpClient.Close()
            Return objResult
        End Function
    End Class

    ''' <summary>
    ''' Set by Init and passed to every log call.
    ''' </summary>
    Private m_szAppPath As String = String.Empty
    ''' <summary>
    ''' Keeps PingTimer looping; Init sets it and CloseService clears it.
    ''' </summary>
    Private m_bRunning As Boolean = False
    Private m_objThread As Thread = Nothing
    ''' <summary>
    ''' Maps terminal ID to its cTerminalSubscriptions entry. Entries are added by GetSubscription
    ''' and never removed, so unsubscribed terminals stay and ResetTerminals visits them again.
    ''' String keys compare case-sensitively, so IDs differing only in case get separate entries.
    ''' </summary>
    Public m_arrSubscriptions As New Hashtable
    ''' <summary>
    ''' Returns the entry for a terminal ID, creating and storing one on first use. A Nothing or
    ''' empty ID returns Nothing and adds nothing to the table.
    ''' </summary>
    Private Function GetSubscription(szTerminalID As String) As cTerminalSubscriptions
        Dim objTerminal As cTerminalSubscriptions = Nothing
        If (szTerminalID IsNot Nothing) Then
            If (szTerminalID.Length > 0) Then
                If (m_arrSubscriptions.ContainsKey(szTerminalID)) Then
                    objTerminal = m_arrSubscriptions(szTerminalID)
                Else
                    objTerminal = New cTerminalSubscriptions
                    objTerminal.TerminalID = szTerminalID
                    m_arrSubscriptions.Add(szTerminalID, objTerminal)
                End If
            End If
        End If
        Return objTerminal
    End Function

    ''' <summary>
    ''' Clearing the flag lets the ping loop end after its current sleep; the unsubscriptions then
    ''' run at once on the caller's thread.
    ''' </summary>
    Public Sub CloseService()
        m_bRunning = False
        ResetTerminals()
    End Sub

    ''' <summary>
    ''' Releases a terminal's bridge subscription and clears m_objService so SubScribeTerminal can
    ''' subscribe it again. An entry with no service is only marked unsubscribed; it raises no
    ''' Status event and returns the enum's default value. If Unsubscribe throws, ServiceError is
    ''' returned and the entry is still cleared.
    ''' </summary>
    Private Function UnSubscribe(objTerminal As cTerminalSubscriptions) As RemoteSettleTerminalService.UnsubscribeResultTypes
        Dim eReturn As RemoteSettleTerminalService.UnsubscribeResultTypes
        If (objTerminal IsNot Nothing) Then
            If (objTerminal.m_objService Is Nothing) Then
                objTerminal.m_eSubScribeStatus = SubscriptionResultTypes.UnsubscribedSuccessfully
            Else
                Try
                    eReturn = objTerminal.m_objService.Unsubscribe()
                Catch ex As Exception
                    eReturn = UnsubscribeResultTypes.ServiceError
                End Try
                objTerminal.m_objService = Nothing
                objTerminal.m_eSubScribeStatus = SubscriptionResultTypes.UnsubscribedSuccessfully
                RaiseEvent Status(Me, "UnsubscribeResult - For Terminal ID: " & objTerminal.TerminalID & " Port: " & objTerminal.m_iPort & " = " & eReturn.ToString)
            End If
        End If
        Return eReturn
    End Function

    ''' <summary>
    ''' Body of the background thread started by Init: calls PingBridge about ten times a second
    ''' until m_bRunning is cleared.
    ''' </summary>
    Private Sub PingTimer()
        While (m_bRunning)
            PingBridge()
            Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Unsubscribes every stored terminal. UnSubscribe neither adds nor removes table entries, so
    ''' enumerating the Hashtable during the loop is allowed.
    ''' </summary>
    Private Sub ResetTerminals()
        For Each objDE As DictionaryEntry In m_arrSubscriptions
            Dim objTerminal As cTerminalSubscriptions = objDE.Value
            UnSubscribe(objTerminal)
        Next
    End Sub

    ''' <summary>
    ''' Result of SubScribeTerminal; m_szError is empty on success.
    ''' </summary>
    Public Class cSubScribeTerminalResult
        Public m_bError As Boolean
        Public m_szError As String
    End Class
    ''' <summary>
    ''' Subscribes a terminal to the bridge on a TCP port. An existing subscription with the same
    ''' port and POS link address is kept, and the call reports "Service Already Running On This
    ''' PTID". Otherwise the old one is dropped and a new one is made with default credentials and
    ''' the PaySense brand.
    ''' </summary>
    Public Function SubScribeTerminal(szTerminalID As String,
                                      ByVal iPort As Integer,
                                      ByVal szPosLinkIP As String,
                                      ByVal iDevicePos As Integer,
                                      ByVal iEftDeviceNo As Integer) As cSubScribeTerminalResult
        Dim objResult As New cSubScribeTerminalResult
        objResult.m_szError = String.Empty

        If (iDevicePos = 0) Then
            '   First Device In The EFT - Innitialise
            '   We get a second Subscription when resetting the EFT device from its parameters
            '   this result in the second Subscription not working - as the first is still open - so we unsubscribe to all terminals
            '   then Subscribe to all terminals again
            '   This is the only time we should get a first device from EFTConnect'
            ResetTerminals()
        End If

        ' GetSubscription returns Nothing for an empty ID, so szTerminalID must be non-empty from
        ' here on.
        Dim objTerminal As cTerminalSubscriptions = GetSubscription(szTerminalID)
        If (objTerminal.m_objService IsNot Nothing) Then
            If (objTerminal.m_iPort <> iPort) Then
                UnSubscribe(objTerminal)
            End If
        End If
        If (objTerminal.m_objService IsNot Nothing) Then
            ' Reset PosLink IP To The One Specified In EFTPayment
            If (objTerminal.PoslinkIP <> szPosLinkIP) Then
                UnSubscribe(objTerminal)
            End If
        End If
        If (objTerminal.m_objService Is Nothing) Then
            objTerminal.m_iPort = iPort
            objTerminal.PoslinkIP = szPosLinkIP
            ' SetCallback(Me) registers this object, whose overrides below handle the bridge's
            ' requests.
            objTerminal.m_objService = PS_Terminal_Link_RemoteSettleBridge.Instance
            objTerminal.m_objService.SetCallback(Me)

            Dim applicationConfig As ApplicationConfiguration
            Dim credentials As New AuthenticationDetails
            Dim config As New TCPPortConfiguration
            applicationConfig = New ApplicationConfiguration()
            config.Port = objTerminal.m_iPort
            config.TerminalId = objTerminal.TerminalID
            applicationConfig.TerminalBrandType = TerminalBrandType.PaySense

            Try
                ' A throw from Subscribe is recorded as ServiceError, so the caller still gets a
                ' result object rather than an exception.
                objTerminal.m_eSubScribeStatus = objTerminal.m_objService.Subscribe(credentials, config, applicationConfig)
            Catch ex As Exception
                objTerminal.m_eSubScribeStatus = SubscriptionResultTypes.ServiceError
            End Try
            Console.WriteLine("SubscribeResult - " & objTerminal.m_eSubScribeStatus.ToString)
            RaiseEvent Status(Me, "PAT SubscribeResult - For Terminal ID: " & szTerminalID & " Port: " & iPort & " = " & objTerminal.m_eSubScribeStatus.ToString)
            ' Only SubscribedSuccessfully counts as success. m_objService stays set after a failed
            ' subscribe, so a later call with the same port and address reports the service as
            ' already running.
            If (objTerminal.m_eSubScribeStatus = SubscriptionResultTypes.SubscribedSuccessfully) Then
                objResult.m_bError = False
                objResult.m_szError = String.Empty
            Else
                objResult.m_bError = True
                objResult.m_szError = "Subscribe Error: " & objTerminal.m_eSubScribeStatus.ToString
            End If
        Else
            objResult.m_bError = True
            objResult.m_szError = "Service Already Running On This PTID"
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Returns the station labels built by BillString. An error, or a reply with no bill rows,
    ''' gives an empty array rather than Nothing. Labels that BillString emptied are still included
    ''' as empty strings.
    ''' </summary>
    Public Overrides Function GetRemoteStationList(request As RemoteStationListRequest) As RemoteStationList
        cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "RemoteStations requested for ClerkID " & request.ClerkID.ToString)
        Dim objResult As New RemoteStationList
        Dim objTerminal As cTerminalSubscriptions = GetSubscription(request.TerminalId)
        Dim resList As cTerminalSubscriptions.cGetRemoteStationListResult = objTerminal.GetRemoteStationList(request)
        If (resList.m_bError) Then
            cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "GetRemoteStationList Error - " & resList.m_szError)
        Else
            objResult.Stations = resList.m_arrStringData
        End If
        If (objResult.Stations Is Nothing) Then
            objResult.Stations = {}
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Locks a station and returns its bill. The stored tracking ID, bill position and clerk are
    ''' zeroed before the result is checked. So a failed lock leaves no earlier bill behind for the
    ''' unlock, receipt and outcome requests that follow.
    ''' </summary>
    Public Overrides Function RemoteStationLock(request As RemoteStationLockRequest) As RemoteStationBillResponse
        cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "Locked Station " & request.StationID.ToString)
        RaiseEvent Status(Me, "Locked TID: " & request.TerminalId & " Table: " & request.StationID)
        Dim objTerminal As cTerminalSubscriptions = GetSubscription(request.TerminalId)
        Dim resLock As cTerminalSubscriptions.cCallResult = objTerminal.RemoteStationLock(request, objTerminal)
        objTerminal.m_lCurrentTrackingID = 0
        objTerminal.m_lCurrentBillPos = 0
        objTerminal.m_lClerkID = 0
        Dim objResult As New RemoteStationBillResponse

        If (resLock.m_bError) Then
            cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "RemoteStationLock Error - " & resLock.m_szError)
            ' A failed lock reports amount 0 and NotOK with a fixed currency code.
            objResult.Amount = 0
            objResult.Confirmation = Confirmation.NotOK
            objResult.Currency = "826"
        Else
            ' Field 2 is scaled by 100 and rounded to a whole number on conversion to Integer:
            ' "12.50" gives 1250, and a missing or unparseable field gives 0.
            Dim iAmount As Integer = resLock.DoubleValue(2) * 100
            objResult.Amount = iAmount
            objResult.Confirmation = Confirmation.OK
            objResult.Currency = resLock.StringValue(3)
            ' Fields 4 and 5 identify the locked bill for later unlock, receipt and outcome
            ' requests on this terminal.
            objTerminal.m_lCurrentTrackingID = resLock.LongValue(4)
            objTerminal.m_lCurrentBillPos = resLock.LongValue(5)
            objTerminal.m_lClerkID = request.ClerkID
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Forwards the unlock; failures are only logged because the override returns nothing. The
    ''' stored tracking ID and bill position are left unchanged.
    ''' </summary>
    Public Overrides Sub RemoteStationUnLock(request As RemoteStationLockRequest)
        RaiseEvent Status(Me, "Unlocked TID: " & request.TerminalId & " Table: " & request.StationID)
        Dim objTerminal As cTerminalSubscriptions = GetSubscription(request.TerminalId)
        Dim res As cTerminalSubscriptions.cCallResult = objTerminal.RemoteStationUnLock(request, objTerminal)
        If (res.m_bError) Then
            cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "RemoteStationUnLock Error - " & res.m_szError)
        End If
    End Sub

    ''' <summary>
    ''' Turns each receipt line into a text LineItem with sort order 1. On error Lines is left
    ''' Nothing rather than empty. On success there is at least one line, because splitting always
    ''' yields one piece.
    ''' </summary>
    Public Overrides Function GetReceipt(request As ReceiptRequest) As Receipt
        Dim objLineItem As LineItem
        cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "Receipt requested")
        Dim objTerminal As cTerminalSubscriptions = GetSubscription(request.TerminalId)
        Dim rRes As cTerminalSubscriptions.cGetReceiptResult = objTerminal.GetReceipt(objTerminal)
        Dim objLines As New List(Of LineItem)
        Dim objResult As New Receipt
        Dim iNDX As Integer = 0

        If (rRes.m_bError) Then
            cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "GetReceipt Error - " & rRes.m_szError)
        Else
            If (rRes.m_arrLines IsNot Nothing) Then
                For Each szLine As String In rRes.m_arrLines
                    objLineItem = New LineItem
                    objLineItem.Text = szLine
                    objLineItem.ContentType = ContentType.Text
                    objLineItem.SortOrderId = 1
                    If (objResult.Lines Is Nothing) Then
                        iNDX = 0
                    Else
                        iNDX = objResult.Lines.Length
                    End If
                    ' Lines grows by one element per receipt line, keeping the reply's order.
                    ReDim Preserve objResult.Lines(iNDX)
                    objResult.Lines(iNDX) = objLineItem
                Next
            End If
        End If
        Return objResult
    End Function


    ''' <summary>
    ''' Forwards the final outcome for the terminal's locked bill, passing the app path so the inner
    ''' call can log entry and exit; errors are only logged here.
    ''' </summary>
    Public Overrides Sub RemoteStationOutcome(ByVal outcome As TransactionFinalize)
        cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "RemoteStationOutcome requested")
        Dim objTerminal As cTerminalSubscriptions = GetSubscription(outcome.TerminalId)
        Dim res As cTerminalSubscriptions.cCallResult = objTerminal.RemoteStationOutcome(m_szAppPath, outcome, objTerminal)
        If (res.m_bError) Then
            cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "RemoteStationOutcome Error - " & res.m_szError)
        End If
    End Sub

    ''' <summary>
    ''' Forwards an end-of-day report to the POS link. When the report has no TerminalId, the ID is
    ''' taken from the text of a line containing "TID:". A report with no usable ID, or one not
    ''' marked valid, is not forwarded.
    ''' </summary>
    Public Overrides Sub RemoteStationEOD(ByVal eodReport As RemoteSettleTerminalService.EODReport)
        Dim iNDX As Integer
        cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "RemoteStationEOD received")
        Dim szTID As String = eodReport.TerminalId
        If (szTID Is Nothing) Then
            If (eodReport IsNot Nothing) Then
                If (eodReport.Lines IsNot Nothing) Then
                    For Each objLine As RemoteSettleTerminalService.LineItem In eodReport.Lines
                        If (objLine IsNot Nothing) Then
                            If (objLine.Text IsNot Nothing) Then
                                ' Mid is 1-based, so start iNDX + 6 skips "TID:" and one more
                                ' character. In "TID: 12345" the match is at 0 and Mid(text, 6)
                                ' gives "12345". Every line is scanned, and the last matching line
                                ' wins.
                                iNDX = objLine.Text.IndexOf("TID:")
                                If (iNDX > -1) Then
                                    szTID = Mid(objLine.Text, iNDX + 6)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        If (szTID IsNot Nothing) Then
            If (szTID.Length > 0) Then
                If (eodReport.ReportIsValid) Then
                    Dim objTerminal As cTerminalSubscriptions = GetSubscription(szTID)
                    If (objTerminal IsNot Nothing) Then
                        Dim res As cTerminalSubscriptions.cCallResult = objTerminal.RemoteStationEOD(eodReport)
                        If (res.m_bError) Then
                            cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "RemoteStationEOD Error - " & res.m_szError)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Public Sub Init(ByVal szAppPath As String)
        Dim szSend As String
        Dim objReadResult As cSocket.cReadResult
        Dim objTCP As cSocket
        Dim arrRows() As String
        Dim arrFields() As String
        Dim szPOSLINKIP As String
        Dim iPosID As Integer
        Dim iEftDeviceNo As Integer
        Dim iPort As Integer
        Dim szSubTerminalID As String

        m_szAppPath = szAppPath
        objTCP = New cSocket
        m_bRunning = True
        ' The ping thread is started again only when the one before it has ended.
        If (m_objThread Is Nothing OrElse Not m_objThread.IsAlive) Then
            m_objThread = New Thread(AddressOf PingTimer)
            m_objThread.Start()
        End If

        If (objTCP.Connect("127.0.0.1", 29000, 10)) Then
            szSend = "AppBoot" & Chr(4)
            If (objTCP.Send(szSend & vbCrLf)) Then
                objReadResult = objTCP.Read(10, 10, Chr(4))
                If (objReadResult.m_eErrorCode = cSocket.eErrorCodes.eNoError) Then
                    ' Rows are split on Chr(5) and fields on Chr(4), the same separators the
                    ' terminal requests use. Only rows with at least four fields, so with a port,
                    ' are considered.
                    arrRows = objReadResult.m_szData.Split(Chr(5))
                    For Each szRow As String In arrRows
                        If (szRow IsNot Nothing) Then
                            arrFields = szRow.Split(Chr(4))
                            If (arrFields.Length > 3) Then
                                szSubTerminalID = String.Empty
                                szPOSLINKIP = String.Empty
                                Dim iField As Integer
                                For iField = 0 To arrFields.Length - 1
                                    Select Case iField
                                        Case 0 ' Version
                                        Case 1 : szSubTerminalID = arrFields(iField)
                                        Case 2 ' Terminal ID
                                        Case 3 : iPort = cUtilities.StringToInt(arrFields(iField))
                                        Case 4 ' SerialBaud
                                        Case 5 : szPOSLINKIP = arrFields(iField)
                                        Case 6 : iPosID = cUtilities.StringToInt(arrFields(iField))
                                        Case 7 : iEftDeviceNo = cUtilities.StringToInt(arrFields(iField))
                                    End Select
                                Next
                                ' Rows are subscribed in reply order and each subscription result
                                ' is ignored. A row with device position 0 makes SubScribeTerminal
                                ' unsubscribe every terminal first, including those subscribed by
                                ' earlier rows of this reply.
                                If (szSubTerminalID.Length > 0) Then
                                    cLog.Log(m_szAppPath, cLog.eLogType.ePayScense, "Subscribe From POS: " & szSubTerminalID & " DevPos: " & iPosID)
                                    SubScribeTerminal(szSubTerminalID, iPort, szPOSLINKIP, iPosID, iEftDeviceNo)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        ' Close runs whether or not the boot exchange succeeded.
        objTCP.Close()
    End Sub

End Class
