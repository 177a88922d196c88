Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

Public Class LogTests

    <Fact>
    Public Sub LogWritesOneLineToTheDatedFileAndNothingForAnEmptyMessage()
        Dim szAppPath As String = NewAppPath()
        cLog.Log(szAppPath, cLog.eLogType.ePayScense, String.Empty)
        Assert.Empty(Directory.GetFiles(szAppPath & "LogFiles"))

        ' The message holds a line break, and field 3 is expected as "Locked T15/3", so the break
        ' must be dropped and the line must stay single.
        cLog.Log(szAppPath, cLog.eLogType.ePayScense, "Locked" & vbCrLf & " T15/3")
        Dim szFile As String = szAppPath & "LogFiles/" & Date.Now.ToString("yyyyMMdd") & "PaymentSense.Log"
        Dim arrFields() As String = File.ReadAllLines(szFile).Single().Split("|"c)
        ' TrimStart of U+FEFF lets the date field match even if the file begins with a byte-order
        ' mark.
        Assert.Equal(Date.Now.ToShortDateString(), arrFields(0).TrimStart(ChrW(&HFEFF)))
        Assert.Matches("^\d\d:\d\d:\d\d$", arrFields(1))
        ' The third field is the writing thread's managed ID, padded with zeros to ten digits, so
        ' thread 7 gives 0000000007.
        Assert.Equal(Thread.CurrentThread.ManagedThreadId.ToString().PadLeft(10, "0"c), arrFields(2))
        Assert.Equal("Locked T15/3", arrFields(3))
    End Sub

    <Fact>
    Public Sub ClearOldLogFilesDeletesOnlyLogsOlderThan40Days()
        Dim szAppPath As String = NewAppPath()
        ' The ages 41 and 39 fall on either side of the 40-day limit, and the 41-day .txt file
        ' shows that only files named as logs are removed.
        For Each iDays As Integer In {41, 39}
            Dim szFile As String = szAppPath & "LogFiles/" & iDays & "PaymentSense.Log"
            File.WriteAllText(szFile, "x")
            File.SetLastWriteTime(szFile, Date.Now.AddDays(-iDays))
        Next
        File.WriteAllText(szAppPath & "LogFiles/41.txt", "x")
        File.SetLastWriteTime(szAppPath & "LogFiles/41.txt", Date.Now.AddDays(-41))

        cLog.ClearOldLogFiles(szAppPath)

        Assert.Equal({"39PaymentSense.Log", "41.txt"}, Directory.GetFiles(szAppPath & "LogFiles").Select(Function(szFile) Path.GetFileName(szFile)).OrderBy(Function(szName) szName))
    End Sub

    <Fact>
    Public Sub LogToIPAddressSendsNineFieldsToUdpPort6000()
        Using objListener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 6000))
            ' Receive throws after five seconds instead of hanging if no datagram arrives; the
            ' bound listener has already queued any packet sent before Receive runs.
            objListener.Client.ReceiveTimeout = 5000
            cLog.LogToIP = "127.0.0.1"
            Try
                cLog.LogToIPAddress("Locked" & Chr(31) & "T15/3")
            Finally
                ' The setting is reset even on failure, so later tests send nothing over the
                ' network.
                cLog.LogToIP = String.Empty
            End Try
            Dim arrFields() As String = Text.Encoding.ASCII.GetString(objListener.Receive(Nothing)).Split(Chr(31))
            ' Ten pieces mean nine Chr(31) separators, the last one trailing, which is why field 9
            ' is empty.
            Assert.Equal(10, arrFields.Length)
            ' The Chr(31) inside the message comes out as a comma, so it cannot add to the field
            ' count.
            Assert.Equal("Locked,T15/3", arrFields(5))
            Assert.Equal(String.Empty, arrFields(9))
        End Using
    End Sub

End Class
