''' <summary>
''' These tests check the message framing from both ends. Receiver counts the events
''' clsProcessRecdData raises for units built by MakeMessage and MakeUnit. Sender records what
''' clsSendQueue hands to SendBytes, which shows how packets are batched, held back and released by
''' SendBackLog. DummyPkt's fixed layout is checked last.
''' </summary>
Public Class ClientServerTests

    Private Class Receiver
        Public WithEvents Proc As New clsProcessRecdData
        Public Messages As New List(Of String)
        Public HeartBeats As Integer
        Public Errors As Integer
        Public IdleTimerCalls As Integer

        Private Sub Proc_ProcessDataPacket(ByVal Bytes2Process() As Byte, ByVal MsgCd As UShort) Handles Proc.ProcessDataPacket
            ' The lock is needed because ProcessDataPacket can be raised off the test's thread.
            SyncLock Messages
                Messages.Add(MsgCd & ":" & System.Text.Encoding.ASCII.GetString(Bytes2Process))
            End SyncLock
        End Sub
        Private Sub Proc_RecdHtBtPkt(ByVal dataBuffer() As Byte) Handles Proc.RecdHtBtPkt
            HeartBeats += 1
        End Sub
        Private Sub Proc_EnableIdleTimer() Handles Proc.EnableIdleTimer
            IdleTimerCalls += 1
        End Sub
        Private Sub Proc_ProcessError() Handles Proc.ProcessError
            Errors += 1
        End Sub
    End Class

    Private Shared Function Msg(ByVal MsgCd As UShort, ByVal sData As String) As Byte()
        Return MakeMessage(MsgCd, System.Text.Encoding.ASCII.GetBytes(sData))
    End Function

    <Fact>
    Public Sub ProcessRecdDataRaisesEachMessageOnThePool()
        Dim objRecv As New Receiver
        ' The whole unit is consumed, so nothing is left over. The message is raised later, which
        ' is why the test waits for it.
        Assert.Empty(objRecv.Proc.ProcessRecdData(Msg(11, "hello"), eOSBit.Client))
        Assert.True(WaitFor(Function() objRecv.Messages.Count > 0))
        Assert.Equal({"11:hello"}, objRecv.Messages)
    End Sub

    <Fact>
    Public Sub ProcessRecdDataTakesTwoUnitsAndKeepsASplitTail()
        Dim objRecv As New Receiver
        Dim aSecond As Byte() = Msg(2, "second")
        ' The second unit's last 3 bytes are dropped, so it cannot be inflated. It comes back
        ' unchanged as the tail.
        Dim aTail As Byte() = aSecond.Take(aSecond.Length - 3).ToArray()
        Assert.Equal(aTail, objRecv.Proc.ProcessRecdData(AddUp(Msg(1, "first"), aTail), eOSBit.Server, True))
        Assert.Equal({"1:first"}, objRecv.Messages)
        ' The tail plus its missing 3 bytes completes the unit, so this time nothing is handed
        ' back.
        Assert.Empty(objRecv.Proc.ProcessRecdData(AddUp(aTail, aSecond.Skip(aTail.Length).ToArray()), eOSBit.Server, True))
        Assert.Equal({"1:first", "2:second"}, objRecv.Messages)
        Assert.Equal(2, objRecv.IdleTimerCalls)
        ' Too short for a header: kept as it is.
        Assert.Equal(New Byte() {1, 2}, objRecv.Proc.ProcessRecdData(New Byte() {1, 2}, eOSBit.Server, True))
    End Sub

    <Fact>
    Public Sub ProcessRecdDataTellsHeartbeatsAndBadLengths()
        Dim objRecv As New Receiver
        ' The heartbeat travels as a deflated unit of its own. It is counted by RecdHtBtPkt, and
        ' the message after it is still raised.
        objRecv.Proc.ProcessRecdData(AddUp(MakeUnit(HtBtPkt), Msg(3, "after")), eOSBit.Server, True)
        Assert.Equal(1, objRecv.HeartBeats)
        Assert.Equal({"3:after"}, objRecv.Messages)

        Dim hdrMsg As New MSG_HEADER
        hdrMsg.MsgLen = 100
        hdrMsg.MsgCd = 4
        ' MsgLen claims 100 bytes, but only 6 + 2 = 8 are inflated. The result is one
        ' ProcessError, no message, and no tail.
        Assert.Empty(objRecv.Proc.ProcessRecdData(MakeUnit(AddUp(Struct2Bytes(hdrMsg), New Byte() {1, 2})), eOSBit.Server, True))
        Assert.Equal(1, objRecv.Errors)
        Assert.Single(objRecv.Messages)
    End Sub

    Private Class Sender
        Public WithEvents Queue As New clsSendQueue
        Public Sent As New List(Of Byte())
        Public Logs As New List(Of String)

        Private Sub Queue_SendBytes(ByVal theSocPkt As clsSocketPacket) Handles Queue.SendBytes
            SyncLock Sent
                Sent.Add(theSocPkt.dataBuffer)
            End SyncLock
        End Sub
        Private Sub Queue_WriteLog(ByVal sMsg As String) Handles Queue.WriteLog
            SyncLock Logs
                Logs.Add(sMsg)
            End SyncLock
        End Sub
    End Class

    Private Shared Function Pkt(ByVal iLen As Integer, ByVal bFill As Byte) As clsSocketPacket
        Dim objPkt As New clsSocketPacket
        objPkt.dataBuffer = Enumerable.Repeat(bFill, iLen).ToArray()
        Return objPkt
    End Function

    <Fact>
    Public Sub SendQueueJoinsPacketsUpTo8192AndKeepsTheRest()
        Dim objSend As New Sender
        ' The third Add sends the batch. 100 + 5000 = 5100 bytes fit within 8192, but adding 4000
        ' would make 9100, so that packet stays in the backlog.
        objSend.Queue.SendAfterPkts = 3
        objSend.Queue.Add(Pkt(100, 1))
        objSend.Queue.Add(Pkt(5000, 2))
        objSend.Queue.Add(Pkt(4000, 3))
        Assert.Single(objSend.Sent)
        Assert.Equal(Pkt(100, 1).dataBuffer.Concat(Pkt(5000, 2).dataBuffer), objSend.Sent(0))
        objSend.Queue.SendBackLog()
        Assert.Equal(2, objSend.Sent.Count)
        Assert.Equal(Pkt(4000, 3).dataBuffer, objSend.Sent(1))

        ' Batches that several threads overflow into the backlog while another sends it: every
        ' packet goes out once.
        objSend = New Sender
        ' With 5000-byte packets, each pair totals 10000 bytes, which is over 8192. So every batch
        ' pushes one packet into the backlog.
        objSend.Queue.SendAfterPkts = 2
        Dim aData As Byte() = Pkt(5000, 1).dataBuffer
        Dim thrAdders As New List(Of Threading.Thread)
        For t As Integer = 1 To 3
            thrAdders.Add(New Threading.Thread(Sub()
                                                   For i As Integer = 1 To 1000
                                                       objSend.Queue.Add(New clsSocketPacket With {.dataBuffer = aData})
                                                   Next
                                               End Sub))
        Next
        thrAdders.ForEach(Sub(thr) thr.Start())
        ' The main thread drains the backlog while the adders are still filling it.
        Do While thrAdders.Any(Function(thr) thr.IsAlive)
            objSend.Queue.SendBackLog()
        Loop
        Assert.True(WaitFor(Function()
                                For i As Integer = 1 To 500
                                    objSend.Queue.SendBackLog()
                                Next
                                SyncLock objSend.Sent
                                    ' 3 threads × 1000 packets × 5000 bytes = 15,000,000 bytes.
                                    ' Any lost or duplicated packet would change this sum.
                                    Return objSend.Sent.Sum(Function(aSent) aSent.Length) = 3000 * 5000
                                End SyncLock
                            End Function))
    End Sub

    <Fact>
    Public Sub SendQueueWaitsForSendBackLogAndStopsWhenClosed()
        Dim objSend As New Sender
        ' The first Add sends at once. The second waits until SendBackLog acknowledges that send.
        objSend.Queue.SendAfterPkts = 1
        objSend.Queue.Add(Pkt(10, 1))
        objSend.Queue.Add(Pkt(10, 2))
        Assert.Single(objSend.Sent)
        ' A tick while the first send is not acknowledged reports the waiting packet.
        Assert.True(WaitFor(Function() objSend.Logs.Count > 0))
        Assert.StartsWith("Timer fired, but packets not sent. PktCount is 1.", objSend.Logs(0))
        objSend.Queue.SendBackLog()
        Assert.True(WaitFor(Function() objSend.Sent.Count > 1))
        Assert.Equal(Pkt(10, 2).dataBuffer, objSend.Sent(1))

        objSend.Queue.SendBackLog()
        ' Once SocketClosed is set, an Add sends nothing. The 300 ms sleep gives the queue's timer
        ' time to tick.
        objSend.Queue.SocketClosed = True
        objSend.Queue.Add(Pkt(10, 3))
        Threading.Thread.Sleep(300)
        Assert.Equal(2, objSend.Sent.Count)
    End Sub

    <Fact>
    Public Sub DummyPktHasAFixedLayout()
        ' 44 = a 4-byte PktNo + 40 characters of Msg. The 46-character text comes back cut to
        ' "hello " plus 34 x's.
        Assert.Equal(44, Marshal.SizeOf(GetType(DummyPkt)))
        Dim objPkt As New DummyPkt
        objPkt.PktNo = 7
        objPkt.Msg = "hello " & New String("x"c, 40)
        Dim aBytes As Byte() = Struct2Bytes(objPkt)
        Assert.Equal("hello " & New String("x"c, 34), System.Text.Encoding.ASCII.GetString(aBytes, 4, 40))
        Dim objBack As DummyPkt = Bytes2Struct(aBytes, GetType(DummyPkt))
        Assert.Equal("7 - hello " & New String("x"c, 34), objBack.ToString)
    End Sub

End Class
