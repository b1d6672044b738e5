''' <summary>
''' Drives the control on a shown form as a user would: characters through WndProc's WM_CHAR,
''' keys through OnKeyDown, and focus and validation through the control's own On... methods.
''' </summary>
Public Class ValidatedTextBoxTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance of the class, so every test gets a fresh form to hold its
    ''' boxes, and Dispose releases that form afterwards.
    ''' </summary>
    Private ReadOnly frm As New Form

    ''' <summary>
    ''' Subclasses the control under test so the tests can reach its protected WndProc and On...
    ''' methods and feed it input without a real keyboard or mouse.
    ''' </summary>
    Friend Class Box
        Inherits ValidatedTextBox

        Public Sub Type(ByVal sChars As String)
            For Each c As Char In sChars
                ' Each character is sent as a WM_CHAR message (&H102), with the character code as
                ' wParam, so it passes through the same filtering as a real key press.
                WndProc(Message.Create(Handle, &H102, New IntPtr(AscW(c)), IntPtr.Zero))
            Next
        End Sub
        Public Sub Press(ByVal ParamArray aKeys() As Keys)
            For Each k As Keys In aKeys
                OnKeyDown(New KeyEventArgs(k))
            Next
        End Sub
        Public Sub Paste(ByVal sText As String)
            Clipboard.SetText(sText)
            ' &H302 is WM_PASTE, so the control reads the clipboard text that was just set and
            ' filters it itself.
            WndProc(Message.Create(Handle, &H302, IntPtr.Zero, IntPtr.Zero))
        End Sub
        Public Function Check() As Boolean
            Dim e As New CancelEventArgs
            ' Raises validation directly and reports whether the control left Cancel unset, which
            ' means it accepted its contents.
            OnValidating(e)
            Return Not e.Cancel
        End Function
        ''' <summary>
        ''' Enter comes before GotFocus, the same order as a real focus change.
        ''' </summary>
        Public Sub Arrive()
            OnEnter(EventArgs.Empty)
            OnGotFocus(EventArgs.Empty)
        End Sub
        Public Sub Leave()
            OnLostFocus(EventArgs.Empty)
        End Sub
        Public ReadOnly Property ErrorText() As String
            Get
                ' The error provider is read by reflection from a non-public instance property of
                ' ValidatedTextBox, so the tests can see the message set on the box.
                Dim erp As ErrorProvider = GetType(ValidatedTextBox).GetProperty("erpShowError", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me)
                Return erp.GetError(Me)
            End Get
        End Property
    End Class

    Private Function NewBox(ByVal eData As eType) As Box
        ' Top grows by 30 for each box already on the form, so boxes added in one test are stacked
        ' rather than overlapping.
        Dim xtb As New Box With {.Name = "xtbField", .Top = frm.Controls.Count * 30}
        xtb.DataType = eData
        frm.Controls.Add(xtb)
        ' The handle must exist before Type or Paste builds a Message from it.
        xtb.CreateControl()
        Return xtb
    End Function

    Private Function Typed(ByVal eData As eType, ByVal sChars As String) As String
        Dim xtb As Box = NewBox(eData)
        xtb.Type(sChars)
        Return xtb.Text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        frm.Dispose()
    End Sub

    <Fact>
    Public Sub KeysAreFilteredByDataType()
        ' Char keeps letters only; AlphaOnly also keeps the space; AlphaNumeric drops the hyphen;
        ' PAN drops it and upper-cases the letters; Mixed keeps everything.
        Assert.Equal("ab", Typed(eType.Char, "a1b"))
        Assert.Equal("a b", Typed(eType.AlphaOnly, "a1 b-"))
        Assert.Equal("a1b", Typed(eType.AlphaNumeric, "a1-b"))
        Assert.Equal("12", Typed(eType.DigitsOnly, "1a2"))
        ' Telephone keeps digits, spaces, brackets, hyphens, commas and slashes.
        Assert.Equal("1 (2)-3,4/", Typed(eType.Telephone, "1a (2)-3,4/"))
        Assert.Equal("123456", Typed(eType.PinCode, "1234567"))
        Assert.Equal("ab@c.d", Typed(eType.eMail, "a#b@c.d"))
        Assert.Equal("1.2", Typed(eType.IPAddr, "1a.2"))
        Assert.Equal("AB12", Typed(eType.PAN, "ab-12"))
        Assert.Equal("a1-", Typed(eType.Mixed, "a1-"))
        ' A Dates box takes nothing through WM_CHAR; its digits arrive through OnKeyDown, as in
        ' the date tests below.
        Assert.Equal("", Typed(eType.Dates, "12"))
        ' Six digits are the most a PinCode takes, wherever the caret is.
        Dim xtbPin As Box = NewBox(eType.PinCode)
        xtbPin.Type("123456")
        xtbPin.SelectionStart = 0
        ' With the caret moved to the start, a seventh digit is still refused and the text is
        ' unchanged.
        xtbPin.Type("9")
        Assert.Equal("123456", xtbPin.Text)
    End Sub

    <Fact>
    Public Sub SpacesSpecialCharactersAndLockedFields()
        Dim xtb As Box = NewBox(eType.AlphaNumeric)
        xtb.AllowSpaces = False
        xtb.AllowSplChars = True
        ' With spaces disallowed and special characters allowed, "a -" becomes "a-".
        xtb.Type("a -")
        Assert.Equal("a-", xtb.Text)
        xtb = NewBox(eType.AlphaOnly)
        xtb.AllowSplChars = True
        ' Allowing special characters does not let an AlphaOnly box take digits.
        xtb.Type("a-1")
        Assert.Equal("a-", xtb.Text)
        xtb = NewBox(eType.Mixed)
        xtb.Editable = False
        ' A box that is not editable refuses every character, including the backspace character.
        xtb.Type("a1" & ChrW(Keys.Back))
        Assert.Equal("", xtb.Text)
    End Sub

    <Fact>
    Public Sub NumericKeepsItsDecimalPlacesAndSign()
        ' By default the minus sign and the space are refused and only two decimals are kept, so
        ' "-12.345 " gives "12.34".
        Assert.Equal("12.34", Typed(eType.Numeric, "-12.345 "))
        Dim xtb As Box = NewBox(eType.Numeric)
        xtb.AllowNegative = True
        ' A minus sign is taken only at the start, so the second one is dropped and the text
        ' becomes "-12.5".
        xtb.Type("-1-2.5")
        Assert.Equal("-12.5", xtb.Text)
        xtb = NewBox(eType.Numeric)
        xtb.DecimalPlaces = 0
        ' With no decimal places the point is refused and the digits join up as "15".
        xtb.Type("1.5")
        Assert.Equal("15", xtb.Text)
        ' A point is refused where it would leave more decimals than allowed.
        xtb = NewBox(eType.Numeric)
        xtb.Type("12345")
        xtb.SelectionStart = 2
        ' A point after "12" would leave "345", three decimals, so it is refused. After "123" it
        ' leaves "45", two decimals, so it is taken.
        xtb.Type(".")
        xtb.SelectionStart = 3
        xtb.Type(".")
        Assert.Equal("123.45", xtb.Text)
    End Sub

    <Fact>
    Public Sub PasteIsFilteredLikeTypedKeys()
        Dim xtb As Box = NewBox(eType.DigitsOnly)
        xtb.MaxLength = 4
        xtb.Type("9")
        xtb.SelectionStart = 0
        xtb.Paste("a1b2c3")
        ' The letters are dropped and 1, 2 and 3 are inserted before the 9, which fills MaxLength
        ' 4. The caret ends after the three inserted digits, at position 3.
        Assert.Equal("1239", xtb.Text)
        Assert.Equal(3, xtb.SelectionStart)
        ' Each pasted character is checked as if typed after the ones before it.
        xtb = NewBox(eType.Numeric)
        xtb.AllowNegative = True
        ' Taken in order: the leading minus stays, the second minus and the second point are
        ' dropped, and the final 5 would be a third decimal, which leaves "-12.34".
        xtb.Paste("-1-2.3.45")
        Assert.Equal("-12.34", xtb.Text)
    End Sub

    <Fact>
    Public Sub CaseFollowsCaseType()
        ' Each row holds the case type, the characters typed and the expected text. Sentence
        ' capitalises only the first letter and the letter after a full stop, while Proper
        ' capitalises every word.
        Dim aCases(,) As Object = {{ValidatedTextBox.eCaseType.UPPER, "aB. cD eF", "AB. CD EF"}, {ValidatedTextBox.eCaseType.lower, "aB. cD eF", "ab. cd ef"},
                                   {ValidatedTextBox.eCaseType.Proper, "ab. cd ef", "Ab. Cd Ef"}, {ValidatedTextBox.eCaseType.Sentence, "ab. cd ef", "Ab. Cd ef"}}
        For i As Integer = 0 To aCases.GetUpperBound(0)
            Dim xtb As Box = NewBox(eType.Mixed)
            xtb.CaseType = aCases(i, 0)
            xtb.Type(aCases(i, 1))
            Assert.Equal(aCases(i, 2), xtb.Text)
        Next
    End Sub

    <Fact>
    Public Sub DateTypedIntoTheMaskIsCorrected()
        Dim xtb As Box = NewBox(eType.Dates)
        xtb.Required = False
        xtb.Arrive()
        ' On arrival a blank Dates box that is not required shows its mask, with spaces where the
        ' digits go.
        Assert.Equal("  /  /    ", xtb.Text)
        xtb.SelectionStart = 0
        ' The caret skips over the separators, and a NumPad digit counts like a top-row digit. The
        ' ninth key, 9, finds no place left once the four-digit year is full.
        xtb.Press(Keys.D3, Keys.D1, Keys.NumPad0, Keys.D2, Keys.D2, Keys.D0, Keys.D0, Keys.D7, Keys.D9)
        Assert.Equal("31/02/2007", xtb.Text)
        Assert.True(xtb.Check())
        ' February 2007 had 28 days, so 31/02 is three days past its end and is corrected to
        ' 03/03/2007.
        Assert.Equal("03/03/2007", xtb.Text)
        Assert.Equal(#3/3/2007#, xtb.GetDateValue())

        ' A shorter mask, with a two-digit year.
        xtb = NewBox(eType.Dates)
        xtb.Required = False
        xtb.DateMask = "dd/mm/yy"
        xtb.Arrive()
        xtb.SelectionStart = 0
        xtb.Press(Keys.D0, Keys.D5, Keys.D0, Keys.D6, Keys.D2, Keys.D4)
        Assert.Equal("05/06/24", xtb.Text)
        Assert.True(xtb.Check())
        ' Validation expands the two-digit year 24 to 2024 and rewrites the text in the four-digit
        ' form.
        Assert.Equal("05/06/2024", xtb.Text)
    End Sub

    <Fact>
    Public Sub DateSeparatorsDeleteAndBackspace()
        Dim xtb As Box = NewBox(eType.Dates)
        xtb.Required = False
        xtb.Arrive()
        xtb.SelectionStart = 0
        ' The slash key completes the day as "01" and moves the caret into the month.
        xtb.Press(Keys.D1, Keys.OemQuestion, Keys.D2)
        Assert.Equal("01/2 /    ", xtb.Text)
        ' The second month digit after 2 is refused.
        xtb.Press(Keys.D5)
        Assert.Equal("01/2 /    ", xtb.Text)

        xtb.Text = "12/05/2024"
        xtb.Arrive()
        xtb.SelectionStart = 1
        xtb.SelectionLength = 0
        ' Backspace removes the 1 of "12" and moves the rest of the day left, which leaves "2 "
        ' with the caret at 0.
        xtb.Press(Keys.Back)
        Assert.Equal("2 /05/2024", xtb.Text)
        Assert.Equal(0, xtb.SelectionStart)
        xtb.SelectionStart = 3
        ' Delete removes the month's leading 0 in the same way, which gives "5 ".
        xtb.Press(Keys.Delete)
        Assert.Equal("2 /5 /2024", xtb.Text)
        xtb.SelectAll()
        xtb.Press(Keys.Delete)
        Assert.Equal("  /  /    ", xtb.Text)
    End Sub

    <Fact>
    Public Sub BlankRequiredDateTakesTodayAndABadDateIsRefused()
        Dim xtb As Box = NewBox(eType.Dates)
        xtb.Arrive()
        ' A required date box that is blank takes today's date when it is entered.
        Assert.Equal(Format(Now, "dd/MM/yyyy"), xtb.Text)

        xtb.Required = False
        xtb.AutoCorrectDates = False
        xtb.Text = "31/02/2007"
        Dim sBoxes As New List(Of String)
        Dim tmrClose As New Timer With {.Interval = 200}
        ' MessageBox runs its own message loop, so this timer still ticks while the box is open.
        ' It records the type of any form other than the test form and closes it, which lets Check
        ' return.
        AddHandler tmrClose.Tick, Sub()
                                      For Each frmOpen As Form In Application.OpenForms
                                          If frmOpen IsNot frm Then sBoxes.Add(frmOpen.GetType().Name) : frmOpen.Close() : Exit For
                                      Next
                                  End Sub
        tmrClose.Start()
        Assert.False(xtb.Check())
        ' A blank month, with no default to fill it.
        xtb.AllowDefaultDate = False
        xtb.Text = "05/  /2007"
        Assert.False(xtb.Check())
        tmrClose.Stop()
        ' One message box is expected for each refused date.
        Assert.Equal({"MessageBoxForm", "MessageBoxForm"}, sBoxes)
    End Sub

    <Fact>
    Public Sub CharMonthCompletesTheMonthsName()
        ' The invariant culture fixes the month names as English ones.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Dim xtb As Box = NewBox(eType.CharMonth)
        xtb.Type("j")
        ' "j" completes to the first month beginning with J. The caret stays after the typed
        ' letter and the remaining six letters are selected, so the next key replaces them.
        Assert.Equal("JANUARY", xtb.Text)
        Assert.Equal(1, xtb.SelectionStart)
        Assert.Equal(6, xtb.SelectionLength)
        xtb.Type("u")
        Assert.Equal("JUNE", xtb.Text)
        xtb.Type("l")
        Assert.Equal("JULY", xtb.Text)
        ' No month begins "JULX", so the key is refused.
        xtb.Type("x")
        Assert.Equal("JULY", xtb.Text)
    End Sub

    <Fact>
    Public Sub PatternsShowTheirErrors()
        ' Each row holds the data type, a bad text, a good text and the error expected for the bad
        ' one.
        Dim aCases(,) As Object = {{eType.IPAddr, "1.2.3", "10.0.0.255", "Field: Improper IP Address"},
                                   {eType.IPAddr, "300.1.2.3", "1.2.3.4", "Field: Improper IP Address"},
                                   {eType.eMail, "a@b", "a.b@c.com", "Field: Improper EMail ID"},
                                   {eType.PAN, "ABCDE12345", "ABCDE1234F", "Field: Invalid PAN"},
                                   {eType.ServTax, "ABCDE1234F001", "ABCDE1234FST001", "Field: Invalid Service Tax No"},
                                   {eType.Cin, "U12345MH2000PTC12345", "U12345MH2000PTC123456", "Field: Invalid CIN"}}
        For i As Integer = 0 To aCases.GetUpperBound(0)
            Dim xtb As Box = NewBox(aCases(i, 0))
            Dim bCancel As Boolean
            ' Setting Text raises Validating, so bCancel holds the outcome of the latest
            ' assignment.
            AddHandler xtb.Validating, Sub(sender, e) bCancel = e.Cancel
            xtb.Text = aCases(i, 1)
            Assert.True(bCancel)
            Assert.False(xtb.ValidData)
            Assert.Equal(aCases(i, 3), xtb.ErrorText)
            xtb.Text = aCases(i, 2)
            Assert.False(bCancel)
            Assert.True(xtb.ValidData)
            Assert.Equal("", xtb.ErrorText)
        Next
    End Sub

    <Fact>
    Public Sub RangesAndBlankRequiredFields()
        Dim xtb As Box = NewBox(eType.Numeric)
        xtb.RangeMin = 5
        xtb.RangeMax = 10
        xtb.Required = False
        ' With a range set, Required still reads back True after being set to False.
        Assert.True(xtb.Required)
        xtb.Text = "3"
        Assert.Equal("Field: Cannot be less than 5", xtb.ErrorText)
        xtb.Text = "11"
        Assert.Equal("Field: Cannot be greater than 10", xtb.ErrorText)
        Assert.False(xtb.ValidData)
        xtb.Text = "7"
        Assert.True(xtb.ValidData)

        xtb = NewBox(eType.AlphaNumeric)
        Assert.False(xtb.ValidData)
        ' A text of spaces only counts as blank.
        xtb.Text = "  "
        Assert.False(xtb.Check())
        Assert.Equal("Field cannot be blank", xtb.ErrorText)
        frm.Show()
        ' Once the form is shown, the error appears as a visible child control of type
        ' ErrorWindow.
        Assert.Contains(frm.Controls.Cast(Of Control), Function(c) c.GetType().Name = "ErrorWindow" AndAlso c.Visible)
        ' Typing a valid character clears the error.
        xtb.Type("a")
        Assert.Equal("", xtb.ErrorText)
        xtb.ShowError("shown")
        Assert.Equal("shown", xtb.ErrorText)
        xtb.Required = False
        xtb.Text = ""
        ' Once the box is not required, an empty text passes.
        Assert.True(xtb.Check())
        Assert.True(xtb.ValidData)
    End Sub

    <Fact>
    Public Sub ColoursFollowFocusAndState()
        Dim xtb As Box = NewBox(eType.Mixed)
        Assert.Equal(xtb.MustFillColor, xtb.BackColor)
        xtb.Arrive()
        Assert.Equal(xtb.GotFocusColor, xtb.BackColor)
        xtb.Leave()
        Assert.Equal(xtb.MustFillColor, xtb.BackColor)
        xtb.Required = False
        ' Leaving a box that is not required gives LostFocusColor instead of MustFillColor.
        xtb.Leave()
        Assert.Equal(xtb.LostFocusColor, xtb.BackColor)
        xtb.Editable = False
        Assert.Equal(xtb.LockedColor, xtb.BackColor)
        Assert.Equal(xtb.LockedForeColor, xtb.ForeColor)
        ' A locked box keeps its locked colour even when it gets focus.
        xtb.Arrive()
        Assert.Equal(xtb.LockedColor, xtb.BackColor)
        xtb.Editable = True
        Assert.Equal(xtb.MustFillColor, xtb.BackColor)
        xtb.Enabled = False
        Assert.Equal(xtb.DisabledColor, xtb.BackColor)
        xtb.Enabled = True
        Assert.True(xtb.Enabled)
        Assert.Equal(xtb.MustFillColor, xtb.BackColor)
    End Sub

    <Fact>
    Public Sub InlineLabelAndDefaultTextFillAnEmptyField()
        Dim xtb As Box = NewBox(eType.Mixed)
        xtb.Required = False
        xtb.InlineLabel = "Name"
        Assert.Equal("", xtb.Text)
        ' The Text property of the box hides the inline label, while the base TextBox Text shows
        ' it.
        Assert.Equal("Name", CType(xtb, TextBox).Text)
        xtb.Arrive()
        ' Entering the box clears the label, so the user starts from empty text, and leaving it
        ' puts the label back in grey.
        Assert.Equal("", CType(xtb, TextBox).Text)
        xtb.Leave()
        Assert.Equal("Name", CType(xtb, TextBox).Text)
        Assert.Equal(Color.Gray, xtb.ForeColor)
        xtb.DefaultText = "Default"
        xtb.Text = ""
        ' DefaultText fills an empty box when focus leaves it.
        xtb.Leave()
        Assert.Equal("Default", xtb.Text)
    End Sub

    ''' <summary>
    ''' Xlib entry points, called only in EnterMovesToTheNextField.
    ''' </summary>
    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal sName As IntPtr) As IntPtr
    Private Declare Function XSetInputFocus Lib "libX11.so.6" (ByVal pDisplay As IntPtr, ByVal hWindow As IntPtr, ByVal iRevertTo As Integer, ByVal iTime As IntPtr) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal pDisplay As IntPtr) As Integer

    <Fact>
    Public Sub EnterMovesToTheNextField()
        Dim xtbFirst As Box = NewBox(eType.Mixed), xtbNext As Box = NewBox(eType.Mixed)
        xtbFirst.Text = "a"
        xtbNext.Text = "b"
        Dim bMoved As Boolean, iTicks As Integer
        Dim tmrKeys As New Timer With {.Interval = 200}
        AddHandler tmrKeys.Tick, Sub()
                                     iTicks += 1
                                     If iTicks = 1 Then
                                         ' Xvfb has no window manager to give the form the keyboard, so the test does.
                                         Dim pDisplay As IntPtr = XOpenDisplay(IntPtr.Zero)
                                         ' A RevertTo value of 2 is RevertToParent in Xlib, and a
                                         ' time of zero is CurrentTime.
                                         XSetInputFocus(pDisplay, frm.Handle, 2, IntPtr.Zero)
                                         XCloseDisplay(pDisplay)
                                         xtbFirst.Focus()
                                         ' The Enter key is pressed on the first tick. The second
                                         ' tick checks where focus went, then closes the form,
                                         ' which ends Application.Run.
                                         xtbFirst.Press(Keys.Enter)
                                     Else
                                         tmrKeys.Stop()
                                         bMoved = xtbNext.Focused
                                         frm.Close()
                                     End If
                                 End Sub
        tmrKeys.Start()
        ' A running message loop is needed for the focus change to take effect.
        Application.Run(frm)
        Assert.True(bMoved)
    End Sub

    <Fact>
    Public Sub ValidKeyPutsInItsTextAndTheNextKeyReplacesIt()
        Dim xtb As Box = NewBox(eType.Char)
        xtb.ValidKeys = "#"
        xtb.ValidKeysData = {"Hash key text"}
        ' "#" is at index 0 of ValidKeys, so it puts in element 0 of ValidKeysData, and all 13
        ' characters of that text are selected so the next key replaces them.
        xtb.Type("#")
        Assert.Equal("Hash key text", xtb.Text)
        Assert.Equal(13, xtb.SelectionLength)
        xtb.Type("x")
        Assert.Equal("x", xtb.Text)
    End Sub

End Class
