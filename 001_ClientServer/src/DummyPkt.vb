' A flat, two-byte-packed packet of an integer number and a fixed 40-byte ASCII message, exposed
' as a trimmed string so the structure can be marshalled as one block.
Imports System.Runtime.InteropServices
Imports ClassLibrary

<StructLayout(LayoutKind.Sequential, Pack:=2)> _
Public Structure DummyPkt
    Public PktNo As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=40)> _
    Private _Msg() As Byte
    Public Property Msg() As String
        Get
            Return Trim(System.Text.Encoding.ASCII.GetString(_Msg).Replace(vbNullChar, ""))
        End Get

        Set(ByVal value As String)
            ' Padding to 41 and removing from index 40 always leaves exactly 40 characters, so
            ' "Hi" is stored as "Hi" plus 38 spaces and longer text is cut at 40.
            _Msg = System.Text.Encoding.ASCII.GetBytes(value.PadRight(41).Remove(40))
        End Set
    End Property
    Public ReadOnly Property ToString() As String
        Get
            Return PktNo.ToString() & " - " & Msg
        End Get
    End Property

End Structure
