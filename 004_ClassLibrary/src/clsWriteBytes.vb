Imports System.Text
Imports System.Timers
Imports System.IO
Imports System.Windows.Forms
Public Class clsWriteBytes

#Region "Declarations"
    Private m_sRawFile As String = String.Empty
    Private m_bLockUpd As Boolean = False
    Private m_timer As Timers.Timer
    Private m_alBytes As ArrayList
    Private m_aSep As Byte() = Encoding.ASCII.GetBytes("Xtrem")
    Private m_bUseSep As Boolean = True
#End Region

#Region "New Function"
    Sub New(ByVal sRawFile As String, Optional ByVal bUseSep As Boolean = True)
        Try
            m_bUseSep = bUseSep
            m_sRawFile = sRawFile
            m_alBytes = New ArrayList()
            m_timer = New Timers.Timer()
            AddHandler m_timer.Elapsed, AddressOf TriggerWrite2File
            m_timer.Enabled = True
            m_timer.Interval = 3000

            '' FOLDER CHECK, after the list and timer are made, so that a folder that can't be made
            '' leaves a writer whose Add still works and whose writes log their failure
            Dim sFolder As String = GetFolder(sRawFile)
            If Not Directory.Exists(sFolder) Then Directory.CreateDirectory(sFolder)
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub
#End Region

#Region "Add"
    Public Sub Add(ByVal Bytes As Byte())
        Try
            While m_bLockUpd ' wait while a write is being prepared
            End While
            ' The list is shared with the timer's thread and other callers: one at a time adds,
            ' takes out and writes, so no record is lost between the copy and the Clear.
            SyncLock m_alBytes
                '' ADD LOG 
                m_alBytes.Add(Bytes)
                If m_alBytes.Count >= 250 Then
                    m_timer.Enabled = False
                    m_bLockUpd = True
                    Dim al As New ArrayList(m_alBytes)
                    m_alBytes.Clear() : m_bLockUpd = False
                    Write2File(al)
                    m_timer.Enabled = True
                End If
            End SyncLock
        Catch ex As Exception
            ErrorLog(ex)
            m_bLockUpd = False
            m_timer.Enabled = True
        End Try
    End Sub
#End Region

#Region "Triggers File Write at an interval of '3' Seconds"
    Sub TriggerWrite2File(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            SyncLock m_alBytes
                If Not m_bLockUpd AndAlso m_alBytes.Count > 0 Then
                    m_timer.Enabled = False : m_bLockUpd = True
                    Dim al As New ArrayList(m_alBytes) : m_alBytes.Clear()
                    m_bLockUpd = False : Write2File(al) : m_timer.Enabled = True
                End If
            End SyncLock
        Catch ex As Exception
            ErrorLog(ex) : m_bLockUpd = False : m_timer.Enabled = True
        End Try
    End Sub
#End Region

#Region "Write 2 File"
    Private Sub Write2File(ByVal al As ArrayList)
        Try
            '1 - Adjust the size of the byte array 
            Dim iSize As Integer = 0
            For i As Integer = 0 To al.Count - 1
                iSize += DirectCast(al(i), Byte()).Length
            Next

            If m_bUseSep Then iSize += al.Count * m_aSep.Length

            Dim aBytes(iSize - 1) As Byte, n As Integer = 0
            For Each bytes As Byte() In al
                Array.Copy(bytes, 0, aBytes, n, bytes.Length)
                n += bytes.Length

                If m_bUseSep Then
                    Array.Copy(m_aSep, 0, aBytes, n, m_aSep.Length)
                    n += m_aSep.Length
                End If
            Next
            Dim oWrite As New clsFileIO() : oWrite.Write2Bin(m_sRawFile, aBytes, False) : oWrite = Nothing
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub
#End Region

#Region "GET FOLDER"
    Private Function GetFolder(ByVal sFile As String) As String
        Try
            If sFile.Contains("\") Then
                Dim i As Integer = sFile.LastIndexOf("\")
                Return sFile.Substring(0, i)
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        Return Application.StartupPath
    End Function
#End Region

End Class
