' Holds a payload and message code, set through the write-only properties before the call, so that
' ProcessPacket can raise them as an event; its single Object parameter fits a thread-pool
' WaitCallback.
Imports ClassLibrary

Public Class clsProcessPacket

    Public Event ProcessDataPacket(ByVal Bytes2Process() As Byte, ByVal MsgCd As UInt16)
    Private m_Bytes2Process() As Byte
    Private m_MsgCd As UInt16

    Public WriteOnly Property Bytes2Process() As Byte()
        Set(ByVal value As Byte())
            m_Bytes2Process = value
        End Set
    End Property
    Public WriteOnly Property MsgCd() As UInt16
        Set(ByVal value As UInt16)
            m_MsgCd = value
        End Set
    End Property

    ''' <summary>
    ''' State is ignored, so the payload must be set on the properties before this is queued.
    ''' </summary>
    Public Sub ProcessPacket(ByVal State As Object)
        RaiseEvent ProcessDataPacket(m_Bytes2Process, m_MsgCd)
    End Sub

End Class
