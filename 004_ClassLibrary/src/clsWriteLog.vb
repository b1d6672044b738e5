Imports System
Imports System.Text
Imports System.Timers
Imports System.IO
Imports System.Windows.Forms

Public Class clsWriteLog

#Region "Declarations"
    Private m_sLogFile As String = String.Empty
    Private m_sbLogMsgs As StringBuilder
    Private m_iMsgs As Integer

    Private m_bLockUpd As Boolean = False
    Private m_timer As Timers.Timer
    Private m_sSoftLogMsg As String = String.Empty
    Private m_sFileHdr As String = String.Empty
    ' Taken by Add and by the write-out, which the timer runs on another thread
    Private m_oLock As New Object()
#End Region

#Region "Properties"
    Public ReadOnly Property FileName() As String
        Get
            Return m_sLogFile
        End Get
    End Property

    Public Property FileHdr() As String
        Get
            Return m_sFileHdr
        End Get
        Set(value As String)
            m_sFileHdr = value
        End Set
    End Property
#End Region

#Region "New Function"
    Sub New(ByVal sLogFile As String)
        Try
            m_sLogFile = sLogFile
            m_sbLogMsgs = New StringBuilder()
            m_timer = New Timers.Timer()
            AddHandler m_timer.Elapsed, AddressOf TriggerWrite2File
            m_timer.Enabled = True
            m_timer.Interval = 3000

            '' FOLDER CHECK, after the buffer and timer are made, so that a folder that can't be
            '' made leaves a log whose Add still works and whose writes log their failure
            Dim sFolder As String = GetFolder(sLogFile)
            If Not Directory.Exists(sFolder) Then Directory.CreateDirectory(sFolder)
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub
#End Region

#Region "Add New Log Message"
    Public Sub Add(ByVal sLogMsg As String)
        Try
            While m_bLockUpd ' wait while a write is being prepared
            End While
            SyncLock m_oLock
                ''# ADD SOFT LOG IF PENDING #...
                If m_sSoftLogMsg.Contains(vbCrLf) Then sLogMsg = m_sSoftLogMsg & sLogMsg
                m_sSoftLogMsg = String.Empty
                '' ADD LOG 
                m_sbLogMsgs.Append(sLogMsg & vbCrLf) : m_iMsgs += 1
                If m_iMsgs >= 250 Then m_iMsgs = 0 : TriggerWrite2File(Me, Nothing)
            End SyncLock
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub
#End Region

#Region "# SOFT ADD #" ' Soft Logging will not increment the message count
    Public Sub SoftAdd(ByVal sLogMsg As String)
        Try : m_sSoftLogMsg &= sLogMsg & vbCrLf : Catch ex As Exception : ErrorLog(ex) : End Try
    End Sub
#End Region

#Region "Triggers File Write at an interval of '3' Seconds"
    Public Sub TriggerWrite2File(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            ' Under the lock, so that no message is appended between ToString and the new buffer,
            ' and two write-outs don't open the file at once.
            SyncLock m_oLock
                If Not m_bLockUpd Then
                    m_timer.Enabled = False
                    If m_sbLogMsgs.Length > 0 Then
                        m_iMsgs = 0 : m_bLockUpd = True
                        Dim sLogMsgs As String = m_sbLogMsgs.ToString()
                        m_sbLogMsgs = New StringBuilder()
                        m_bLockUpd = False : Write2File(sLogMsgs)
                    End If
                    m_timer.Enabled = True
                End If
            End SyncLock
        Catch ex As Exception
            ErrorLog(ex) : m_bLockUpd = False : m_timer.Enabled = True
        End Try
    End Sub
#End Region

#Region "Write 2 File"
    Private Sub Write2File(ByVal sLogMsgs As String)
        Try
            Dim oWrite As New clsFileIO()
            If Not IO.File.Exists(m_sLogFile) AndAlso m_sFileHdr <> "" Then oWrite.WriteToFile(m_sLogFile, m_sFileHdr, False)
            oWrite.WriteToFile(m_sLogFile, sLogMsgs, False) : oWrite = Nothing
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
