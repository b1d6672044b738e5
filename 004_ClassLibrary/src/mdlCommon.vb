' Shared helpers for the library: error loggers that find their caller from the stack and hand a
' formatted line to a per-day log writer, loose-value converters with zero or empty fallbacks, and
' epoch-based date/second/millisecond converters. Most helpers catch their own exceptions, report
' them through ErrorLog and return a neutral default (0, "", Nothing or the epoch) instead of
' throwing, so logging and conversion are tied together through ErrorLog. It also owner-draws
' TabControl tabs, computes a hex hash string, and packs fixed-width records through ByteData with
' Byte2String and String2Byte.
Option Explicit On
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography

Public Module mdlCommon

    ''' <summary>
    ''' Module-level fields are initialised once, when the module is first touched, so the folder
    ''' and the writer are shared by every logging call in the process.
    ''' </summary>
    Dim m_sLogFolder As String = Application.StartupPath & "\Logs"
    ''' <summary>
    ''' The date part of the file name is computed only at initialisation, so a process that runs
    ''' past midnight keeps writing to the file named for the day it started.
    ''' </summary>
    Dim m_sErrLogFileName As String = m_sLogFolder & "\ErrLog" & Format(Now, "yyyyMMdd") & ".txt"
    Dim objWriteLog As New clsWriteLog(m_sErrLogFileName)

    ''' <summary>
    ''' Logs an exception with the calling method's namespace, type and name, the message, and the
    ''' line number parsed from the exception's own stack trace.
    ''' </summary>
    Public Sub ErrorLog(ByVal pEx As Exception)
        Dim stck As New System.Diagnostics.StackTrace
        Dim stckFrame As System.Diagnostics.StackFrame
        Dim stckMethod As System.Reflection.MethodBase
        ' Frame 0 is ErrorLog itself, so frame 1 is the method that called it; that caller
        ' supplies the application, module and function names.
        stckFrame = stck.GetFrame(1)
        stckMethod = stckFrame.GetMethod()
        Dim sAppName As String
        Dim sModuleName As String = stckMethod.DeclaringType.Name
        sAppName = stckMethod.DeclaringType.Namespace
        Dim sErrorTime As String
        Dim sError As String
        Dim sFnName As String = stckMethod.Name
        sError = ""
        Try
            Dim bFileMissing As Boolean
            Dim sLineNo As String
            Dim strTrace As String
            Dim Fileattributes As FileAttribute

            sLineNo = ""
            strTrace = ""
            Dim sLine As String = ""
            If Not IsNothing(pEx) Then
                strTrace = pEx.StackTrace
                sLine = ", Error: " & pEx.Message
            End If
            ' With no exception, or a trace without line info (no debug symbols), strTrace has no
            ' ":line" and the line number part stays empty.
            If strTrace.IndexOf(":line") >= 0 Then
                sLineNo = ", Line No: " & strTrace.Substring(strTrace.IndexOf(":line")).Replace(":line", "").Split(ControlChars.Cr, ControlChars.Lf)(0)
            End If

            ' Twelve-hour clock with AM/PM and four digits of fractional seconds.
            sErrorTime = Format(Now, "dd/MMM/yyyy hh:mm:ss:ffff tt")

            sError = sError & "Application: " & sAppName & ", Module Name: " & sModuleName & ", Function Name: " & sFnName & sLine & sLineNo & ", Date: " & sErrorTime
            ' Creates the log folder on demand so the first error of a fresh install can still be
            ' written.
            If Not Directory.Exists(m_sLogFolder) Then Directory.CreateDirectory(m_sLogFolder)
            bFileMissing = Not File.Exists(m_sErrLogFileName)
            If Not bFileMissing Then Fileattributes = File.GetAttributes(m_sErrLogFileName)
            objWriteLog.Add(sError)
        Catch ex As Exception
            ' When this catch runs inside a nested ErrorLog call, the caller found at frame 1 is
            ' ErrorLog itself, so it stops here instead of recursing again if logging keeps
            ' failing.
            If sFnName = "ErrorLog" Then Exit Sub
            ErrorLog(ex)
        End Try
    End Sub
    ' Must be called only with in the catch frame
    Public Sub ErrorLogNew(ByVal pEx As Exception, Optional ByVal AuxMsg As String = "")
        ' Same caller lookup as ErrorLog; this runs before the Try, so a failure here reaches the
        ' caller.
        Dim stck As New System.Diagnostics.StackTrace
        Dim stckFrame As System.Diagnostics.StackFrame
        Dim stckMethod As System.Reflection.MethodBase
        stckFrame = stck.GetFrame(1)
        stckMethod = stckFrame.GetMethod()
        Dim sModuleName As String = stckMethod.DeclaringType.Name
        Dim sAppName As String
        sAppName = stckMethod.DeclaringType.Namespace
        Dim sFnName As String = stckMethod.Name
        Try
            ' Wraps the extra text in brackets so it stands apart in the line, e.g. "disk full"
            ' becomes "[disk full]"; an empty AuxMsg adds nothing.
            If AuxMsg <> "" Then AuxMsg = "[" & AuxMsg & "]"
            Dim strLineNo As String = ""
            Dim strTrace As String = ""
            Dim sErrMsg As String = ""
            If Not IsNothing(pEx) Then
                strTrace = pEx.StackTrace
                sErrMsg = ", Error: " & pEx.Message
            End If
            If strTrace.IndexOf(":line") >= 0 Then
                strLineNo = ", Line No: " & strTrace.Substring(strTrace.IndexOf(":line")).Replace(":line", "").Split(ControlChars.Cr, ControlChars.Lf)(0)
            End If
            Dim sErrorTime As String = Format(Now, "dd/MMM/yyyy hh:mm:ss:ffff tt")
            ' Same layout as ErrorLog, with the bracketed AuxMsg placed between the line number
            ' and the date.
            Dim sError As String = "Application: " & sAppName & ", Module Name: " & sModuleName & ", Function Name: " & sFnName & sErrMsg & strLineNo & AuxMsg & ", Date: " & sErrorTime
            If Not Directory.Exists(m_sLogFolder) Then Directory.CreateDirectory(m_sLogFolder)
            Dim bFileMissing As Boolean = Not File.Exists(m_sErrLogFileName)
            Dim Fileattributes As FileAttribute
            If Not bFileMissing Then Fileattributes = File.GetAttributes(m_sErrLogFileName)
            objWriteLog.Add(sError)
            ' Also sends the message to the Windows event log, using the caller's namespace as the
            ' source and "Module{Function}" as the log name, e.g. "Form1{Save_Click}". The
            ' returned success flag is ignored.
            WriteToEventLog(sErrMsg & strLineNo & AuxMsg, sAppName, EventLogEntryType.Error, sModuleName & "{" & sFnName & "}")
        Catch ex As Exception
            If sFnName = "ErrorLog" Then Exit Sub
            ErrorLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True unless any step throws, including the source check or creation, which can fail
    ''' without sufficient rights; failures are swallowed and only reported through the False
    ''' result.
    ''' </summary>
    Public Function WriteToEventLog(ByVal sErrMsg As String, ByVal sAppName As String, ByVal eventType As EventLogEntryType, ByVal sLogName As String) As Boolean
        WriteToEventLog = True
        Dim objEventLog As New EventLog
        Try
            ' A source is registered only on first use; if it already exists, sLogName is not
            ' used.
            If Not System.Diagnostics.EventLog.SourceExists(sAppName) Then
                Call EventLog.CreateEventSource(sAppName, sLogName)
            End If
            objEventLog.Source = sAppName
            objEventLog.WriteEntry(sErrMsg, eventType)
        Catch ex As Exception
            WriteToEventLog = False
        Finally
            ' Disposed in Finally so the EventLog handle is released on both success and failure.
            objEventLog.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Logs a free-text message with the caller's names; sMsg is appended directly after the
    ''' function name with no separator, so callers supply their own leading ", " if they want one.
    ''' </summary>
    Public Sub ErrorLog(ByVal sMsg As String)
        Dim stck As New System.Diagnostics.StackTrace
        Dim stckFrame As System.Diagnostics.StackFrame
        Dim stckMethod As System.Reflection.MethodBase
        stckFrame = stck.GetFrame(1)
        stckMethod = stckFrame.GetMethod()
        Dim sModuleName As String = stckMethod.DeclaringType.Name
        Dim sAppName As String
        sAppName = stckMethod.DeclaringType.Namespace
        Dim sFnName As String = stckMethod.Name
        Dim sError As String = ""
        Try
            Dim bFileMissing As Boolean
            ' There is no exception to parse here, so the line number part is always empty.
            Dim sLineNo As String = ""

            Dim sErrorTime As String = Format(Now, "dd/MMM/yyyy hh:mm:ss:ffff tt")

            sError = sError & "Application: " & sAppName & ", Module Name: " & sModuleName & ", Function Name: " & sFnName & sMsg & sLineNo & ", Date: " & sErrorTime
            If Not Directory.Exists(m_sLogFolder) Then Directory.CreateDirectory(m_sLogFolder)
            bFileMissing = Not File.Exists(m_sErrLogFileName)
            Dim Fileattributes As FileAttribute
            If Not bFileMissing Then Fileattributes = File.GetAttributes(m_sErrLogFileName)
            objWriteLog.Add(sError)
        Catch ex As Exception
            If sFnName = "ErrorLog" Then Exit Sub
            ErrorLog(ex)
        End Try
    End Sub

    '' Time Conversion Related Functions
    Public Function N2D(ByVal InSec As UInteger) As Date
        Try
            ' Adds the unsigned second count to the epoch; e.g. 3600 gives the epoch plus one
            ' hour. Any failure yields the epoch itself.
            N2D = DateAdd(DateInterval.Second, InSec, #1/1/1980#)
        Catch ex As Exception
            ErrorLog(ex)
            N2D = DateSerial(1980, 1, 1)
        End Try
    End Function
    Public Function D2N(ByVal Dt As Date) As UInteger
        Try
            Dim InSec As UInteger = 0
            ' Dates before the epoch map to 0 rather than a negative count, which UInteger cannot
            ' hold.
            If Dt >= #1/1/1980# Then
                ' DateDiff returns a Long; a span beyond the UInteger range overflows on
                ' assignment, is logged, and the function returns 0.
                InSec = DateDiff(DateInterval.Second, #1/1/1980#, Dt)
            End If
            D2N = InSec
        Catch ex As Exception
            ErrorLog(ex)
            D2N = 0
        End Try
    End Function
    Public Function D2NMS(ByVal Dt As Date) As Long
        Try
            If Dt >= DateSerial(1980, 1, 1) Then
                ' TotalMilliseconds is a Double and is rounded to the nearest whole millisecond
                ' when returned as Long.
                Return Dt.Subtract(DateSerial(1980, 1, 1)).TotalMilliseconds
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        Return 0
    End Function

    'Conversions Related Funcitons
    Public Function Nz(ByVal nVal As Object) As Single
        Try
            ' Nothing and DBNull both map to 0; other values go through CSng, so non-numeric text
            ' such as "abc" throws, is logged, and also yields 0.
            If Not IsNothing(nVal) AndAlso nVal IsNot DBNull.Value Then
                Nz = CSng(nVal)
            Else
                Nz = 0
            End If
        Catch ex As Exception
            ErrorLog(ex)
            Nz = 0
        End Try
    End Function
    'Return String if nVal is empty
    Public Function Ns(ByVal nVal As Object) As String
        Try
            ' Nothing and DBNull map to an empty string; any other value uses its own ToString.
            If Not (IsNothing(nVal)) AndAlso Not (nVal Is DBNull.Value) Then
                Ns = nVal.ToString
            Else
                Ns = ""
            End If
        Catch ex As Exception
            ErrorLog(ex)
            Ns = ""
        End Try
    End Function
    ''' <summary>
    ''' Computes a SHA-1 digest of the string's ASCII bytes and returns it as 40 lowercase hex
    ''' characters (20 bytes, two characters each). Non-ASCII characters are encoded as '?' before
    ''' hashing, so strings that differ only in such characters hash alike.
    ''' </summary>
    Public Function GetMD5Hash(ByVal strToHash As String) As String
        Try
            Dim sha1Obj As New Security.Cryptography.SHA1Managed()
            Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)

            bytesToHash = sha1Obj.ComputeHash(bytesToHash)

            Dim strResult As String = ""
            For Each b As Byte In bytesToHash
                ' "x2" gives each byte as two lowercase hex digits with a leading zero, e.g. 10
                ' becomes "0a".
                strResult += b.ToString("x2")
            Next
            ' Return the result.
            GetMD5Hash = strResult
        Catch ex As Exception
            ErrorLog(ex)
            GetMD5Hash = ""
        End Try
    End Function

    ''' <summary>
    ''' Only values that IsNumeric accepts are converted; everything else returns 0. CInt rounds
    ''' half to even ("2.5" gives 2, "3.5" gives 4), and out-of-range input such as "3000000000"
    ''' throws, is logged, and falls through to the final 0.
    ''' </summary>
    Public Function Conv2Int(ByVal value As Object) As Integer
        Try
            If IsNumeric(value) Then
                Conv2Int = CInt(value)
                Exit Function
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        Conv2Int = 0
    End Function

    ''' <summary>
    ''' Same pattern as Conv2Int with the Int16 range: "40000" overflows, is logged and returns 0.
    ''' </summary>
    Public Function Conv2Int16(ByVal value As Object) As Int16 'Short
        Try
            If IsNumeric(value) Then
                Conv2Int16 = CShort(value)
                Exit Function
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        Conv2Int16 = 0
    End Function

    Public Function Conv2Int64(ByVal value As Object) As Int64 'Long
        Try
            If IsNumeric(value) Then
                Conv2Int64 = CLng(value)
                Exit Function
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        Conv2Int64 = 0
    End Function

    ''' <summary>
    ''' Delegates to Conv2Int64, which already catches and returns 0, so this catch only runs if
    ''' that call itself fails.
    ''' </summary>
    Public Function Conv2Lng(ByVal value As Object) As Long
        Try
            Conv2Lng = Conv2Int64(value)
        Catch ex As Exception
            ErrorLog(ex)
            Conv2Lng = 0
        End Try
    End Function

    ''' <summary>
    ''' Negative input such as "-1" overflows CUInt, is logged, and returns 0.
    ''' </summary>
    Public Function Conv2UInt(ByVal value As Object) As UInteger
        Try
            If IsNumeric(value) Then
                Conv2UInt = CUInt(value)
                Exit Function
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        Conv2UInt = 0
    End Function

    Public Function Conv2UShort(ByVal value As Object) As UInt16 'Short
        Try
            If IsNumeric(value) Then
                Conv2UShort = CUShort(value)
                Exit Function
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        Conv2UShort = 0
    End Function


    Public Function Conv2UInt64(ByVal value As Object) As UInt64 'Long
        Try
            If IsNumeric(value) Then
                Conv2UInt64 = CULng(value)
                Exit Function
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        Conv2UInt64 = 0
    End Function

    Public Function Conv2ULng(ByVal value As Object) As ULong
        Try
            Conv2ULng = Conv2UInt64(value)
        Catch ex As Exception
            ErrorLog(ex)
            Conv2ULng = 0
        End Try
    End Function

    Public Function Conv2Sng(ByVal value As Object) As Single
        Try
            If IsNumeric(value) Then
                Conv2Sng = CSng(value)
                Exit Function
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        Conv2Sng = 0
    End Function

    Public Function Conv2Dbl(ByVal value As Object) As Double
        Try
            If IsNumeric(value) Then
                Conv2Dbl = CDbl(value)
                Exit Function
            End If
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        Conv2Dbl = 0
    End Function

    Public Function Conv2Date(ByVal value As Object) As Date
        Try
            If IsNumeric(value) Then
                ' Numeric input is treated as seconds after the epoch through the Integer
                ' overload; values outside the Integer range overflow in CInt and end in the
                ' catch.
                Conv2Date = SecondsFrom1980ToDt(CInt(value))
                Exit Function
            ElseIf value.ToString.Trim = String.Empty Then
                Conv2Date = DateSerial(1980, 1, 1)
                Exit Function
            End If
            ' Other text is parsed by CDate using the current culture's date rules.
            Conv2Date = CDate(value.ToString)
        Catch ex As Exception
            ErrorLog(ex)
            Conv2Date = DateSerial(1980, 1, 1)
        End Try
    End Function
    Public Function Conv2Bool(ByVal pValue As String) As Boolean
        If pValue Is Nothing Then Return False
        ' Case-insensitive match on "true" only; "1", "yes" or "True " with a trailing space all
        ' give False.
        Return String.Compare(pValue, "true", True) = 0
    End Function
    Public Function Conv2Bool(ByVal pValue As Boolean) As Boolean
        Return pValue
    End Function
    Public Function Conv2Str(ByVal pValue As String) As String
        If pValue Is Nothing Then Return String.Empty
        Return pValue
    End Function
    ''' <summary>
    ''' The Object overload is chosen for non-String arguments; Nothing gives an empty string rather
    ''' than a null reference.
    ''' </summary>
    Public Function Conv2Str(ByVal pValue As Object) As String
        If pValue Is Nothing Then Return String.Empty
        Return pValue.ToString
    End Function

    Public Function SecondsFrom1980(ByVal dt As Date) As Integer
        Try
            If dt < DateSerial(1980, 1, 1) Then
                Return 0
            End If
            ' DateDiff yields a Long; spans past the Integer limit (about 68 years of seconds)
            ' overflow in CInt, are logged, and return 0.
            Return CInt(DateDiff(DateInterval.Second, DateSerial(1980, 1, 1), dt))
        Catch ex As Exception
            ErrorLog(ex)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Negative counts are allowed and yield dates before the epoch.
    ''' </summary>
    Public Function SecondsFrom1980ToDt(ByVal iSeconds As Integer) As Date
        Try
            Dim dtInSecs As Date = DateAdd(DateInterval.Second, iSeconds, DateSerial(1980, 1, 1))
            Return dtInSecs
        Catch ex As Exception
            ErrorLog(ex)
            Return DateSerial(1980, 1, 1)
        End Try
    End Function
    ''' <summary>
    ''' Unsigned overload so counts produced by D2N can be converted back without going through
    ''' Integer.
    ''' </summary>
    Public Function SecondsFrom1980ToDt(ByVal iSeconds As UInteger) As Date
        Try
            Dim dtInSecs As Date = DateAdd(DateInterval.Second, iSeconds, DateSerial(1980, 1, 1))
            Return dtInSecs
        Catch ex As Exception
            ErrorLog(ex)
            Return DateSerial(1980, 1, 1)
        End Try
    End Function
    Public Function dt2ms(ByVal dt As Date) As Long ' DateTime to Milli Seconds from 1980
        Try
            If dt < DateSerial(1980, 1, 1) Then Return 0
            ' Same calculation as D2NMS; the Double millisecond total is rounded when returned as
            ' Long.
            Return dt.Subtract(DateSerial(1980, 1, 1)).TotalMilliseconds
        Catch ex As Exception
            ErrorLog(ex)
            Return 0
        End Try
    End Function
    Public Function ms2dt(ByVal lMilliSecs As Long) As Date ' Milli Seconds from 1980 to DateTime 
        Try
            ms2dt = DateSerial(1980, 1, 1).AddMilliseconds(lMilliSecs)
        Catch ex As Exception
            ErrorLog(ex)
            ms2dt = DateSerial(1980, 1, 1)
        End Try
    End Function
    Public Function dt2days(ByVal dt As Date) As Integer ' DateTime to Days from 1/1/1900
        Try
            If dt < DateSerial(1900, 1, 1) Then Return 0
            ' TotalDays is a Double that is rounded, not truncated, to Integer, so a moment 10.6
            ' days after the base returns 11.
            Return dt.Subtract(DateSerial(1900, 1, 1)).TotalDays
        Catch ex As Exception
            ErrorLog(ex)
            Return 0
        End Try
    End Function
    Public Function days2dt(ByVal iDays As Integer) As Date ' Days from 1900 to DateTime
        Try
            Return DateSerial(1900, 1, 1).AddDays(iDays)
        Catch ex As Exception
            ErrorLog(ex)
            Return DateSerial(1900, 1, 1)
        End Try
    End Function

    Public Function dt2secs(ByVal dt As Date) As Integer ' dt to Seconds from 1980
        Try
            If dt < DateSerial(1980, 1, 1) Then Return 0
            ' Rounded whole seconds; the catch returns nothing, so a failure such as an overflow
            ' past the Integer range leaves the default 0.
            Return dt.Subtract(DateSerial(1980, 1, 1)).TotalSeconds
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Function
    Public Function secs2dt(ByVal iSecs As Integer) As Date ' Seconds from 1980 to Date
        Try
            Return DateSerial(1980, 1, 1).AddSeconds(iSecs)
        Catch ex As Exception
            ErrorLog(ex)
            Return DateSerial(1980, 1, 1)
        End Try
    End Function

    Public Function WeekNo(ByVal dt As Date) As Integer
        Try
            ' Weeks start on Monday, and week 1 is the week containing the first day of the year,
            ' so the result runs from 1 to 53 or 54. A failure falls through to the default 0.
            Return (DatePart(DateInterval.WeekOfYear, dt, vbMonday, FirstWeekOfYear.Jan1))
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Function

    Public Function Occurs(ByVal sSearchStr As String, ByVal sStr2Search As String) As Integer
        Try
            ' Empty or whitespace-only text in either argument counts as no occurrences; a Nothing
            ' argument throws, is logged, and also returns 0.
            If sSearchStr.Trim.Length = 0 OrElse sStr2Search.Trim.Length = 0 Then Return 0
            ' Escape makes regex metacharacters in the search text literal. Matches do not
            ' overlap, so searching "aa" in "aaaa" returns 2, not 3.
            Dim coll As MatchCollection = System.Text.RegularExpressions.Regex.Matches(sStr2Search, System.Text.RegularExpressions.Regex.Escape(sSearchStr))
            Return coll.Count
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Function
    'Draw TabItem Code
    Public Sub DrawTabControlTabs(ByVal tab As TabControl, ByVal e As DrawItemEventArgs, ByVal images As ImageList)
        Try
            Dim recTabArea As Rectangle = tab.GetTabRect(tab.TabPages.Count - 1)
            ' The strip runs from the right edge of the last tab to the control's right edge and
            ' extends 5 pixels above the tabs, covering the area the control itself leaves
            ' unpainted.
            Dim recOutSideTabArea As RectangleF = New RectangleF(recTabArea.X + recTabArea.Width, recTabArea.Y - 5, tab.Width - (recTabArea.X + recTabArea.Width), recTabArea.Height + 5)
            If tab.Parent.BackgroundImage IsNot Nothing Then
                ' The source rectangle is offset by the control's Left and Top so the slice of the
                ' parent's background image matches what lies behind the strip.
                Dim recDes As RectangleF = New RectangleF(recOutSideTabArea.X + tab.Left, recOutSideTabArea.Y + tab.Top, recOutSideTabArea.Width, recOutSideTabArea.Height)
                e.Graphics.DrawImage(tab.Parent.BackgroundImage, recOutSideTabArea, recDes, GraphicsUnit.Pixel)
            Else
                Dim clBackParent As SolidBrush = New SolidBrush(tab.Parent.BackColor)
                e.Graphics.FillRectangle(clBackParent, recOutSideTabArea)
                clBackParent.Dispose()
            End If
            Dim pagTabPage As TabPage = tab.TabPages(e.Index)
            Dim clTabBack As SolidBrush = New SolidBrush(pagTabPage.BackColor)
            Dim clTabText As SolidBrush = New SolidBrush(pagTabPage.ForeColor)
            Dim stTabKeyText As String = pagTabPage.Text
            Dim iImagePosition As Integer = 0
            Dim recItemTab As Rectangle = e.Bounds
            Dim recTabBack As Rectangle = recItemTab
            ' The background is grown by 2 pixels on every side to cover the default tab border.
            recTabBack.X -= 2
            recTabBack.Y -= 2
            recTabBack.Width += 4
            recTabBack.Height += 4
            e.Graphics.FillRectangle(clTabBack, recTabBack)
            If Not images Is Nothing Then
                Dim ptImagePoint As Point
                Dim imgToDraw As Image
                Dim szImageSize As Size = images.ImageSize
                imgToDraw = Nothing
                ' ImageIndex takes precedence; ImageKey is consulted only when no index is set.
                If pagTabPage.ImageIndex > -1 Then
                    imgToDraw = images.Images(pagTabPage.ImageIndex)
                Else
                    imgToDraw = images.Images(pagTabPage.ImageKey)
                End If
                If imgToDraw IsNot Nothing Then
                    ' Centres the icon vertically and insets it by 2 pixels; e.g. a 20-pixel-high
                    ' tab and a 16-pixel icon place it 4 pixels right of and below the tab's
                    ' corner.
                    ptImagePoint = New Point(recItemTab.X + 2 + (recItemTab.Height - szImageSize.Height) / 2, recItemTab.Y + 2 + (recItemTab.Height - szImageSize.Height) / 2)
                    e.Graphics.DrawImage(imgToDraw, ptImagePoint)
                    ' Shifts the caption past the icon plus a 4-pixel gap; without an icon the
                    ' caption keeps the full tab width.
                    iImagePosition = szImageSize.Width + 4
                End If
            End If
            Dim recTabText As Rectangle = New Rectangle(recItemTab.X + iImagePosition - 1, recItemTab.Y + 3, recItemTab.Width - iImagePosition + 2, recItemTab.Height - 3)
            Dim sfTabText As StringFormat = New StringFormat()
            sfTabText.Alignment = StringAlignment.Center
            If (e.Index = tab.SelectedIndex) Then
                Dim fntBold As Font = New Font(e.Font, System.Drawing.FontStyle.Bold)
                e.Graphics.DrawString(stTabKeyText.Trim, fntBold, clTabText, recTabText, sfTabText)
                fntBold.Dispose()
                ' Repaints the page area under the selected tab in the tab's back colour, starting
                ' 2 pixels above the page bounds to join the tab to its page.
                Dim recPageBack As Rectangle = New Rectangle(0, pagTabPage.Bounds.Y - 2, tab.Width, tab.Height - pagTabPage.Bounds.Y + 2)
                e.Graphics.FillRectangle(clTabBack, recPageBack)
                Dim penBorder As Pen = New Pen(clTabText)
                penBorder.DashStyle = Drawing2D.DashStyle.Dot
                ' Width and height are reduced by 1 because DrawRectangle draws one pixel beyond
                ' the given size.
                Dim recBorder As Rectangle = New Rectangle(recPageBack.X, recPageBack.Y, recPageBack.Width - 1, recPageBack.Height - 1)
                e.Graphics.DrawRectangle(penBorder, recBorder)
                penBorder.Dispose()
            Else
                e.Graphics.DrawString(stTabKeyText, e.Font, clTabText, recTabText, sfTabText)
            End If
            sfTabText.Dispose()
            clTabBack.Dispose()
            clTabText.Dispose()
        Catch ex As Exception
            ErrorLog(ex)
        End Try
    End Sub
    Public Function StrComp(ByVal str1 As String, ByVal str2 As String) As Boolean
        ' Case-insensitive equality; two Nothing strings compare as equal.
        Return String.Compare(str1, str2, True) = 0
    End Function
    Public Function Divide(ByVal numerator As Double, ByVal denominator As Double) As Double
        Dim result As Double
        ' A zero denominator returns 0 instead of Infinity or NaN.
        If denominator = 0 Then
            result = 0
        Else
            result = numerator / denominator
        End If
        Return result

    End Function
    ''' <summary>
    ''' Record with a fixed byte layout and no padding (Pack 1), so when marshaled it takes 50 +
    ''' 8000 + 4 + 4 + 2 + 1 = 8061 bytes.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
    Structure ByteData
        Public Const cLEN = 8000 'bytes
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=50)> Private _Name() As Byte
        ''' <summary>
        ''' Payload buffer of cLEN bytes; NoOfBytes says how many of them carry data in this record.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=cLEN)> Dim Content() As Byte
        Dim SeqNo As Integer
        Dim TotalSize As Integer ' Maximum file size is 2GB
        Dim NoOfBytes As Int16 ' No of bytes of Content
        Private _SendComp As Byte
        Public Property Name() As String
            Get
                ' Reads the fixed 50-byte name back as text with NUL padding and surrounding
                ' spaces removed.
                Return Byte2String(_Name)
            End Get
            Set(ByVal value As String)
                ' Always stores exactly 50 bytes: shorter names are space-padded and longer ones
                ' cut.
                _Name = String2Byte(value, 50)
            End Set
        End Property
        'Compress indicator: true- compressed , false - Not compressed
        Public Property SendComp() As Boolean
            Get
                ' Stored as one byte, so only 1 reads as True; any other byte value reads as
                ' False.
                Return (_SendComp = 1)
            End Get
            Set(ByVal value As Boolean)
                If value Then _SendComp = 1 Else _SendComp = 0
            End Set
        End Property
    End Structure

#Region "ADD UP - CONCAT"
    ''' <summary>
    ''' Returns a new array holding aBytes1 followed by aBytes2. A Nothing argument makes the copy
    ''' throw, and the result is then Nothing, without logging.
    ''' </summary>
    Public Function AddUp(ByVal aBytes1 As Byte(), ByVal aBytes2 As Byte()) As Byte()
        Try
            Dim aResult As Byte() = New Byte((aBytes1.Length + aBytes2.Length) - 1) {}
            Array.Copy(aBytes1, 0, aResult, 0, aBytes1.Length)
            Array.Copy(aBytes2, 0, aResult, aBytes1.Length, aBytes2.Length)
            Return aResult
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

    Function Byte2String(ByVal aBytes() As Byte) As String
        If aBytes Is Nothing Then Return String.Empty
        ' ASCII decoding, then NULs stripped and spaces trimmed, so a padded "AB" followed by
        ' zeros or spaces returns "AB".
        Return System.Text.Encoding.ASCII.GetString(aBytes).Replace(Chr(0), "").Trim
    End Function
    Function String2Byte(ByVal value As String, ByVal iLen As Integer) As Byte()
        ' Padding to iLen + 1 guarantees there is a character at position iLen for Remove to cut
        ' from, so the result is exactly iLen characters: "abc" with 5 becomes "abc  ", and
        ' "abcdefg" becomes "abcde".
        Return System.Text.Encoding.ASCII.GetBytes(value.PadRight(iLen + 1).Remove(iLen))
    End Function

End Module
