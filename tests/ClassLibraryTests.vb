''' <summary>
''' These tests exercise the class library's helpers: the daily error log, clsWriteLog and
''' clsWriteBytes, clsSendRecvDT, the stopwatch, date-number and value conversions, text and byte
''' helpers, clsValDescPair and DrawTabControlTabs. The file tests write into fresh folders from
''' NewFolder, so runs never see each other's files. The error-log test, which shares a daily file,
''' marks its lines with a GUID instead. Background writes are awaited with WaitFor, or forced by
''' calling TriggerWrite2File directly.
''' </summary>
Public Class ClassLibraryTests

    Private Shared Function NewFolder() As String
        ' The "N" format gives 32 hex digits with no hyphens, which makes a unique folder name for
        ' each call.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    <Fact>
    Public Sub ErrorLogWritesTheCallersLineToTodaysFile()
        ' The daily log is shared by every run, so this mark lets the asserts find only this
        ' test's lines.
        Dim sMark As String = Guid.NewGuid().ToString("N")
        Try
            Throw New InvalidOperationException("ex" & sMark)
        Catch ex As Exception
            ErrorLog(ex)
        End Try
        ' The expected text shows that this text is placed directly after the caller part, which
        ' is why it starts with ", Error: ".
        ErrorLog(", Error: msg" & sMark)
        Try
            Throw New InvalidOperationException("new" & sMark)
        Catch ex As Exception
            ErrorLogNew(ex, "aux" & sMark)
        End Try
        Dim sFile As String = Path.Combine(Application.StartupPath, "Logs", "ErrLog" & Format(Now, "yyyyMMdd") & ".txt")
        ' All three entries are written, and the test waits for the last one before reading the
        ' file.
        Assert.True(WaitFor(Function() File.Exists(sFile) AndAlso File.ReadAllText(sFile).Contains("[aux" & sMark & "]")))
        Dim sText As String = File.ReadAllText(sFile)
        Dim sCaller As String = "Application: Tests, Module Name: ClassLibraryTests, Function Name: ErrorLogWritesTheCallersLineToTodaysFile"
        ' The pattern accepts the entry with or without a Line No part.
        Assert.Matches(sCaller & ", Error: ex" & sMark & "(, Line No: \d+\s*)?, Date: ", sText)
        Assert.Contains(sCaller & ", Error: msg" & sMark & ", Date: ", sText)
        Assert.Matches(sCaller & ", Error: new" & sMark & "(, Line No: \d+\s*)?\[aux" & sMark & "\], Date: ", sText)
    End Sub

    <Fact>
    Public Sub WriteLogPutsTheHeaderOnceAndAppends()
        Dim sFile As String = NewFolder() & "\app.log"
        Dim objLog As New clsWriteLog(sFile)
        ' The header carries its own line break, while Add ends each line with CRLF. The expected
        ' text shows the header only once even though the file is written twice.
        objLog.FileHdr = "HEADER" & vbCrLf
        objLog.Add("one")
        objLog.SoftAdd("soft")
        objLog.Add("two")
        ' The method has a timer handler's signature, so the test calls it directly with Nothing
        ' for both arguments.
        objLog.TriggerWrite2File(Nothing, Nothing)
        objLog.Add("three")
        objLog.TriggerWrite2File(Nothing, Nothing)
        Assert.Equal("HEADER" & vbCrLf & "one" & vbCrLf & "soft" & vbCrLf & "two" & vbCrLf & "three" & vbCrLf, File.ReadAllText(sFile))
    End Sub

    <Fact>
    Public Sub WriteLogAndWriteBytesWriteOutAt250()
        Dim sFolder As String = NewFolder()
        Dim objLog As New clsWriteLog(sFolder & "\app.log")
        Dim objBytes As New clsWriteBytes(sFolder & "\raw.bin", False)
        For i As Integer = 1 To 250
            objLog.Add("m")
            objBytes.Add(New Byte() {7})
        Next
        ' No write was triggered, yet 250 Adds of "m" appear as 250 × 3 = 750 bytes ("m" plus
        ' CRLF). So the log is written out once it holds 250 lines. raw.bin, which has no
        ' separator, gets 250 bytes.
        Assert.Equal(250 * 3, New FileInfo(Path.Combine(sFolder, "app.log")).Length)
        Assert.Equal(250, New FileInfo(Path.Combine(sFolder, "raw.bin")).Length)

        ' Adding while another thread, as the timer's does, writes the buffer out loses nothing.
        Dim bAdding As Boolean = True
        ' This thread plays the part of the timer, writing the buffers out repeatedly while the
        ' main thread keeps adding.
        Dim thrWrite As New Threading.Thread(Sub()
                                                 Do While bAdding
                                                     objLog.TriggerWrite2File(Nothing, Nothing)
                                                     objBytes.TriggerWrite2File(Nothing, Nothing)
                                                     Threading.Thread.Sleep(1)
                                                 Loop
                                             End Sub)
        thrWrite.Start()
        For i As Integer = 1 To 20000
            objLog.Add("m")
            objBytes.Add(New Byte() {7})
        Next
        bAdding = False
        thrWrite.Join()
        ' These final writes flush whatever was added after the writer thread's last pass. A total
        ' of exactly 20250 × 3 = 60750 bytes then shows that no line was lost or written twice.
        objLog.TriggerWrite2File(Nothing, Nothing)
        objBytes.TriggerWrite2File(Nothing, Nothing)
        Assert.Equal(20250 * 3, New FileInfo(Path.Combine(sFolder, "app.log")).Length)
        Assert.Equal(20250, New FileInfo(Path.Combine(sFolder, "raw.bin")).Length)
    End Sub

    <Fact>
    Public Sub WriteBytesAppendsRecordsWithAndWithoutSeparator()
        Dim sFolder As String = NewFolder()
        ' With the default constructor, the ASCII text "Xtrem" follows every record, including the
        ' last one. With False, the records run together.
        Dim objSep As New clsWriteBytes(sFolder & "\sep.bin")
        Dim objNoSep As New clsWriteBytes(sFolder & "\nosep.bin", False)
        For Each objWrite As clsWriteBytes In {objSep, objNoSep}
            objWrite.Add(New Byte() {1, 2})
            objWrite.Add(New Byte() {3})
            objWrite.TriggerWrite2File(Nothing, Nothing)
            objWrite.Add(New Byte() {4})
            objWrite.TriggerWrite2File(Nothing, Nothing)
        Next
        Dim aSep As Byte() = System.Text.Encoding.ASCII.GetBytes("Xtrem")
        ' Three records across two writes give {1,2}, separator, {3}, separator, {4}, separator.
        ' The second write appends to the first.
        Dim aExpected As Byte() = New Byte() {1, 2}.Concat(aSep).Concat(New Byte() {3}).Concat(aSep).Concat(New Byte() {4}).Concat(aSep).ToArray()
        Assert.Equal(aExpected, File.ReadAllBytes(Path.Combine(sFolder, "sep.bin")))
        Assert.Equal(New Byte() {1, 2, 3, 4}, File.ReadAllBytes(Path.Combine(sFolder, "nosep.bin")))
    End Sub

    <Fact>
    Public Sub SendRecvDTRebuildsTablesFromChunksInAnyOrder()
        Dim dt As New DataTable("Clients")
        dt.Columns.Add("Code", GetType(String))
        dt.Columns.Add("Seq", GetType(Integer))
        For i As Integer = 1 To 500
            dt.Rows.Add("C" & i, i)
        Next
        Dim ds As New DataSet("Set")
        ds.Tables.Add(dt.Copy())
        Dim objRecv As New clsSendRecvDT
        Dim aBytes As Byte() = objRecv.dt2bytes(dt)
        Assert.Equal(500, objRecv.bytes2dt(aBytes).Rows.Count)
        Assert.Equal("C500", objRecv.bytes2ds(objRecv.ds2bytes(ds)).Tables("Clients").Rows(499)("Code"))

        ' Chunks of 100 bytes, added last first.
        For iSeq As Integer = (aBytes.Length - 1) \ 100 To 0 Step -1
            Dim objChunk As New ByteData
            objChunk.SeqNo = iSeq
            objChunk.TotalSize = aBytes.Length
            objChunk.NoOfBytes = Math.Min(100, aBytes.Length - iSeq * 100)
            objChunk.Content = aBytes.Skip(iSeq * 100).Take(objChunk.NoOfBytes).ToArray()
            ' The chunks are added highest first, so GetDT has to place them by SeqNo to rebuild
            ' the table.
            objRecv.Add(objChunk)
        Next
        Dim dtBack As DataTable = objRecv.GetDT()
        Assert.Equal("Clients", dtBack.TableName)
        Assert.Equal(500, dtBack.Rows.Count)
        Assert.Equal(250, dtBack.Rows(249)("Seq"))

        ' After Clear, the same sequence numbers carry the next transfer.
        objRecv.Clear()
        aBytes = objRecv.ds2bytes(ds)
        ' SeqNo is left at 0, and this one chunk holds the whole transfer, so NoOfBytes equals
        ' TotalSize.
        Dim objOnly As New ByteData
        objOnly.TotalSize = aBytes.Length
        objOnly.NoOfBytes = aBytes.Length
        objOnly.Content = aBytes
        objRecv.Add(objOnly)
        Assert.Equal("Set", objRecv.GetDS().DataSetName)

        ' Received bytes that hold any other type build no object of it.
        Dim msOther As New MemoryStream()
        Using zipStream As New Compression.DeflateStream(msOther, Compression.CompressionMode.Compress)
            ' Another type is serialized and deflated. Both results below are then empty.
            Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(zipStream, New NotATable)
        End Using
        Assert.Equal(0, objRecv.bytes2dt(msOther.ToArray()).Rows.Count)
        Assert.Equal(0, objRecv.bytes2ds(msOther.ToArray()).Tables.Count)
        ' Built counts NotATable's OnDeserialized calls. It stays 0, which shows that no NotATable
        ' was built from the bytes.
        Assert.Equal(0, NotATable.Built)
    End Sub

    <Serializable>
    Private Class NotATable
        Public Shared Built As Integer
        <Runtime.Serialization.OnDeserialized>
        Private Sub Deserialized(ByVal context As Runtime.Serialization.StreamingContext)
            Built += 1
        End Sub
    End Class

    <Fact>
    Public Sub StopWatchTimesASleep()
        ' The watch is already running after the constructor, since 200 ms of sleep shows up as at
        ' least 0.2 s. The upper bound of 5 leaves room for a slow machine.
        Dim objWatch As New clsStopWatch("nap")
        Threading.Thread.Sleep(200)
        Assert.InRange(objWatch.ElapsedTime(), 0.2, 5)
        Dim dDone As Double = objWatch.Done()
        Assert.InRange(dDone, 0.2, 5)
        ' After Done, ElapsedTime returns the same value, so the watch has stopped.
        Assert.Equal(dDone, objWatch.ElapsedTime())
        Assert.Equal("nap took " & dDone & " seconds", objWatch.TimeTaken())
    End Sub

    <Fact>
    Public Sub DateNumbersGoBothWays()
        ' D2N counts seconds from midnight on 1 January 1980, so one day later gives 86400.
        Assert.Equal(86400UI, D2N(#1/2/1980#))
        Assert.Equal(#1/2/1980#, N2D(86400))
        Assert.Equal(1500L, D2NMS(#1/1/1980#.AddMilliseconds(1500)))
        Assert.Equal(60, SecondsFrom1980(#1/1/1980 12:01:00 AM#))
        Assert.Equal(#1/1/1980 12:01:00 AM#, SecondsFrom1980ToDt(60))
        ' SecondsFrom1980ToDt also goes back before 1980 for negative counts, even though
        ' SecondsFrom1980 gives 0 for earlier dates.
        Assert.Equal(#12/31/1979 11:59:00 PM#, SecondsFrom1980ToDt(-60))
        Assert.Equal(#1/1/1980 12:01:00 AM#, SecondsFrom1980ToDt(60UI))
        Assert.Equal(2500L, dt2ms(ms2dt(2500)))
        ' dt2days counts days from 1 January 1900. The 3rd is 2 days on, and noon on the 2nd, at
        ' 1.5 days, also gives 2.
        Assert.Equal(2, dt2days(#1/3/1900#))
        Assert.Equal(#1/3/1900#, days2dt(2))
        Assert.Equal(2, dt2days(#1/2/1900 12:00:00 PM#))
        Assert.Equal(90, dt2secs(secs2dt(90)))
        ' 2023 began on a Sunday, so the Monday after it opens week 2. This shows that weeks start
        ' on Monday and week 1 holds the first of January.
        Assert.Equal(1, WeekNo(#1/1/2024#))
        Assert.Equal(2, WeekNo(#1/8/2024#))
        Assert.Equal(2, WeekNo(#1/2/2023#))
    End Sub

    <Fact>
    Public Sub DateNumbersGiveZeroBeforeTheirEpochAndPastTheirRange()
        ' Every conversion here gives 0 for a date before its epoch.
        Assert.Equal(0UI, D2N(#12/31/1979#))
        Assert.Equal(0L, D2NMS(#12/31/1979#))
        Assert.Equal(0, SecondsFrom1980(#12/31/1979#))
        Assert.Equal(0L, dt2ms(#12/31/1979#))
        Assert.Equal(0, dt2secs(#12/31/1979#))
        Assert.Equal(0, dt2days(#12/31/1899#))
        ' About 220 years of seconds, roughly 6.9e9, is more than UInteger's 4,294,967,295. About
        ' 70 years, roughly 2.2e9, is more than Integer's 2,147,483,647. Both therefore give 0.
        Assert.Equal(0UI, D2N(#1/1/2200#))
        Assert.Equal(0, SecondsFrom1980(#1/1/2050#))
    End Sub

    <Fact>
    Public Sub ConversionsFallBackToEmptyValues()
        ' Nz gives a Single, and gives 0 for DBNull or for text that is not a number.
        Assert.Equal(2.5F, Nz("2.5"))
        Assert.Equal(0F, Nz(DBNull.Value))
        Assert.Equal(0F, Nz("abc"))
        Assert.Equal("", Ns(Nothing))
        Assert.Equal("5", Ns(5))
        Assert.Equal(2, Conv2Int("2.5"))
        ' 3,000,000,000 exceeds Integer's range, so Conv2Int gives 0, while Conv2Lng keeps the
        ' value.
        Assert.Equal(0, Conv2Int("3000000000"))
        Assert.Equal(0, Conv2Int("x"))
        Assert.Equal(3000000000L, Conv2Lng("3000000000"))
        Assert.Equal(0UI, Conv2UInt("-1"))
        Assert.Equal(CShort(-7), Conv2Int16("-7"))
        Assert.Equal(CUShort(7), Conv2UShort("7"))
        Assert.Equal(7UL, Conv2ULng("7"))
        Assert.Equal(1.5F, Conv2Sng("1.5"))
        Assert.Equal(1.5, Conv2Dbl("1.5"))
        ' A number is read as seconds from 1980. Blank or unreadable text gives the 1980 epoch.
        Assert.Equal(#1/1/1980 12:01:00 AM#, Conv2Date(60))
        Assert.Equal(#1/1/1980#, Conv2Date(" "))
        Assert.Equal(#1/1/1980#, Conv2Date("not a date"))
        Assert.True(Conv2Bool("TRUE"))
        ' "1" is not taken as True; "TRUE" is.
        Assert.False(Conv2Bool("1"))
        Assert.False(Conv2Bool(CStr(Nothing)))
        Assert.Equal("", Conv2Str(CStr(Nothing)))
        Assert.Equal("12", Conv2Str(CObj(12)))
        Assert.Equal(0.0, Divide(1, 0))
        Assert.Equal(0.5, Divide(1, 2))
        ' The call is qualified so that it binds to the library's Boolean-returning StrComp rather
        ' than Visual Basic's. Here it matches text regardless of case.
        Assert.True(ClassLibrary.mdlCommon.StrComp("abc", "ABC"))
    End Sub

    <Fact>
    Public Sub TextHelpersAndByteDataLayout()
        Assert.Equal("a9993e364706816aba3e25717850c26c9cd0d89d", GetMD5Hash("abc"))
        ' Matches are counted without overlap, so "aa" in "aaaa" gives 2, not 3.
        Assert.Equal(2, Occurs("aa", "aaaa"))
        Assert.Equal(1, Occurs(".", "a.b"))
        Assert.Equal(0, Occurs(" ", "a b"))
        ' String2Byte pads with spaces (32) up to the given length, or cuts the text to it.
        Assert.Equal(New Byte() {65, 66, 32, 32, 32}, String2Byte("AB", 5))
        Assert.Equal(New Byte() {65, 66}, String2Byte("ABCD", 2))
        ' Spaces and NUL bytes are dropped, so {32, 65, 0, 66, 32} gives "AB".
        Assert.Equal("AB", Byte2String(New Byte() {32, 65, 0, 66, 32}))
        Assert.Equal("", Byte2String(Nothing))
        Assert.Equal(New Byte() {1, 2, 3}, AddUp(New Byte() {1}, New Byte() {2, 3}))

        ' ByteData has a fixed 8061-byte layout.
        Assert.Equal(8061, Marshal.SizeOf(GetType(ByteData)))
        Dim objData As New ByteData
        objData.Name = New String("n"c, 60)
        ' The marshaler requires an embedded fixed array to have exactly its declared length, so
        ' Content is given all cLEN bytes.
        objData.Content = New Byte(ByteData.cLEN - 1) {}
        objData.SendComp = True
        objData.NoOfBytes = 3
        Dim objBack As ByteData = Bytes2Struct(Struct2Bytes(objData), GetType(ByteData))
        ' A 60-character name comes back cut to 50, the field's fixed size.
        Assert.Equal(New String("n"c, 50), objBack.Name)
        Assert.True(objBack.SendComp)
        Assert.Equal(3S, objBack.NoOfBytes)
    End Sub

    <Fact>
    Public Sub ValDescPairShowsItsDescriptionInAComboBox()
        Using cbo As New ComboBox
            cbo.DropDownStyle = ComboBoxStyle.DropDownList
            cbo.Items.Add(New clsValDescPair(5, "Five"))
            cbo.Items.Add(New clsValDescPair("S", "Six"))
            cbo.SelectedIndex = 1
            ' The ComboBox has no DisplayMember, so it shows the item's text, which is the
            ' description. Value keeps the original object.
            Assert.Equal("Six", cbo.GetItemText(cbo.SelectedItem))
            Assert.Equal("S", CType(cbo.SelectedItem, clsValDescPair).Value)
        End Using
    End Sub

    <Fact>
    Public Sub DrawTabControlTabsPaintsTabsInTheirPagesColours()
        Using frm As New Form, tab As New TabControl, bmp As New Bitmap(300, 200)
            frm.BackColor = Color.Blue
            tab.SetBounds(0, 0, 300, 200)
            tab.DrawMode = TabDrawMode.OwnerDrawFixed
            tab.TabPages.Add("One")
            tab.TabPages.Add("Two")
            tab.TabPages(0).BackColor = Color.Red
            tab.TabPages(1).BackColor = Color.Lime
            frm.Controls.Add(tab)
            frm.Show()
            Using g As Graphics = Graphics.FromImage(bmp)
                For i As Integer = 0 To 1
                    ' The event arguments are built by hand around the bitmap's Graphics, so
                    ' DrawTabControlTabs paints into bmp, where its pixels can be checked.
                    DrawTabControlTabs(tab, New DrawItemEventArgs(g, tab.Font, tab.GetTabRect(i), i, DrawItemState.None), Nothing)
                Next
            End Using
            Dim rOne As Rectangle = tab.GetTabRect(0), rTwo As Rectangle = tab.GetTabRect(1)
            ' This pixel is just inside each tab's corner, and each tab shows its own page's
            ' BackColor.
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(rOne.X + 1, rOne.Y + 1).ToArgb())
            Assert.Equal(Color.Lime.ToArgb(), bmp.GetPixel(rTwo.X + 1, rTwo.Y + 1).ToArgb())
            ' Right of the last header: the parent's colour.
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(rTwo.Right + 20, rTwo.Y + 2).ToArgb())
            ' The selected tab's page area, in its colour.
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(150, 150).ToArgb())
            frm.Close()
        End Using
    End Sub

End Class
