' Stand-in for the terminal-link bridge library: the requests and replies that pass between a card
' terminal and the callback, with only the members that EFTConnect reads and sets. Amounts are whole
' minor units (pence).
Namespace RemoteSettleTerminalService

    Public Enum SubscriptionResultTypes
        SubscribedSuccessfully
        UnsubscribedSuccessfully
        ServiceError
    End Enum

    Public Enum UnsubscribeResultTypes
        UnsubscribedSuccessfully
        ServiceError
    End Enum

    Public Enum Confirmation
        OK
        NotOK
    End Enum

    Public Enum ContentType
        Text
    End Enum

    Public Class RemoteStationListRequest
        Public TerminalId As String
        Public ClerkID As Integer
    End Class

    Public Class RemoteStationList
        Public Stations As String()
    End Class

    Public Class RemoteStationLockRequest
        Public TerminalId As String
        Public StationID As String
        Public ClerkID As Integer
    End Class

    Public Class RemoteStationBillResponse
        Public Amount As Long
        Public Currency As String
        Public Confirmation As Confirmation
    End Class

    Public Class ReceiptRequest
        Public TerminalId As String
    End Class

    Public Class LineItem
        Public Text As String
        Public LineID As Integer
        Public BarcodeType As Integer
        Public ContentType As ContentType
        Public GraphicType As Integer
        Public SortOrderId As Integer
    End Class

    Public Class Receipt
        Public Lines As LineItem()
    End Class

    Public Class SplitBillTransaction
        Public Amount As Long
        Public AuthCode As String
        Public GratuityAmount As Long
        Public PaymentType As String
        Public TransactionType As String
    End Class

    Public Class TransactionFinalize
        Public TerminalId As String
        Public Status As String
        Public OriginalAmount As Long
        Public GratuityAmount As Long
        Public UnpaidAmount As Long
        Public AuthCode As String
        Public Currency As String
        Public PaymentType As String
        Public TransactionType As String
        Public InputType As String
        Public IsSplitBill As Boolean
        Public SplitBillTransactions As SplitBillTransaction()
    End Class

    Public Class EODReport
        Public TerminalId As String
        Public ReportIsValid As Boolean
        Public SalesTotal As Long
        Public RefundsTotal As Long
        Public CashBackTotal As Long
        Public Total As Long
        Public Lines As LineItem()
    End Class

End Namespace
