''' <summary>
''' The four parts used together: a client code typed into a ValidatedTextBox is sent as a Login
''' message through clsSendQueue over a TCP connection on this machine's loopback address, taken
''' back in by clsProcessRecdData and listed on the form.
''' </summary>
Public Class frmExample
    Inherits Form

    ''' <summary>
    ''' Its DrawItem event is handled below. That event is raised only because tabMain.DrawMode is
    ''' set to OwnerDrawFixed in the constructor.
    ''' </summary>
    Private WithEvents tabMain As New TabControl
    Private xtbClientCode As New ValidatedTextBox
    Private xtbDate As New ValidatedTextBox
    Private WithEvents btnSend As New Button
    Private lstRecd As New ListBox
    Private WithEvents objSendQueue As New clsSendQueue
    Private WithEvents objProcessRecdData As New clsProcessRecdData
    ''' <summary>
    ''' Port 0 lets the system pick a free port. The constructor reads the chosen port back from
    ''' LocalEndpoint to connect objClient to it.
    ''' </summary>
    Private objListener As New TcpListener(IPAddress.Loopback, 0)
    Private objClient As New TcpClient

    Public Shared Sub Main()
        Application.Run(New frmExample)
    End Sub

    Public Sub New()
        Text = "Example"
        Size = New Size(420, 320)
        tabMain.Dock = DockStyle.Fill
        tabMain.DrawMode = TabDrawMode.OwnerDrawFixed
        Dim pagSend As New TabPage("Send"), pagRecd As New TabPage("Received")
        tabMain.TabPages.AddRange({pagSend, pagRecd})
        xtbClientCode.Name = "xtbClientCode"
        xtbClientCode.DataType = ValidatedTextBox.eDataType.AlphaNumeric
        xtbClientCode.CaseType = ValidatedTextBox.eCaseType.UPPER
        xtbClientCode.MaxLength = 15
        xtbClientCode.SetBounds(10, 10, 150, 20)
        xtbDate.Name = "xtbDate"
        xtbDate.DataType = ValidatedTextBox.eDataType.Dates
        xtbDate.DefaultText = Format(Now, "dd/MM/yyyy")
        xtbDate.SetBounds(10, 40, 150, 20)
        btnSend.Name = "btnSend"
        btnSend.Text = "Send"
        btnSend.SetBounds(10, 70, 75, 23)
        pagSend.Controls.AddRange({xtbClientCode, xtbDate, btnSend})
        lstRecd.Name = "lstRecd"
        lstRecd.Dock = DockStyle.Fill
        pagRecd.Controls.Add(lstRecd)
        Controls.Add(tabMain)

        ' The order matters. Start must come before Connect, or the connection is refused.
        ' BeginAcceptTcpClient is posted first so that Receive picks up objClient's connection. No
        ' further accept is posted, so only that one connection is ever read.
        objListener.Start()
        objListener.BeginAcceptTcpClient(AddressOf Receive, Nothing)
        objClient.Connect(IPAddress.Loopback, CType(objListener.LocalEndpoint, IPEndPoint).Port)
    End Sub

    Private Sub tabMain_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs) Handles tabMain.DrawItem
        DrawTabControlTabs(tabMain, e, Nothing)
    End Sub

    ''' <summary>
    ''' ValidateChildren runs the text boxes' validation so that ValidData reflects the current
    ''' text. ExampleTests clicks once with an empty code and expects no item to appear for that
    ''' click.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSend.Click
        Try
            ValidateChildren()
            If Not (xtbClientCode.ValidData AndAlso xtbDate.ValidData) Then Exit Sub
            ' LoginRequest is 15 bytes, which matches the MaxLength of 15 on xtbClientCode.
            Dim objLogin As New mdlCustom.LoginRequest
            objLogin.ClientCode = xtbClientCode.Text
            Dim objSocPkt As New clsSocketPacket
            objSocPkt.thisSocket = objClient.Client
            ' The message header is 6 bytes, because Pack 1 gives an Int32 plus a UInt16. So a
            ' login gives MsgLen 6 + 15 = 21, and that body is deflated behind its MSG_HEADERCOMP.
            objSocPkt.dataBuffer = MakeMessage(mdlCustom.MessageCodes.Login, Struct2Bytes(objLogin))
            objSendQueue.Add(objSocPkt)
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After each send, SendBackLog is called. ClientServerTests shows that the queue holds later
    ''' packets until SendBackLog is called, so leaving it out would leave every packet after the
    ''' first unsent.
    ''' </summary>
    Private Sub objSendQueue_SendBytes(ByVal theSocPkt As clsSocketPacket) Handles objSendQueue.SendBytes
        Try
            theSocPkt.thisSocket.Send(theSocPkt.dataBuffer)
            objSendQueue.SendBackLog()
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the accepted connection, keeping the tail that ProcessRecdData hands back for the next
    ''' receive.
    ''' </summary>
    Private Sub Receive(ByVal ar As IAsyncResult)
        ' This runs on a thread-pool thread as the accept callback. Read blocks until bytes
        ' arrive, and it returns 0 once the other end closes, which ends the loop.
        Try
            Dim objStream As NetworkStream = objListener.EndAcceptTcpClient(ar).GetStream()
            Dim aBuffer(clsSocketPacket.cBUFFERSIZE - 1) As Byte, aTail As Byte() = New Byte() {}
            Do
                Dim iRead As Integer = objStream.Read(aBuffer, 0, aBuffer.Length)
                If iRead <= 0 Then Exit Do
                ' The previous tail is put in front of the new bytes, so a unit split across reads
                ' is completed by the next read. ProcessRecdData hands back whatever incomplete
                ' unit is left.
                aTail = objProcessRecdData.ProcessRecdData(AddUp(aTail, aBuffer.Take(iRead).ToArray()), eOSBit.Server, True)
            Loop
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ClientServerTests shows this event being raised off the calling thread with only the
    ''' message's data, without its header. BeginInvoke therefore moves the list update onto the
    ''' form's thread without making the receive loop wait.
    ''' </summary>
    Private Sub objProcessRecdData_ProcessDataPacket(ByVal Bytes2Process() As Byte, ByVal MsgCd As UShort) Handles objProcessRecdData.ProcessDataPacket
        If MsgCd <> mdlCustom.MessageCodes.Login Then Exit Sub
        Dim objLogin As mdlCustom.LoginRequest = Bytes2Struct(Bytes2Process, GetType(mdlCustom.LoginRequest))
        BeginInvoke(New Action(Of String)(AddressOf lstRecd.Items.Add), "Login " & objLogin.ClientCode)
    End Sub

    ''' <summary>
    ''' SocketClosed is set first so the queue stops sending before the socket closes. Closing
    ''' objClient ends the Read loop in Receive.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        objSendQueue.SocketClosed = True
        objClient.Close()
        objListener.Stop()
        MyBase.OnFormClosed(e)
    End Sub

End Class
