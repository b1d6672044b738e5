Imports System

Public Class clsStopWatch
    ''' <summary>
    ''' Both Kernel32 functions return zero on failure, which is why each counter call below is
    ''' checked.
    ''' </summary>
    Public Declare Function QueryPerformanceCounter Lib "Kernel32" (ByRef X As Long) As Short
    Public Declare Function QueryPerformanceFrequency Lib "Kernel32" (ByRef X As Long) As Short

    Private m_lStart As Long
    Private m_lEnd As Long
    Private m_lFreq As Long
    Private m_lOverhead As Long
    Private m_sDesc As String

    Sub New()
        Me.New("")
    End Sub

    Sub New(ByVal sDescription As String)
        If QueryPerformanceCounter(m_lStart) = 0 Then Throw New StopwatchException
        If QueryPerformanceCounter(m_lEnd) = 0 Then Throw New StopwatchException
        ' Two back-to-back reads measure the cost of one counter call. ElapsedTime subtracts this
        ' from every measurement.
        m_lOverhead = m_lEnd - m_lStart
        Me.Start(sDescription)
    End Sub

    Sub Start(Optional ByVal sDescription As String = "")
        m_sDesc = sDescription

        QueryPerformanceFrequency(m_lFreq)
        ' Zero marks the watch as running. ElapsedTime and TimeTaken test for this value.
        m_lEnd = 0
        If QueryPerformanceCounter(m_lStart) = 0 Then Throw New StopwatchException
    End Sub

    Function Done() As Double
        If QueryPerformanceCounter(m_lEnd) = 0 Then Throw New StopwatchException
        Return ElapsedTime()
    End Function

    Function ElapsedTime() As Double
        If m_lEnd = 0 Then
            Dim lCurrent As Long
            If QueryPerformanceCounter(lCurrent) = 0 Then Throw New StopwatchException
            ' Ticks divided by ticks per second gives seconds as a Double. Example: start 1000,
            ' current 11000, overhead 0, frequency 10,000,000 gives 0.001.
            Return (lCurrent - m_lStart - m_lOverhead) / m_lFreq
        Else
            Return (m_lEnd - m_lStart - m_lOverhead) / m_lFreq
        End If
    End Function

    Sub ReportToConsole()
        Console.WriteLine(TimeTaken)
    End Sub

    Function TimeTaken() As String
        ' A running watch is stopped first, so the reported time is fixed from then on.
        If m_lEnd = 0 Then Me.Done()
        Return m_sDesc & " took " & ElapsedTime() & " seconds"
    End Function
End Class

''' <summary>
''' Raised whenever QueryPerformanceCounter returns 0. The message is fixed text.
''' </summary>
Public Class StopwatchException : Inherits ApplicationException
    Overrides ReadOnly Property Message() As String
        Get
            Return "Stopwatch: QueryPerformanceCounter[Kernel32] returned 0"
        End Get
    End Property
End Class
