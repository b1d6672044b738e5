''' <summary>
''' How a sender frames a message: a MSG_HEADER and the data, deflated, with a MSG_HEADERCOMP in
''' front.
''' </summary>
Public Module mdlExample

    ''' <summary>
    ''' MsgLen counts the header as well. For example, 5 data bytes give 6 + 5 = 11.
    ''' </summary>
    Public Function MakeMessage(ByVal MsgCd As UShort, ByVal data() As Byte) As Byte()
        Dim hdrMsg As New MSG_HEADER
        hdrMsg.MsgLen = Marshal.SizeOf(hdrMsg) + data.Length
        hdrMsg.MsgCd = MsgCd
        Return MakeUnit(AddUp(Struct2Bytes(hdrMsg), data))
    End Function

    Public Function MakeUnit(ByVal aBody() As Byte) As Byte()
        Dim msComp As New MemoryStream()
        ' DeflateStream writes its final block only when it is closed, so ToArray is called after
        ' the Using block ends. MemoryStream.ToArray still works on a closed stream.
        Using zipStream As New Compression.DeflateStream(msComp, Compression.CompressionMode.Compress)
            zipStream.Write(aBody, 0, aBody.Length)
        End Using
        Dim aComp As Byte() = msComp.ToArray()
        Dim hdrComp As New MSG_HEADERCOMP
        hdrComp.MsgCompLen = aComp.Length
        Return AddUp(Struct2Bytes(hdrComp), aComp)
    End Function

    ''' <summary>
    ''' The array is sized from the marshaled layout and pinned so that StructureToPtr can write
    ''' into it.
    ''' </summary>
    Public Function Struct2Bytes(ByVal objStruct As Object) As Byte()
        Dim aBytes(Marshal.SizeOf(objStruct) - 1) As Byte
        Dim hBytes As GCHandle = GCHandle.Alloc(aBytes, GCHandleType.Pinned)
        Try
            Marshal.StructureToPtr(objStruct, hBytes.AddrOfPinnedObject(), False)
        Finally
            hBytes.Free()
        End Try
        Return aBytes
    End Function

End Module
