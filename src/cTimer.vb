' Tracks a countdown that restarts whenever a timeout is assigned, and TimerNowDue reports once
' the due time passes.
Imports System


Public Class cTimer


    Private m_iTimeOutSeconds As Integer
    Private m_dtDue As Date = Now


    Public Sub New(iTimeOutSeconds As Integer)
        TimeOutSeconds = iTimeOutSeconds
    End Sub

    Public Property TimeOutSeconds() As Integer
        Get
            Return m_iTimeOutSeconds
        End Get
        Set(ByVal value As Integer)
            m_iTimeOutSeconds = value
            ' Each assignment restarts the countdown from now.
            m_dtDue = Now.AddSeconds(m_iTimeOutSeconds)
        End Set
    End Property

    Public Property TimeOutMinutes() As Integer
        Get
            ' CInt rounds half to even: 90 seconds reads as 2 minutes, and 150 seconds also as 2.
            Return CInt(m_iTimeOutSeconds / 60)
        End Get
        Set(ByVal value As Integer)
            m_iTimeOutSeconds = value * 60
            m_dtDue = Now.AddSeconds(m_iTimeOutSeconds)
        End Set
    End Property

    Public ReadOnly Property TimerNowDue() As Boolean
        Get
            Dim dtDueIn As TimeSpan
            Dim dtNow As Date = Now
            dtDueIn = m_dtDue - dtNow
            If dtNow >= m_dtDue Then Return True
            If dtDueIn.TotalSeconds < 0 Then Return True
            ' If the remaining time exceeds the timeout plus 2 seconds, as after the clock is set
            ' back, the timer also counts as due.
            If dtDueIn.TotalSeconds > m_iTimeOutSeconds + 2 Then Return True
            Return False
        End Get
    End Property


End Class
