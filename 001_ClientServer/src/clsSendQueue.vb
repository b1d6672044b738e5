' Gathers outgoing clsSocketPacket buffers and raises SendBytes with their bytes joined into one
' buffer. Packets collect in m_alSocPkt and are flushed when Add finds SendAfterPkts queued or
' when the timer fires. AddComprNSend joins buffers up to cBUFFERSIZE and moves the rest to
' m_alToSend, which SendBackLog drains one buffer at a time. m_bIsSendingBkLog marks a batch in
' progress. It is cleared by SendBackLog on an empty backlog, by the timer after 10 seconds
' without a send, or on error.
Imports System.Net.Sockets
Imports System.Timers
Imports ClassLibrary

Public Class clsSendQueue

    Public Event SendBytes(ByVal theSocPkt As clsSocketPacket)
    Public Event WriteLog(ByVal sMsg As String)

    Private m_alSocPkt As ArrayList
    Private m_alToSend As ArrayList
    Private m_PktLastSentAt As Date
    Private m_iSendAfterPkts As Integer = 25
    ''' <summary>
    ''' The interval is read only in the constructor, so setting MilliSecondDiff afterwards does not
    ''' change the timer.
    ''' </summary>
    Private m_iMilliSecondDiff As Integer = 100
    Private m_timer As Timers.Timer
    Private m_bSocketClosed As Boolean = False
    ''' <summary>
    ''' While set, neither Add nor the timer starts a new batch, so batches and backlog sends do not
    ''' interleave.
    ''' </summary>
    Private m_bIsSendingBkLog As Boolean = False
    Private m_iSocketID As Integer
    Private m_NoofPktsAdded As Integer
    Private m_NoofPktsSent As Integer

    Public Property SendAfterPkts() As Integer
        Get
            Return m_iSendAfterPkts
        End Get
        Set(ByVal value As Integer)
            m_iSendAfterPkts = value
        End Set
    End Property
    Public Property MilliSecondDiff() As Integer
        Get
            Return m_iMilliSecondDiff
        End Get
        Set(ByVal value As Integer)
            m_iMilliSecondDiff = value
        End Set
    End Property
    Public Property SocketClosed() As Boolean
        Get
            Return m_bSocketClosed
        End Get
        Set(ByVal value As Boolean)
            m_bSocketClosed = value
        End Set
    End Property
    Public Property IsSendingBkLog() As Boolean
        Get
            Return m_bIsSendingBkLog
        End Get
        Set(ByVal value As Boolean)
            m_bIsSendingBkLog = value
        End Set
    End Property

    Public Sub New(Optional ByVal iSocketID As Integer = -1)
        Try

            m_iSocketID = iSocketID
            m_alSocPkt = New ArrayList
            m_alToSend = New ArrayList

            ' The timer starts at once; iSocketID is only stored.
            m_timer = New Timers.Timer
            AddHandler m_timer.Elapsed, AddressOf TriggerSend
            m_timer.Enabled = True
            m_timer.Interval = m_iMilliSecondDiff

        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub

    Public Sub Add(ByVal theSocPkt As clsSocketPacket)
        Try
            m_NoofPktsAdded += 1
            ' Only the append is locked; the Count check below reads the list outside the lock.
            Threading.Monitor.Enter(m_alSocPkt)
            m_alSocPkt.Add(theSocPkt)
            Threading.Monitor.Exit(m_alSocPkt)

            ' The timer is stopped during the flush so TriggerSend cannot start a second batch.
            ' The flag stays set afterwards until the backlog is found empty or 10 seconds pass.
            If m_alSocPkt.Count >= m_iSendAfterPkts AndAlso Not m_bIsSendingBkLog Then
                m_bIsSendingBkLog = True
                m_timer.Enabled = False
                SendFromAL()
                m_timer.Enabled = True
            End If

        Catch ex As Exception
            ErrorLog(ex)
            m_timer.Enabled = True
            m_bIsSendingBkLog = False
        End Try
    End Sub
    ''' <summary>
    ''' Copies and clears the backlog under its lock and sends outside it. Each call sends at most
    ''' one buffer's worth and re-queues any further overflow, and an empty backlog ends the batch.
    ''' </summary>
    Public Sub SendBackLog()
        Try
            If m_alToSend.Count > 0 Then
                Threading.Monitor.Enter(m_alToSend)
                Dim al As New ArrayList(m_alToSend)
                m_alToSend.Clear()
                Threading.Monitor.Exit(m_alToSend)
                AddComprNSend(al)
            Else
                m_bIsSendingBkLog = False
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub

    Private Sub TriggerSend(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            ' Stopping the timer prevents overlapping Elapsed calls. It restarts at the end only
            ' while the socket is open, so SocketClosed ends the periodic flush.
            m_timer.Enabled = False

            If m_alSocPkt.Count > 0 AndAlso Not m_bIsSendingBkLog Then
                m_bIsSendingBkLog = True
                SendFromAL()
            Else
                Dim diff As TimeSpan = Now.Subtract(m_PktLastSentAt)
                ' This releases a stuck batch flag. m_PktLastSentAt starts at Date's minimum, so
                ' the first check before any send always clears it.
                If diff.TotalSeconds >= 10 Then m_bIsSendingBkLog = False
                If m_alSocPkt.Count > 0 Then
                    RaiseEvent WriteLog("Timer fired, but packets not sent. PktCount is " & m_alSocPkt.Count & ". ToSendCount is " & m_alToSend.Count)
                End If
            End If

            If Not m_bSocketClosed Then m_timer.Enabled = True
        Catch ex As Exception
            ErrorLog(ex)
            m_timer.Enabled = True
            m_bIsSendingBkLog = False
        End Try
    End Sub

    Private Sub SendFromAL()
        Try
            Threading.Monitor.Enter(m_alSocPkt)
            ' Copy-then-clear under the lock lets Add keep appending while the batch is built.
            Dim al As New ArrayList(m_alSocPkt)
            m_alSocPkt.Clear()
            Threading.Monitor.Exit(m_alSocPkt)

            AddComprNSend(al)
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub

    Private Sub AddComprNSend(ByVal al As ArrayList)
        Try
            ' When the socket is closed, the packets in al are dropped unsent.
            If al.Count > 0 AndAlso Not m_bSocketClosed Then

                Dim FinalBytes() As Byte = New Byte() {}
                For ctr As Integer = 0 To al.Count - 1
                    Dim theSocPkt As clsSocketPacket = DirectCast(al.Item(ctr), clsSocketPacket)
                    If theSocPkt IsNot Nothing Then

                        Dim iExpLen As Integer = FinalBytes.Length + theSocPkt.dataBuffer.Length
                        ' For buffers of 3000, 3000 and 3000 bytes, the first two join into 6000.
                        ' The third would make 9000, above 8192, so it and every later packet go
                        ' to the backlog.
                        If (iExpLen <= clsSocketPacket.cBUFFERSIZE) Then
                            m_NoofPktsSent = m_NoofPktsSent + 1
                            FinalBytes = AddUp(FinalBytes, theSocPkt.dataBuffer)
                        Else
                            ' Under the backlog's lock, as SendBackLog copies and clears it.
                            Threading.Monitor.Enter(m_alToSend)
                            m_alToSend.AddRange(al.GetRange(ctr, al.Count - ctr))
                            Threading.Monitor.Exit(m_alToSend)
                            Exit For
                        End If

                    End If
                Next

                ' The first packet of the batch carries the send; its dataBuffer is replaced by
                ' the joined bytes and its socket fields go with it.
                Dim AnySocPkt As clsSocketPacket = DirectCast(al.Item(0), clsSocketPacket)
                AnySocPkt.dataBuffer = FinalBytes
                m_PktLastSentAt = Now()

                RaiseEvent SendBytes(AnySocPkt)
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub
End Class
