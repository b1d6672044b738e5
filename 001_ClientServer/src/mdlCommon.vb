''' <summary>
''' The framing of the data that the client and the server send each other: each unit is a
''' MSG_HEADERCOMP and a deflated body; the inflated body is a MSG_HEADER and the message's data,
''' or the heartbeat's six bytes.
''' </summary>
Public Module mdlCommon

    ''' <summary>
    ''' The side that processes the received data.
    ''' </summary>
    Public Enum eOSBit As Byte
        Server = 0
        Client = 1
    End Enum

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure MSG_HEADERCOMP
        ''' <summary>
        ''' Length of the compressed body that follows this header.
        ''' </summary>
        Public MsgCompLen As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure MSG_HEADER
        ''' <summary>
        ''' Length of this header and the message's data together.
        ''' </summary>
        Public MsgLen As Integer
        Public MsgCd As UInt16
    End Structure

    ''' <summary>
    ''' The heartbeat. Read as a MSG_HEADER its MsgLen is 0, so no message is taken for it.
    ''' </summary>
    Public ReadOnly HtBtPkt As Byte() = {0, 0, 0, 0, &HFF, &HFF}

    Public Function GetCompHdr(ByVal bytes() As Byte) As MSG_HEADERCOMP
        Return Bytes2Struct(bytes, GetType(MSG_HEADERCOMP))
    End Function

    ''' <summary>
    ''' Inflates the unit at the start of bytes and removes the whole unit from bytes.
    ''' </summary>
    Public Function GetBytes2Process(ByRef bytes() As Byte, ByVal hdrComp As MSG_HEADERCOMP, ByVal osBit As eOSBit) As Byte()
        Dim iSizeOfCompHdr As Integer = Marshal.SizeOf(GetType(MSG_HEADERCOMP))
        Dim aComp(hdrComp.MsgCompLen - 1) As Byte
        Array.Copy(bytes, iSizeOfCompHdr, aComp, 0, aComp.Length)
        ChopOff(bytes, iSizeOfCompHdr + aComp.Length)
        Using msComp As New MemoryStream(aComp), zipStream As New Compression.DeflateStream(msComp, Compression.CompressionMode.Decompress), msOut As New MemoryStream()
            zipStream.CopyTo(msOut)
            Return msOut.ToArray()
        End Using
    End Function

    Public Function IsHtBtPkt(ByVal bytes() As Byte) As Boolean
        Return HtBtPkt.SequenceEqual(bytes)
    End Function

    ''' <summary>
    ''' Removes the first iCount bytes from bytes.
    ''' </summary>
    Public Sub ChopOff(ByRef bytes() As Byte, ByVal iCount As Integer)
        Dim aRest(bytes.Length - iCount - 1) As Byte
        Array.Copy(bytes, iCount, aRest, 0, aRest.Length)
        bytes = aRest
    End Sub

    ''' <summary>
    ''' The MSG_HEADER at the start of bytes; bytes too short to hold one are set to Nothing.
    ''' </summary>
    Public Function GetMsgHdr(ByRef bytes() As Byte) As MSG_HEADER
        If bytes Is Nothing OrElse bytes.Length < Marshal.SizeOf(GetType(MSG_HEADER)) Then
            bytes = Nothing
            Return New MSG_HEADER
        End If
        Return Bytes2Struct(bytes, GetType(MSG_HEADER))
    End Function

    Public Function Bytes2Struct(ByVal bytes() As Byte, ByVal tStruct As Type) As Object
        Dim hBytes As GCHandle = GCHandle.Alloc(bytes, GCHandleType.Pinned)
        Try
            Return Marshal.PtrToStructure(hBytes.AddrOfPinnedObject(), tStruct)
        Finally
            hBytes.Free()
        End Try
    End Function

    ''' <summary>
    ''' The dotted text as the number that New IPAddress(number) turns back into the same text, so a
    ''' version such as "1.2.3.4" fits in a UInteger.
    ''' </summary>
    Public Function GetIPAddress(ByVal sText As String) As UInteger
        Try
            Return BitConverter.ToUInt32(Net.IPAddress.Parse(sText).GetAddressBytes(), 0)
        Catch ex As Exception
            ErrorLog(ex)
            Return 0
        End Try
    End Function

End Module
