Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

' PosLink's port 29000 and the terminals' ports are fixed, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests do as a card terminal: send one request line to a bridge port and read the
''' answer.
''' </summary>
Public Module modTerminal

    Public ReadOnly BinPath As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function Ask(ByVal iPort As Integer, ByVal szRequest As String) As String
        Using objClient As New TcpClient("127.0.0.1", iPort)
            Dim objWriter As New StreamWriter(objClient.GetStream())
            objWriter.Write(szRequest & vbLf)
            objWriter.Flush()
            Return New StreamReader(objClient.GetStream()).ReadLine()
        End Using
    End Function

    Public Function PortOpen(ByVal iPort As Integer) As Boolean
        Try
            Using objClient As New TcpClient("127.0.0.1", iPort)
            End Using
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Function WaitUntil(ByVal fnDone As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 100
            If fnDone() Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>
    ''' A fresh folder, ending in a slash, with the LogFiles folder that the service creates.
    ''' </summary>
    Public Function NewAppPath() As String
        Dim szAppPath As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/"
        Directory.CreateDirectory(szAppPath & "LogFiles")
        Return szAppPath
    End Function

End Module

''' <summary>
''' The PosLink stand-in, started with its shipped data file; its printed lines are kept.
''' </summary>
Public Class cPosLinkProcess
    Implements IDisposable

    Private ReadOnly m_colOutput As New List(Of String)
    Private ReadOnly m_objProcess As Process

    Public Sub New()
        Dim objInfo As New ProcessStartInfo("mono", """" & Path.Combine(BinPath, "PosLink.exe") & """ """ & Path.Combine(BinPath, "poslink.txt") & """")
        objInfo.UseShellExecute = False
        objInfo.RedirectStandardOutput = True
        m_objProcess = Process.Start(objInfo)
        AddHandler m_objProcess.OutputDataReceived, Sub(objSender, e)
                                                        SyncLock m_colOutput
                                                            If e.Data IsNot Nothing Then m_colOutput.Add(e.Data)
                                                        End SyncLock
                                                    End Sub
        m_objProcess.BeginOutputReadLine()
        Assert.True(Said("listening"))
    End Sub

    ''' <summary>
    ''' Waits for a printed line that holds szText.
    ''' </summary>
    Public Function Said(ByVal szText As String) As Boolean
        Return WaitUntil(Function()
                             SyncLock m_colOutput
                                 Return m_colOutput.Exists(Function(szLine) szLine.Contains(szText))
                             End SyncLock
                         End Function)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_objProcess.HasExited Then m_objProcess.Kill()
        m_objProcess.WaitForExit()
    End Sub

End Class
