' Two holders that pair a socket and an id with a buffer sized at cBUFFERSIZE bytes; the UDP
' variant also keeps a remote endpoint.
Imports System.Net.Sockets

Public Class clsSocketPacket

    Public thisSocket As Socket
    ''' <summary>
    ''' clsSendQueue uses it as its batch limit.
    ''' </summary>
    Public Const cBUFFERSIZE As Integer = 8192
    Public dataBuffer() As Byte
    Public socketID As Integer
    Public OrgBytes() As Byte

    Public Sub New()
        Try
            ' An upper bound of cBUFFERSIZE - 1 gives exactly 8192 bytes.
            ReDim dataBuffer(cBUFFERSIZE - 1)
        Catch ex As Exception

        End Try
    End Sub

End Class

Public Class clsUDPSocketPacket

    Public thisSocket As Socket
    Public Const cBUFFERSIZE As Integer = 8192
    Public dataBuffer() As Byte
    Public socketID As Integer
    Public RemoteEndPoint As Net.EndPoint

    Public Sub New()
        Try
            ReDim dataBuffer(cBUFFERSIZE - 1)
            ' The endpoint starts as any address with port 0 until a real remote address is
            ' stored.
            RemoteEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
        Catch ex As Exception

        End Try
    End Sub

End Class
