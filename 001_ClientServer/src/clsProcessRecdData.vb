' Splits a received byte stream into framed messages and raises each complete one through
' ProcessDataPacket. Each frame starts with a MSG_HEADERCOMP whose MsgCompLen gives the frame
' size, and GetBytes2Process produces the bytes to parse. Those bytes are either a six-byte
' heartbeat, raised as RecdHtBtPkt, or a MSG_HEADER followed by data. Data goes to handlers either
' inline or on a pool thread through a new clsProcessPacket. When a frame is still incomplete, the
' unconsumed buffer is returned so it can be joined to later bytes.
Imports System.Runtime.InteropServices
Imports ClassLibrary

Public Class clsProcessRecdData

    Public Event ProcessDataPacket(ByVal Bytes2Process() As Byte, ByVal MsgCd As UInt16)
    Public Event ProcessError()
    Public Event RecdHtBtPkt(ByVal dataBuffer() As Byte)
    Public Event EnableIdleTimer()
    ''' <summary>
    ''' Processes the data received in the given bytes array
    ''' </summary>
    ''' <param name="BytesRecd">The bytes array</param>
    ''' <param name="osBit">Whether the packet processing is being done by a server or a client.</param>
    ''' <param name="SingleThread">(Optional) This influences the Threading model. Default is False</param>
    ''' <returns>Returns a byte array representing the remaining bytes that were not processed</returns>
    Public Function ProcessRecdData(ByVal BytesRecd() As Byte, ByVal osBit As eOSBit, Optional ByVal SingleThread As Boolean = False) As Byte()
        Try

            Do While BytesRecd.Length > 0
                Dim iSizeOfCompHdr As Integer = Marshal.SizeOf(GetType(MSG_HEADERCOMP))
                ' Each of the three length checks returns the buffer untouched, because at least a
                ' full composite header, a message header and MsgCompLen payload bytes must be
                ' present before parsing.
                If BytesRecd.Length < iSizeOfCompHdr Then Return BytesRecd

                Dim iSizeOfMsgHdr As Integer = Marshal.SizeOf(GetType(MSG_HEADER))
                If BytesRecd.Length < (iSizeOfCompHdr + iSizeOfMsgHdr) Then Return BytesRecd

                Dim hdrComp As MSG_HEADERCOMP = GetCompHdr(BytesRecd)
                ' With a composite header of H bytes, a frame is complete only once H + MsgCompLen
                ' bytes are present; for H = 4 and MsgCompLen = 20, a 23-byte buffer is returned
                ' unparsed.
                If BytesRecd.Length < (hdrComp.MsgCompLen + iSizeOfCompHdr) Then Return BytesRecd

                Dim bytes2Process() As Byte = GetBytes2Process(BytesRecd, hdrComp, osBit)

                Dim bHtBtBytesDetected As Boolean
                ' A heartbeat is recognised from the first six bytes only; when found, those bytes
                ' are chopped off and the message-header branch is skipped for this pass.
                If bytes2Process.Length >= 6 Then
                    Dim htBytes(5) As Byte
                    Array.Copy(bytes2Process, 0, htBytes, 0, htBytes.Length)
                    bHtBtBytesDetected = IsHtBtPkt(htBytes)
                    If bHtBtBytesDetected Then
                        ChopOff(bytes2Process, htBytes.Length)
                        RaiseEvent RecdHtBtPkt(htBytes)
                    End If
                End If

                If Not bHtBtBytesDetected Then
                    Dim hdrMsg As MSG_HEADER = GetMsgHdr(bytes2Process)
                    If bytes2Process Is Nothing Then Exit Do
                    ' A MsgLen of zero carries no message and is passed over without raising an
                    ' error.
                    If hdrMsg.MsgLen > 0 Then
                        ' MsgLen counts the header plus its data, so a value below the header size
                        ' or beyond the available bytes means corrupt framing and parsing stops.
                        If hdrMsg.MsgLen < iSizeOfMsgHdr OrElse hdrMsg.MsgLen > bytes2Process.Length Then
                            RaiseEvent ProcessError()
                            Exit Do
                        End If
                        ' The data length is MsgLen minus the header size; for MsgLen 30 and a
                        ' 10-byte header, 20 bytes are copied from offset 10.
                        Dim data(hdrMsg.MsgLen - iSizeOfMsgHdr - 1) As Byte
                        Array.Copy(bytes2Process, iSizeOfMsgHdr, data, 0, data.Length)

                        Dim objPP As New clsProcessPacket
                        With objPP
                            AddHandler .ProcessDataPacket, AddressOf ProcessPacket
                            .Bytes2Process = data
                            .MsgCd = hdrMsg.MsgCd

                            ' In single-thread mode handlers run before the next message is
                            ' parsed. Otherwise each message gets its own holder on a pool thread,
                            ' so handlers may run concurrently and out of order.
                            If SingleThread Then
                                RaiseEvent EnableIdleTimer()
                                ProcessPacket(data, hdrMsg.MsgCd)
                            Else
                                Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf .ProcessPacket))
                            End If
                        End With
                    End If
                End If
            Loop

        Catch ex As Exception
            RaiseEvent ProcessError()
        End Try
        ' Any exit from the loop, including an error, returns an empty array, so leftover bytes
        ' are discarded rather than handed back.
        Return New Byte() {}
    End Function
    ''' <summary>
    ''' Handler exceptions are swallowed here so that they never escape onto a pool thread.
    ''' </summary>
    Private Sub ProcessPacket(ByVal Bytes2Process() As Byte, ByVal MsgCd As UInt16)
        Try
            RaiseEvent ProcessDataPacket(Bytes2Process, MsgCd)
        Catch ex As Exception

        End Try
    End Sub

End Class
