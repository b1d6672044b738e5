' Extends the WinForms TextBox with per-keystroke filtering, case conversion, an inline label for
' empty fields and validation, all chosen by DataType and related properties. Typed characters go
' from OnKeyPress to isValid, which dispatches to a per-type character test, and then to
' ValidateCase. Pastes are caught in WndProc and filtered through the same isValid one character
' at a time. Date fields are handled apart: OnEnter loads the text into aDate, OnKeyDown edits
' that array and writes it back, and OnKeyPress swallows the typed characters. OnValidating checks
' the finished text, shows problems through the ErrorProvider and records the outcome for
' ValidData.
Imports System.Text.RegularExpressions

Public Class ValidatedTextBox
    Inherits TextBox

    ''' <summary>
    ''' Selects the character test in isValid and the check in OnValidating; setting it through
    ''' DataType also adjusts MaxLength, case and the numeric options.
    ''' </summary>
    Public Enum eDataType
        None = 0 'default
        Mixed = 1 'anything
        [Char] = 2 'Chars only
        AlphaOnly = 3 'Letters Only
        AlphaNumeric = 4 'Letters and digits
        Numeric = 5 'Numbers (includes -ve and decimal)
        DigitsOnly = 6 'Digits only (can be assigned to numeric field)
        Dates = 7 'Dates
        CharMonth = 8 'Type the first few characters of the month
        Telephone = 9 'Numbers separated by spaces or ,
        PinCode = 10 'Numbers only and Maximum 6 digits
        eMail = 11 'eMail ID pattern
        IPAddr = 12 'Valid IP Address
        PAN = 13
        ServTax = 14
        Cin = 15
    End Enum

    ''' <summary>
    ''' Applied per typed character by ValidateCase; Proper and Sentence look only at the character
    ''' or two just before the caret, not at the whole text.
    ''' </summary>
    Public Enum eCaseType
        Mixed = 0 'default
        UPPER = 1
        lower = 2
        Proper = 3 'initial character of all words
        Sentence = 4 'Initial comes after a full stop followed by a space or directly after a full stop
    End Enum

    Public Enum eAlignment
        LeftJustify = 0
        RightJustify = 1
        Center = 2
    End Enum

    Public Enum eAppearance
        Flat = 0
        ThreeD = 1
    End Enum

    Public Enum eBorderStyle
        None = 0
        FixedSingle = 1
    End Enum

    ''' <summary>
    ''' Optional minus sign, digits, then optionally a point with exactly two digits: "-12.50"
    ''' matches, "12.5" does not.
    ''' </summary>
    Dim CurrencyPattern As Regex = New Regex("^-?\d+(\.\d{2})?$")
    Dim NumericPattern As Regex = New Regex("^(\+|-)?[0-9][0-9]*(\.[0-9]*)?$")
    ''' <summary>
    ''' Six to ten non-whitespace characters; the two lookaheads refuse a value made only of digits
    ''' or only of letters, so "abc123" matches but "abcdef" does not.
    ''' </summary>
    Dim PasswordPattern As Regex = New Regex("(?!^[0-9]*$)(?!^[a-zA-Z]*$)^(\S{6,10})$")
    ''' <summary>
    ''' Same idea as the password pattern with 4 to 12 letters or digits: "ab12" matches, "1234"
    ''' does not.
    ''' </summary>
    Dim LoginIDPattern As Regex = New Regex("(?!^[0-9]*$)(?!^[a-zA-Z]*$)^([0-9a-zA-Z]{4,12})$")
    Dim EMailIDPattern As Regex = New Regex("^([a-zA-Z0-9_\-\.])+@(([0-2]?[0-5]?[0-5]\.[0-2]?[0-5]?[0-5]\.[0-2]?[0-5]?[0-5]\.[0-2]?[0-5]?[0-5])|((([a-zA-Z0-9\-])+\.)+([a-zA-Z\-])+))$")
    Dim IPAddressPattern As Regex = New Regex("^((2[0-4]\d|25[0-5]|[01]?\d\d?)\.){3}(2[0-4]\d|25[0-5]|[01]?\d\d?)$")
    ''' <summary>
    ''' These three are not anchored, so IsMatch finds the layout anywhere in the text; DataType
    ''' sets MaxLength to each pattern's length (10, 15 and 21), so typed text that matches is the
    ''' layout alone.
    ''' </summary>
    Dim PANPattern As Regex = New Regex("[A-Z]{5}\d{4}[A-Z]{1}")
    Dim STaxPattern As Regex = New Regex("[A-Z]{5}\d{4}[A-Z]{3}\d{3}")
    Dim CINPattern As Regex = New Regex("[A-Z]{1}\d{5}[A-Z]{2}\d{4}[A-Z]{3}\d{6}")
    Dim bForceUpper As Boolean
    ''' <summary>
    ''' Working copy of a date field's characters, loaded in OnEnter and edited by OnKeyDown and
    ''' DigitOKatthisPos, which write it back with New String(aDate); date keystrokes therefore need
    ''' OnEnter to have run first.
    ''' </summary>
    Dim aDate() As Char 'Date array
    Dim nLastAsc As Integer

    ''' <summary>
    ''' Shows the error text set by OnValidating and ShowError; OnTextChanged clears it on every
    ''' edit.
    ''' </summary>
    Friend WithEvents erpShowError As New ErrorProvider
    Friend WithEvents erpShowRequired As ErrorProvider

    ''' <summary>
    ''' Redeclared with Shadows so each override below raises them itself after its own handling;
    ''' handlers see the arguments as the control left them, with e.Handled or e.Cancel possibly
    ''' already set.
    ''' </summary>
    Public Shadows Event Enter(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Shadows Event GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Shadows Event KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    Public Shadows Event KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
    Public Shadows Event KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    Public Shadows Event LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Public Shadows Event MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Shadows Event Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)

    ''' <summary>
    ''' Windows message sent to a control for a paste; WndProc handles it itself instead of passing
    ''' it to the base control.
    ''' </summary>
    Const WM_PASTE = &H302

    ''' <summary>
    ''' Field initializers run before this body, so an editable, required field starts with
    ''' MustFillColor behind black text. The colours captured into mBackColor and mForeColor here
    ''' are the ones Enabled and Editable restore later.
    ''' </summary>
    Public Sub New()
        MyBase.BackColor = Color.Red
        Me.BackColor = IIf(mEditable, IIf(mRequired, mMustFillColor, mLostFocusColor), mLockedColor)
        Me.ForeColor = IIf(mEditable, Color.Black, mLockedForeColor)
        mBackColor = Me.BackColor
        mForeColor = Me.ForeColor

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        erpShowError.SetIconAlignment(Me, ErrorIconAlignment.MiddleRight)
        ' The icon sits at the right edge pulled 4 pixels toward the text and never blinks, so
        ' BlinkRate has no visible effect.
        erpShowError.SetIconPadding(Me, -4)
        erpShowError.BlinkRate = 1000
        erpShowError.BlinkStyle = ErrorBlinkStyle.NeverBlink
    End Sub

    'PROPERTIES

    'Over-riden Properties

    Dim mBackColor As Color = mLostFocusColor, mForeColor As Color = MyBase.ForeColor
    ''' <summary>
    ''' Shadows the base property to recolour: disabling shows DisabledColor, and enabling restores
    ''' the back colour captured in the constructor rather than the last one shown.
    ''' </summary>
    Public Overloads Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
            If value = False Then
                Me.BackColor = mDisabledColor
            Else
                Me.BackColor = mBackColor
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hides the inline label: when the underlying text equals InlineLabel, callers read an empty
    ''' string. Assignments to Text inside this class go through this setter, while MyBase.Text
    ''' bypasses it.
    ''' </summary>
    Public Overloads Property Text() As String
        Get
            If MyBase.Text = mInlineLabel Then Return String.Empty
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            ' A value that is empty once CR-LF pairs are removed counts as blank and is replaced
            ' by the inline label when there is one; other content is written only when it differs
            ' from the current text.
            If value.Replace(vbCrLf, String.Empty) = String.Empty Then
                MyBase.Text = value
                If mInlineLabel <> String.Empty Then
                    MyBase.Text = mInlineLabel
                End If
            ElseIf MyBase.Text <> value Then
                MyBase.Text = value
                ' A required field given content other than DefaultText is validated at once; the
                ' fresh CancelEventArgs is then dropped, so only the error icon, ValidData and the
                ' Validating event reflect the result.
                If value <> mDefaultText And mRequired Then
                    OnValidating(New System.ComponentModel.CancelEventArgs)
                End If
            End If
            ' The inline label is drawn gray; OnGotFocus restores the normal fore colour when the
            ' field is entered.
            If MyBase.Text = mInlineLabel AndAlso mInlineLabel <> String.Empty Then
                Me.ForeColor = Color.Gray
            End If
        End Set
    End Property

    Const m_def_CaseType As Integer = 0
    Dim mCaseType As eCaseType = m_def_CaseType
    Public Property CaseType() As eCaseType
        Get
            Return mCaseType
        End Get
        Set(ByVal mvarValue As eCaseType)
            mCaseType = mvarValue
        End Set
    End Property

    Const m_def_DataType As Integer = 0
    Dim mDataType As eDataType = m_def_DataType
    Public Property DataType() As eDataType
        Get
            Return mDataType
        End Get
        Set(ByVal value As eDataType)
            mDataType = value
            ' The three identifier types get a MaxLength equal to their pattern's length and upper
            ' case, e.g. PAN allows 10 characters.
            If mDataType = eDataType.PAN Then
                Me.MaxLength = 10
                CaseType = eCaseType.UPPER
            End If
            If mDataType = eDataType.ServTax Then
                Me.MaxLength = 15
                CaseType = eCaseType.UPPER
            End If
            If mDataType = eDataType.Cin Then
                Me.MaxLength = 21
                CaseType = eCaseType.UPPER
            End If
            ' Any type other than Numeric loses decimal places and negative numbers; Numeric keeps
            ' them and has spaces and special characters switched off instead.
            If mDataType <> eDataType.Numeric Then
                mDecPlaces = 0
                mAllowNegative = False
            ElseIf mDataType <> eDataType.Char Or mDataType <> eDataType.AlphaNumeric Then
                'AllowSpaces must be turned off if integer
                mAllowSpaces = False
                mAllowSplChars = False
            End If
            ' Numbers and dates are right-aligned.
            If mDataType = eDataType.Numeric Or mDataType = eDataType.DigitsOnly Or mDataType = eDataType.Dates Then
                Me.TextAlign = eAlignment.RightJustify
            End If
            ' Setting Dates switches default date parts back on, so blank parts take today's
            ' values in OnValidating.
            If mDataType = eDataType.Dates Then
                mAllowDefaultDate = True
            End If
        End Set
    End Property

    Const m_def_FieldName As String = ""
    Dim mFieldName As String = m_def_FieldName
    Public Property FieldName() As String
        Get
            Return mFieldName
        End Get
        Set(ByVal mvarValue As String)
            mFieldName = mvarValue
        End Set
    End Property

    ''' <summary>
    ''' Drives the blank template built in OnEnter, the digit positions in DigitOKatthisPos and
    ''' isDateDigit, and the part positions read by GetDateValue.
    ''' </summary>
    Const m_def_DateMask As String = "dd/mm/yyyy"
    Dim mDateMask As String = m_def_DateMask
    Public Property DateMask() As String
        Get
            Return mDateMask
        End Get
        Set(ByVal mvarValue As String)
            mDateMask = mvarValue
        End Set
    End Property

    Const m_def_SaveData As Boolean = True
    Dim mSaveData As Boolean = m_def_SaveData
    Public Property SaveData() As Boolean
        Get
            Return mSaveData
        End Get
        Set(ByVal value As Boolean)
            mSaveData = value
        End Set
    End Property

    Const m_def_MaintainState As Boolean = True
    Dim mMaintainState As Boolean = m_def_MaintainState
    Public Property MaintainState() As Boolean
        Get
            Return mMaintainState
        End Get
        Set(ByVal mvarValue As Boolean)
            mMaintainState = mvarValue
        End Set
    End Property

    Const m_def_DefaultText As String = ""
    Dim mDefaultText As String = m_def_DefaultText
    Public Property DefaultText() As String
        Get
            Return mDefaultText
        End Get
        Set(ByVal value As String)
            mDefaultText = value
            ' Goes through the Text setter, which shows the default, or the inline label when the
            ' default is empty, and may validate as described there.
            If mDefaultText = String.Empty Then
                Text = mInlineLabel
            Else
                Text = mDefaultText
            End If
        End Set
    End Property

    Const m_def_InlineLabel As String = ""
    Dim mInlineLabel As String = m_def_InlineLabel
    Public Property InlineLabel() As String
        Get
            Return mInlineLabel
        End Get
        Set(ByVal mvarValue As String)
            mInlineLabel = mvarValue
            ' The label is shown at once only when no DefaultText competes for the empty field.
            If mDefaultText = String.Empty Then
                MyBase.Text = mInlineLabel
            End If
        End Set
    End Property

    Const m_def_ValidKeys As String = ""
    Dim mValidKeys As String = m_def_ValidKeys
    Public Property ValidKeys() As String
        Get
            Return mValidKeys
        End Get
        Set(ByVal mvarValue As String)
            mValidKeys = mvarValue
        End Set
    End Property

    ''' <summary>
    ''' Parallel to ValidKeys: typing the i-th character of ValidKeys in a Char field replaces the
    ''' text with entry i, so it needs at least as many entries as ValidKeys has characters.
    ''' </summary>
    Dim mValidKeysData() As String
    Public Property ValidKeysData() As String()
        Get
            Return mValidKeysData
        End Get
        Set(ByVal mvarValue As String())
            mValidKeysData = mvarValue
        End Set
    End Property

    ''' <summary>
    ''' Colours can't be Const, so the defaults are held in plain fields.
    ''' </summary>
    Dim m_def_LockedColor As Color = Color.FromArgb(255, 190, 222, 223)
    Dim mLockedColor As Color = m_def_LockedColor
    Public Property LockedColor() As Color
        Get
            Return mLockedColor
        End Get
        Set(ByVal mvarValue As Color)
            mLockedColor = mvarValue
        End Set
    End Property

    Dim m_def_DisabledColor As Color = Color.FromArgb(255, 221, 221, 221)
    Dim mDisabledColor As Color = m_def_DisabledColor
    Public Property DisabledColor() As Color
        Get
            Return mDisabledColor
        End Get
        Set(ByVal mvarValue As Color)
            mDisabledColor = mvarValue
        End Set
    End Property

    Dim m_def_LockedForeColor As Color = Color.FromArgb(255, 0, 0, 255)
    Dim mLockedForeColor As Color = m_def_LockedForeColor
    Public Property LockedForeColor() As Color
        Get
            Return mLockedForeColor
        End Get
        Set(ByVal mvarValue As Color)
            mLockedForeColor = mvarValue
        End Set
    End Property

    Dim m_def_MustFillColor As Color = Color.FromArgb(255, 191, 227, 247)
    Dim mMustFillColor As Color = m_def_MustFillColor
    Public Property MustFillColor() As Color
        Get
            Return mMustFillColor
        End Get
        Set(ByVal mvarValue As Color)
            mMustFillColor = mvarValue
        End Set
    End Property

    Dim m_def_GotFocusColor As Color = Color.FromArgb(255, 192, 255, 255)
    Dim mGotFocusColor As Color = m_def_GotFocusColor
    Public Property GotFocusColor() As Color
        Get
            Return mGotFocusColor
        End Get
        Set(ByVal mvarValue As Color)
            mGotFocusColor = mvarValue
        End Set
    End Property

    Dim m_def_LostFocusColor As Color = Color.FromArgb(255, 220, 240, 255)
    Dim mLostFocusColor As Color = m_def_LostFocusColor
    Public Property LostFocusColor() As Color
        Get
            Return mLostFocusColor
        End Get
        Set(ByVal mvarValue As Color)
            mLostFocusColor = mvarValue
        End Set
    End Property

    Const m_def_Alignment As Integer = 0
    Dim mAlignment As Integer = m_def_Alignment
    Public Property Alignment() As Integer
        Get
            Return mAlignment
        End Get
        Set(ByVal mvarValue As Integer)
            mAlignment = mvarValue
        End Set
    End Property

    Const m_def_Appearance As Integer = 0
    Dim mAppearance As Integer = m_def_Appearance
    Public Property Appearance() As Integer
        Get
            Return mAppearance
        End Get
        Set(ByVal mvarValue As Integer)
            mAppearance = mvarValue
        End Set
    End Property

    Const m_def_BorderStyle As Integer = 1
    Dim mBorderStyle As Integer = m_def_BorderStyle
    Public Property BorderStyle1() As Integer
        Get
            Return mBorderStyle
        End Get
        Set(ByVal mvarValue As Integer)
            mBorderStyle = mvarValue
        End Set
    End Property

    Const m_def_PopUpKey As Integer = 0
    Dim mPopUpKey As Integer = m_def_PopUpKey

    Const m_def_AssocCtl As String = ""
    Dim mAssocCtl As String = m_def_AssocCtl
    Public Property AssocCtl() As String
        Get
            Return mAssocCtl
        End Get
        Set(ByVal mvarValue As String)
            mAssocCtl = mvarValue
        End Set
    End Property

    Const m_def_RangeMin As Integer = 0
    Dim mRangeMin As Double = m_def_RangeMin
    Public Property RangeMin() As Double
        Get
            Return mRangeMin
        End Get
        Set(ByVal mvarValue As Double)
            mRangeMin = mvarValue
            ' A nonzero bound forces Required on, and the Required setter then refuses to turn it
            ' off while either bound is nonzero; 0 means no bound here and in OnValidating.
            If mRangeMin <> 0 AndAlso Required = False Then
                'If min range value is given Required must be true
                Required = True
            End If
        End Set
    End Property

    Const m_def_RangeMax As Integer = 0
    Dim mRangeMax As Double = m_def_RangeMax
    Public Property RangeMax() As Double
        Get
            Return mRangeMax
        End Get
        Set(ByVal mvarValue As Double)
            mRangeMax = mvarValue
            If mRangeMax <> 0 AndAlso Required = False Then
                'If max range value is given Required must be true
                Required = True
            End If
        End Set
    End Property

    Const m_def_Persist As Boolean = False
    Dim mPersist As Boolean = m_def_Persist
    Public Property Persist() As Boolean
        Get
            Return mPersist
        End Get
        Set(ByVal mvarValue As Boolean)
            mPersist = mvarValue
        End Set
    End Property

    Const m_def_DecPlaces As Integer = 2
    ''' <summary>
    ''' Read by isNumericKey: 0 refuses the decimal point outright.
    ''' </summary>
    Dim mDecPlaces As Short = m_def_DecPlaces
    Public Property DecimalPlaces() As Short
        Get
            Return mDecPlaces
        End Get
        Set(ByVal mvarValue As Short)
            mDecPlaces = mvarValue
        End Set
    End Property

    Const m_def_AllowNegative As Boolean = False
    Dim mAllowNegative As Boolean = m_def_AllowNegative
    ''' <summary>
    ''' A minus sign is accepted only at caret position 0 and only when this is set.
    ''' </summary>
    Public Property AllowNegative() As Boolean
        Get
            Return mAllowNegative
        End Get
        Set(ByVal mvarValue As Boolean)
            mAllowNegative = mvarValue
        End Set
    End Property

    Const m_def_AllowSplChars As Boolean = False
    Dim mAllowSplChars As Boolean = m_def_AllowSplChars
    Public Property AllowSplChars() As Boolean
        Get
            Return mAllowSplChars
        End Get
        Set(ByVal value As Boolean)
            mAllowSplChars = value
        End Set
    End Property

    ''' <summary>
    ''' Decides spaces for AlphaOnly and AlphaNumeric whatever the character pattern would say.
    ''' </summary>
    Const m_def_AllowSpaces As Boolean = True
    Dim mAllowSpaces As Boolean = m_def_AllowSpaces
    Public Property AllowSpaces() As Boolean
        Get
            Return mAllowSpaces
        End Get
        Set(ByVal value As Boolean)
            mAllowSpaces = value
        End Set
    End Property

    Const m_def_AllowDefaultDate As Boolean = True
    Dim mAllowDefaultDate As Boolean = m_def_AllowDefaultDate
    Public Property AllowDefaultDate() As Boolean
        Get
            Return mAllowDefaultDate
        End Get
        Set(ByVal mvarValue As Boolean)
            mAllowDefaultDate = mvarValue
        End Set
    End Property

    Const m_def_Required As Boolean = True
    Dim mRequired As Boolean = m_def_Required
    Public Property Required() As Boolean
        Get
            Return mRequired
        End Get
        Set(ByVal mvarValue As Boolean)
            ' Setting True always sticks; setting False is ignored while RangeMin or RangeMax is
            ' nonzero, e.g. after RangeMin = 5 the field stays required.
            If Not (mvarValue = False AndAlso (mvarValue = True OrElse mRangeMax <> 0 OrElse mRangeMin <> 0)) Then
                mRequired = mvarValue
            End If
        End Set
    End Property

    Const m_def_TabOnReturnKey As Boolean = True
    Dim mTabOnReturnKey As Boolean = m_def_TabOnReturnKey
    Public Property TabOnReturnKey() As Boolean
        Get
            Return mTabOnReturnKey
        End Get
        Set(ByVal mvarValue As Boolean)
            mTabOnReturnKey = mvarValue
        End Set
    End Property

    Const m_def_Editable As Boolean = True
    Dim mEditable As Boolean = m_def_Editable
    ''' <summary>
    ''' Locking swaps in the locked colours and makes isValid refuse every character; unlocking
    ''' restores the colours captured in the constructor.
    ''' </summary>
    Public Property Editable() As Boolean
        Get
            Return mEditable
        End Get
        Set(ByVal mvarValue As Boolean)
            mEditable = mvarValue
            If mvarValue = False Then
                MyBase.BackColor = mLockedColor
                MyBase.ForeColor = mLockedForeColor
            Else
                MyBase.BackColor = mBackColor
                MyBase.ForeColor = mForeColor
            End If
        End Set
    End Property

    Const m_def_ValidData As Boolean = False
    Dim mValidData As Boolean = m_def_ValidData
    Public Property ValidData() As Boolean
        Get
            ' A field that is not required always reports valid; otherwise this is the outcome of
            ' the last OnValidating run, False until one has run.
            Return (mRequired = False OrElse mValidData)
        End Get
        Set(ByVal mvarValue As Boolean)
            mValidData = mvarValue
        End Set
    End Property

    ''' <summary>
    ''' Chooses in OnValidating between rewriting the date through DateSerial and refusing an
    ''' invalid date with a message box.
    ''' </summary>
    Const m_def_AutoCorrectDates As Boolean = True
    Dim m_bAutoCorrectDates As Boolean = m_def_AutoCorrectDates
    Public Property AutoCorrectDates() As Boolean
        Get
            Return m_bAutoCorrectDates
        End Get
        Set(ByVal value As Boolean)
            m_bAutoCorrectDates = value
        End Set
    End Property

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Pasted text meets the same per-character rules as typing; all other messages go to the
        ' base control, and a paste with no text on the clipboard does nothing.
        If m.Msg = WM_PASTE Then
            If Clipboard.GetDataObject().GetDataPresent(DataFormats.Text) Then
                Dim sTxt As String = CType(Clipboard.GetDataObject().GetData(DataFormats.Text), String)
                Dim sData As String = String.Empty
                ' Each character is put in at the caret once it passes, so the next one is checked
                ' against the text as typing would leave it: a second point or sign is refused.
                ' The text and selection from before are then restored for the steps below.
                Dim sBefore As String = MyBase.Text, nSelStart As Integer = Me.SelectionStart, nSelLength As Integer = Me.SelectionLength
                For Ctr As Integer = 0 To sTxt.Length - 1
                    If isValid(sTxt.Substring(Ctr, 1)) Then
                        sData += sTxt.Substring(Ctr, 1)
                        Me.SelectedText = sTxt.Substring(Ctr, 1)
                    End If
                Next
                ' The loop's insertions are only a trial; once the old text and selection are
                ' back, the accepted characters in sData are spliced in below.
                If sData <> String.Empty Then MyBase.Text = sBefore : Me.SelectionStart = nSelStart : Me.SelectionLength = nSelLength
                Dim nCurPos As Integer = Me.SelectionStart
                Dim sVal As String = Me.Text
                ' E.g. Numeric with 2 decimal places, text "12", caret at the end, pasting
                ' "3.4.5": the second point is refused, sData is "3.45" and the text becomes
                ' "123.45".
                sVal = sVal.Substring(0, nCurPos) + sData + sVal.Substring(nCurPos + Me.SelectionLength)
                ' The result is cut to MaxLength, which can drop pasted characters from the end.
                If sVal.Length > Me.MaxLength Then sVal = sVal.Substring(0, Me.MaxLength)
                ' Assigned through the Text setter, so a blank result shows the inline label and a
                ' required field is validated.
                Me.Text = sVal
                Me.SelectionStart = nCurPos + sData.Length
            End If
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        ' Selecting everything lets typing replace the whole value. The base method isn't called;
        ' the shadowed GotFocus event is raised instead.
        Me.SelectionStart = 0
        Me.SelectionLength = Me.Text.Length
        Me.BackColor = IIf(mEditable, mGotFocusColor, mLockedColor)
        If mEditable Then
            Me.ForeColor = mForeColor
        Else
            MyBase.ForeColor = mLockedForeColor
        End If

        If MyBase.Text = mInlineLabel Then MyBase.Text = ""

        RaiseEvent GotFocus(Me, e)
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Enter moves to the next control by sending a Tab key when TabOnReturnKey is set.
        If e.KeyCode = Keys.Enter And mTabOnReturnKey = True Then
            e.Handled = True
            SendKeys.Send("{tab}")
        ElseIf mDataType = eDataType.Dates Then
            If e.KeyCode = Keys.Delete Or e.KeyCode = Keys.Back Then
                ' With a selection, Delete and Backspace blank its digits but keep separators,
                ' e.g. selecting all of "12/05/2024" leaves "  /  /    ".
                If Me.SelectionLength > 0 Then
                    Dim cPos As Integer = Me.SelectionStart
                    Dim cSep As Char = GetSep(Text)
                    For Ctr = Me.SelectionStart To Me.SelectionStart + Me.SelectionLength - 1
                        If aDate(Ctr) <> cSep Then aDate(Ctr) = " "
                    Next
                    e.Handled = True
                    MyBase.Text = New String(aDate)
                    Me.SelectionStart = cPos
                Else
                    Dim nCurPos As Short
                    ' Delete acts on the character at the caret and Backspace on the one before
                    ' it, clamped to the array.
                    nCurPos = IIf(e.KeyCode = Keys.Delete, Me.SelectionStart, Me.SelectionStart - 1)
                    If nCurPos < 0 Then nCurPos = 0
                    If nCurPos > aDate.Length - 1 Then nCurPos = aDate.Length - 1
                    e.Handled = True
                    Dim nPos As Short = nCurPos
                    Dim sStr As String = GetSep(Text)
                    ' On a separator, the digit just left of it is removed instead.
                    If Mid(Text, nCurPos + 1, 1) = sStr Then
                        nCurPos = nCurPos - 1
                        nPos = nPos - 1
                    End If
                    ' The gap closes within the current part only: characters up to the next
                    ' separator shift left and the last becomes a blank. E.g. "12/05/2024" with
                    ' Backspace at caret 4 gives "12/5 /2024" and the caret goes to 3.
                    If Mid(Text, nCurPos + 1, 1) <> sStr Then
                        If nCurPos < UBound(aDate) Then
                            Do While nCurPos < UBound(aDate)
                                If aDate(nCurPos + 1) <> sStr Then
                                    aDate(nCurPos) = aDate(nCurPos + 1)
                                    nCurPos = nCurPos + 1
                                    If nCurPos >= UBound(aDate) Then Exit Do
                                Else
                                    Exit Do
                                End If
                            Loop
                        End If
                        aDate(nCurPos) = " "
                    End If
                    MyBase.Text = New String(aDate)
                    Me.SelectionStart = nPos
                End If
            ElseIf e.KeyCode = Keys.Right Or e.KeyCode = Keys.Left Or e.KeyCode = Keys.Home Or e.KeyCode = Keys.End Or e.KeyCode <= Keys.Escape Then
                'Navigation and control keys are ignored
            ElseIf e.KeyCode = Keys.OemMinus Or e.KeyCode = Keys.OemPeriod Or e.KeyCode = Keys.OemQuestion Or (e.Shift = True AndAlso e.KeyCode = Keys.D8) Or e.KeyCode = Keys.Divide Or e.KeyCode = Keys.Decimal Then
                ' A separator key pads the part being typed with leading zeros: characters up to
                ' the next separator move right and zeros fill in behind. E.g. "1 /  /    " with
                ' the caret at 1 becomes "01/  /    " and the caret jumps to 3, the month's start;
                ' at caret 0 nothing happens.
                Dim nCurPos As Short = Me.SelectionStart - 1
                Dim sStr As String = GetSep(Text)
                If nCurPos >= 0 AndAlso nCurPos < UBound(aDate) Then
                    Do Until nCurPos >= UBound(aDate)
                        If aDate(nCurPos + 1) <> sStr Then
                            aDate(nCurPos + 1) = aDate(nCurPos)
                            aDate(nCurPos) = "0"
                            nCurPos += 1
                        Else
                            Exit Do
                        End If
                    Loop
                    Text = New String(aDate)
                    Me.SelectionStart = nCurPos + 2
                End If
            Else
                Dim aKey As Object = e.KeyCode
                ' Numpad digit key codes sit 48 above the top-row ones, so subtracting 48 yields
                ' the character codes of '0' to '9'; keys that map to no digit are swallowed.
                If (e.KeyCode >= Keys.NumPad0) And (e.KeyCode <= Keys.NumPad9) Then aKey = aKey - 48 'numpad keys pressed
                If isDigit(Chr(aKey)) Then
                    ' Past the end of the mask no more digits are accepted.
                    If Me.SelectionStart < Len(mDateMask) Then
                        ' Typing over a selection first blanks it, as Delete does, then the digit
                        ' goes in at the selection's start.
                        If Me.SelectionLength > 0 Then
                            Dim cPos As Integer = Me.SelectionStart
                            Dim cSep As Char = GetSep(Text)
                            For Ctr = Me.SelectionStart To Me.SelectionStart + Me.SelectionLength - 1
                                If aDate(Ctr) <> cSep Then aDate(Ctr) = " "
                            Next
                            e.Handled = True
                            MyBase.Text = New String(aDate)
                            Me.SelectionStart = cPos
                        End If
                        DigitOKatthisPos(Chr(aKey))
                        e.Handled = True
                    Else    'Max allowance for date reached
                        e.Handled = True
                    End If
                Else
                    e.Handled = True
                End If
            End If
        Else
            'KeyDown events fire when you bring focus. So
            'setting focus and tabbing on a field with Editable = False fires OnKeyDown
            If mEditable = False AndAlso e.KeyCode = Keys.Delete Then e.Handled = True
        End If
        RaiseEvent KeyDown(Me, e)
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim nKey As Integer = Asc(e.KeyChar)
        ' Codes above 26 are typed characters and must pass isValid, after which ValidateCase
        ' swaps in the cased character. Codes 1 to 26, such as Backspace and Ctrl combinations,
        ' pass through except in date fields, where OnKeyDown has done the work, and Backspace in
        ' a locked field.
        If nKey > 26 Then
            If isValid(e.KeyChar) Then
                e.KeyChar = ValidateCase(e.KeyChar)
            Else
                e.Handled = True
            End If
        ElseIf mDataType = eDataType.Dates OrElse (Asc(e.KeyChar) = Keys.Back AndAlso Not mEditable) Then
            'Date editing is done in OnKeyDown; backspace is suppressed when the field is not editable
            e.Handled = True
        End If
        RaiseEvent KeyPress(Me, e)
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        RaiseEvent KeyUp(Me, e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        ' A required field keeps MustFillColor after leaving, even when filled.
        MyBase.BackColor = IIf(mEditable, IIf(mRequired, mMustFillColor, mLostFocusColor), mLockedColor)
        If mEditable Then
            Me.ForeColor = mForeColor
        Else
            MyBase.ForeColor = mLockedForeColor
        End If

        ' An empty field gets DefaultText back, or the inline label when there is no default.
        If Me.Text = String.Empty Then Text = IIf(mDefaultText = String.Empty, mInlineLabel, mDefaultText).ToString

        RaiseEvent LostFocus(Me, e)
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        If mDataType = eDataType.Dates Then
            ReDim aDate(mDateMask.Length - 1)
            ' An empty or default text becomes the mask with its letters blanked, e.g.
            ' "dd/mm/yyyy" gives "  /  /    ". Me.Text reads "" while the inline label shows, so a
            ' labelled field counts as empty.
            If Me.Text = "" Or Me.Text = Me.DefaultText Then Text = Replace(Replace(Replace(Replace(mDateMask, "d", " "), "m", " "), "y", " "), "M", " ")
            ' aDate takes the text's own length here, replacing the array sized just above.
            aDate = Text.ToCharArray()
        End If

        RaiseEvent Enter(Me, e)
    End Sub

    'Events
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        RaiseEvent MouseDown(Me, e)
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        ' Any edit clears the error icon until the next validation.
        erpShowError.SetError(Me, "")
        MyBase.OnTextChanged(e)
    End Sub

    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        If DataType = eDataType.Dates Then
            ' Reads fixed positions: day 0–1, month 3–4, year 6–9. The text must follow the
            ' dd/mm/yyyy layout whatever DateMask says. A blank, missing or non-numeric part reads
            ' as 0, so a shorter text such as a two-digit year's does not throw.
            Dim iDD As Integer = Conv2Int(Mid(Text, 1, 2).Trim)
            ' E.g. "  /03/    " with AllowDefaultDate becomes today's day and year in month 3.
            If iDD = 0 AndAlso mAllowDefaultDate Then iDD = Now.Day
            Dim iMon As Integer = Conv2Int(Mid(Text, 4, 2).Trim)
            If iMon = 0 AndAlso mAllowDefaultDate Then iMon = Now.Month
            Dim iYY As Integer = Conv2Int(Mid(Text, 7, 4).Trim)
            If iYY = 0 AndAlso mAllowDefaultDate Then iYY = Now.Year
            ' DateSerial rolls overflow forward, so 31/02/2007 comes out as 03/03/2007 because
            ' February 2007 has 28 days.
            If m_bAutoCorrectDates Then
                'An out-of-range date such as 31/02/2007 rectifies itself,
                'so no message box is needed
                Text = (DateSerial(iYY, iMon, iDD)).ToString("dd/MM/yyyy")
            Else
                ' An untouched blank mask is not checked. A month outside 1 to 12, which
                ' GetShortMonth can't name, is left out, so the date is refused.
                If Text <> Replace(Replace(Replace(Replace(mDateMask, "d", " "), "m", " "), "y", " "), "M", " ") Then
                    ' Builds e.g. "31/Feb/2007" with the culture's short month name, so IsDate
                    ' judges the day against that month's real length.
                    Dim sDate As Object = iDD.ToString("00") & "/" & If(iMon >= 1 AndAlso iMon <= 12, GetShortMonth(iMon), "") & "/" & iYY.ToString("#")
                    If Not IsDate(sDate) Then
                        MsgBox("Invalid Date")
                        e.Cancel = True
                    End If
                End If
            End If
        End If

        If DataType = eDataType.IPAddr Then
            Try
                ' Empty text passes every pattern check below; the blank check for Required sits
                ' only in the last branch, which Dates and the types not listed here reach.
                If Text <> String.Empty AndAlso Not IPAddressPattern.IsMatch(Text) Then
                    ' The message starts with the control's Name with "xtb" removed.
                    erpShowError.SetError(Me, Me.Name.Replace("xtb", "") + ": Improper IP Address")
                    e.Cancel = True
                Else
                    erpShowError.SetError(Me, "")
                End If
            Catch ex As Exception
                e.Cancel = True
            End Try
        ElseIf DataType = eDataType.eMail Then
            Try
                If Text <> String.Empty AndAlso Not EMailIDPattern.IsMatch(Text) Then
                    erpShowError.SetError(Me, Me.Name.Replace("xtb", "") + ": Improper EMail ID")
                    e.Cancel = True
                Else
                    erpShowError.SetError(Me, "")
                End If
            Catch ex As Exception
                e.Cancel = True
            End Try
        ElseIf DataType = eDataType.PAN Then
            Try
                If Text <> String.Empty AndAlso Not PANPattern.IsMatch(Text) Then
                    erpShowError.SetError(Me, Me.Name.Replace("xtb", "") + ": Invalid PAN")
                    e.Cancel = True
                Else
                    erpShowError.SetError(Me, "")
                End If
            Catch ex As Exception
                e.Cancel = True
            End Try
        ElseIf DataType = eDataType.ServTax Then
            Try
                If Text <> String.Empty AndAlso Not STaxPattern.IsMatch(Text) Then
                    erpShowError.SetError(Me, Me.Name.Replace("xtb", "") + ": Invalid Service Tax No")
                    e.Cancel = True
                Else
                    erpShowError.SetError(Me, "")
                End If
            Catch ex As Exception
                e.Cancel = True
            End Try
        ElseIf DataType = eDataType.Cin Then
            Try
                If Text <> String.Empty AndAlso Not CINPattern.IsMatch(Text) Then
                    erpShowError.SetError(Me, Me.Name.Replace("xtb", "") + ": Invalid CIN")
                    e.Cancel = True
                Else
                    erpShowError.SetError(Me, "")
                End If
            Catch ex As Exception
                e.Cancel = True
            End Try
        ElseIf DataType = eDataType.DigitsOnly OrElse DataType = eDataType.Numeric Then
            ' Non-numeric or empty text reads as 0 through Conv2Dbl, so with RangeMin = 5 a blank
            ' field fails; a bound of 0 is skipped.
            If mRangeMin <> 0 AndAlso Conv2Dbl(Text) < mRangeMin Then
                erpShowError.SetError(Me, Me.Name.Replace("xtb", "") + ": Cannot be less than " + mRangeMin.ToString)
                e.Cancel = True
            ElseIf mRangeMax <> 0 AndAlso Conv2Dbl(Text) > mRangeMax Then
                erpShowError.SetError(Me, Me.Name.Replace("xtb", "") + ": Cannot be greater than " + mRangeMax.ToString)
                e.Cancel = True
            Else
                erpShowError.SetError(Me, "")
            End If
        Else
            Try
                If mRequired AndAlso Trim(Text) = "" Then
                    erpShowError.SetError(Me, Me.Name.Replace("xtb", "") + " cannot be blank")
                    e.Cancel = True
                Else
                    erpShowError.SetError(Me, "")
                End If
            Catch ex As Exception
                e.Cancel = True
            End Try
        End If

        ' Parsed as an assignment of the comparison: mValidData becomes True exactly when nothing
        ' cancelled.
        mValidData = e.Cancel = False

        RaiseEvent Validating(Me, e)
    End Sub
#Region "Date formatting functions"
    Private Function GetShortMonth(ByVal iMon As Integer) As String
        ' Gives the abbreviated month name in the current culture; a month outside 1 to 12 throws,
        ' so the caller checks the range first.
        Dim sDt As New Date(1, iMon, 1)
        Return sDt.ToString("MMM")
    End Function
#End Region

    Public Sub ShowError(ByVal sErrMsg As String)
        ' Lets outside code put its own message on the error icon; the next text change clears it.
        erpShowError.SetError(Me, sErrMsg)
    End Sub

    Public Function GetDateValue() As Date
        Dim dDate As Date
        ' Each part is read at the positions its letters take in DateMask, e.g. mask "dd/mm/yyyy"
        ' with text "05/11/2023" gives 5 November 2023. A mask with both m and M uses the M
        ' positions, and other data types return the default Date.
        If mDataType = eDataType.Dates Then
            Dim iYear As Integer = GetInt("y"c)
            Dim iMonth As Integer
            If mDateMask.Contains("m") Then iMonth = GetInt("m"c)
            If mDateMask.Contains("M") Then iMonth = GetInt("M"c)
            Dim iDay As Integer = GetInt("d"c)
            dDate = DateSerial(iYear, iMonth, iDay)
        Else
        End If
        Return dDate
    End Function

    Private Function GetInt(ByVal sChar As Char) As Integer
        GetInt = Nothing
        ' Takes the span from the first to the last occurrence of the letter in the mask, so the
        ' letters must be contiguous and the text must hold digits there; a letter absent from the
        ' mask gives 0.
        If mDateMask.Contains(sChar) Then
            Dim nStart As Integer = mDateMask.IndexOf(sChar)
            Dim nEnd As Integer = mDateMask.LastIndexOf(sChar)
            GetInt = CInt(Text.Substring(nStart, nEnd - nStart + 1))
        Else
        End If
    End Function


    Private Function isValid(ByVal sChar As Char) As Boolean
        ' Gate for every typed or pasted character; a locked field refuses all of them.
        If Not mEditable Then
            isValid = False
        Else
            If mDataType = eDataType.Char Then 'disallows digits
                isValid = CheckChar(sChar)
            ElseIf mDataType = eDataType.AlphaOnly Then
                isValid = isAlpha(sChar)
            ElseIf mDataType = eDataType.AlphaNumeric Then
                isValid = isAlphaNumeric(sChar)
            ElseIf mDataType = eDataType.Numeric Then
                isValid = isNumericKey(sChar)
            ElseIf mDataType = eDataType.DigitsOnly Then
                isValid = isDigit(sChar)
            ElseIf mDataType = eDataType.Dates Then
                'Date Entry is completely done in OnKeyDown
                isValid = False
            ElseIf mDataType = eDataType.CharMonth Then
                'Month entry is completed by MonthKey
                MonthKey(sChar)
                ' Returning False keeps the key itself out; MonthKey has already replaced the
                ' text.
                isValid = False
            ElseIf mDataType = eDataType.Telephone Then
                ' Digits plus space, comma, hyphen, slash and brackets.
                isValid = isDigit(sChar) Or InStr(" ,-/()", sChar) > 0
            ElseIf mDataType = eDataType.PinCode Then
                ' Room for a digit while fewer than six remain once the selection is replaced, so a
                ' seventh digit is refused wherever the caret is.
                isValid = isDigit(sChar) And Text.Length - Me.SelectionLength < 6
            ElseIf mDataType = eDataType.eMail Then
                isValid = isEmailKey(sChar)
            ElseIf mDataType = eDataType.IPAddr Then
                isValid = isIPAddressKey(sChar)
            ElseIf mDataType = eDataType.PAN OrElse mDataType = eDataType.ServTax OrElse mDataType = eDataType.Cin Then
                isValid = isPANKey(sChar)
            ElseIf mDataType = eDataType.Mixed OrElse mDataType = eDataType.None Then
                isValid = True 'Let everything be
            Else
            End If
        End If
    End Function

    'On KeyPress Returns value if passes
    Private Function ValidateCase(ByVal sChar As Char) As Char
        ' Called only from OnKeyPress, once the character has passed isValid.
        If mCaseType = eCaseType.UPPER Then
            Return sChar.ToString.ToUpper
        ElseIf mCaseType = eCaseType.lower Then
            Return sChar.ToString.ToLower
        ElseIf mCaseType = eCaseType.Proper Then
            Return TxtMkProper(sChar)
        ElseIf mCaseType = eCaseType.Sentence Then
            Return TxtMkSentence(sChar)
        Else
            Return sChar
        End If
    End Function

    Private Function isChar(ByVal sChar As Char) As Boolean
        'Any character that is not a digit
        isChar = Not isDigit(sChar)
    End Function

    Private Function isAlpha(ByVal sChar As Char) As Boolean
        ' Plain ASCII letters, or with AllowSplChars anything but a digit or whitespace; a space
        ' follows AllowSpaces either way.
        Dim sRegEx As String = "[a-zA-Z]"
        If mAllowSplChars Then
            sRegEx = "[^\d\s]"
        End If
        Return IIf(sChar = " ", mAllowSpaces, System.Text.RegularExpressions.Regex.IsMatch(sChar, sRegEx))
    End Function

    Private Function isAlphaNumeric(ByVal sChar As Char) As Boolean
        ' \w takes letters, digits and underscore; with AllowSplChars, "." takes any character but
        ' a newline.
        Dim sRegEx As String = "\w"
        '"." anything allowed
        If mAllowSplChars Then sRegEx = "."
        Return IIf(sChar = " ", mAllowSpaces, System.Text.RegularExpressions.Regex.IsMatch(sChar, sRegEx))
    End Function

    Private Function isNumericKey(ByVal sChar As Char) As Boolean
        ' Judges one character against the current text and caret as if it were inserted there;
        ' nDecPos is the 1-based position of an existing point, 0 when there is none.
        Dim nDecPos As Short = InStr(Me.Text, ".")
        'Check the sign of the number
        If sChar = "-"c Then
            Return mAllowNegative And Me.SelectionStart = 0
        ElseIf sChar = "."c Then		'decimal point
            If Me.SelectionLength = 0 Then
                ' A point needs decimals allowed, no point yet, and at most DecPlaces characters
                ' after the caret: with 2 places, "12345" takes a point at caret 3, giving
                ' "123.45", but not at caret 2.
                Return mDecPlaces > 0 And nDecPos = 0 And Text.Length - Me.SelectionStart <= mDecPlaces
            Else
                ' The same with the selection replaced: a point elsewhere must be inside it.
                Return mDecPlaces > 0 And (nDecPos = 0 Or InStr(Mid(Text, Me.SelectionStart + 1, Me.SelectionLength), ".") > 0) And Text.Length - Me.SelectionStart - Me.SelectionLength <= mDecPlaces
            End If
        ElseIf nDecPos > 0 Then
            ' With a point present, a digit is taken when it replaces a selection, the fraction
            ' still has room, or the caret is left of the point: for "1.25" and 2 places, carets 2
            ' and 4 are refused and caret 1 is accepted.
            If (Me.SelectionLength <> 0 OrElse Text.Length - nDecPos < mDecPlaces OrElse Me.SelectionStart < nDecPos) AndAlso System.Text.RegularExpressions.Regex.IsMatch(sChar, "[0-9]") Then
                Return True
            Else
                Return False
            End If
        Else
            Return System.Text.RegularExpressions.Regex.IsMatch(sChar, "[0-9]")
        End If
    End Function

    Private Function isDigit(ByVal sChar As Char) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(sChar, "[0-9]")
    End Function

    Private Function isDateKey(ByVal sChar As Char) As Boolean
        Return isDigit(sChar) Or (Asc(sChar) <= 26) Or Asc(sChar) = 107 Or Asc(sChar) = 109 Or Asc(sChar) = 187 Or Asc(sChar) = 189 Or sChar = "+" Or sChar = "-" Or Asc(sChar) = 38 Or Asc(sChar) = 40
    End Function

    Private Function isEmailKey(ByVal sChar As Char) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(sChar, "[a-zA-Z0-9_\-\.@]")
    End Function

    Private Function isIPAddressKey(ByVal sChar As Char) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(sChar, "[0-9\.]")
    End Function

    Private Function isPANKey(ByVal sChar As Char) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(sChar, "[a-zA-Z0-9]")
    End Function

    Private Function DigitOKatthisPos(ByVal sChar As Char) As Boolean
        'At the date field position where a digit is entered
        Dim nCurPos As Integer = Me.SelectionStart
        If nCurPos >= Len(mDateMask) Then Return False
        ' Only positions holding d, m or y in the mask accept a digit, so a caret on a separator
        ' writes nothing.
        DigitOKatthisPos = InStr("dmy", Mid(mDateMask, nCurPos + 1, 1))
        If DigitOKatthisPos And isDateDigit(sChar) Then
            aDate(nCurPos) = sChar
            MyBase.Text = New String(aDate)
            ' The caret moves one place, or two when the next mask character is a separator: with
            ' "dd/mm/yyyy", a digit at caret 1 leaves the caret at 3.
            If InStr("dmy", Mid(mDateMask, nCurPos + 2, 1)) Then
                Me.SelectionStart = nCurPos + 1
            Else
                Me.SelectionStart = nCurPos + 2
            End If
        End If
    End Function

    Private Function isDateDigit(ByVal sChar As Char) As Boolean
        'Checks if the character is a valid one to be put at the current position
        'Called by DigitOKatthisPos
        Dim lMask() As Char = mDateMask.ToCharArray
        Dim nCurPos As Short
        nCurPos = Me.SelectionStart
        'If we are in the month portion
        If lMask(nCurPos).ToString.ToUpper = "M" Then
            If nCurPos = 0 Then  ' If month is the 1st element, any digit is OK
                isDateDigit = True
                Exit Function
            End If
            ' Second month digit: after 0 only 1 to 9, after 1 only 0 to 2; any other first
            ' character, blank included, refuses it, so a two-digit month stays within 01 to 12.
            If lMask(nCurPos - 1).ToString.ToUpper = "M" Then
                'Second digit of the month depends on the first
                If aDate(nCurPos - 1) = "0" Then
                    isDateDigit = ("123456789".Contains(sChar))
                ElseIf aDate(nCurPos - 1) = "1" Then
                    isDateDigit = ("012".Contains(sChar))
                End If
            Else
                isDateDigit = True
            End If
            'If we are in the day portion
        ElseIf lMask(nCurPos).ToString.ToUpper = "D" Then
            'If 1st digit then allow anything for the day section
            If nCurPos = 0 Then
                isDateDigit = True     'Enter anything in front for it will be corrected in validate
            ElseIf (lMask(nCurPos - 1).ToString.ToUpper = "D") Then
                ' The day branches all accept any digit, e.g. "39" gets through here; a day out of
                ' range is left to OnValidating.
                isDateDigit = ("0123456789".Contains(sChar))
            Else
                isDateDigit = True
            End If
        Else
            ' Year positions take any digit.
            isDateDigit = ("0123456789".Contains(sChar))
        End If
    End Function

    Private Sub MonthKey(ByVal sChar As Char)
        'User Input Filtering for the Month Field
        If isAlpha(sChar) Then
            Dim sMonthName As String, sMon As String
            If Me.SelectionLength > 0 Then
                sMon = Text.Substring(0, Me.SelectionStart) + sChar
            Else
                sMon = Text & sChar
            End If
            sMonthName = FindFirstMonth(sMon)
            If sMonthName <> "" Then
                Text = sMonthName
                Me.SelectionStart = sMon.Length
                Me.SelectionLength = Text.Length - sMon.Length
            End If
        End If
    End Sub

    Private Function FindFirstMonth(ByVal sStr As String) As String
        Dim sTmpMon As String
        FindFirstMonth = ""
        ' Months are tried in calendar order and the first upper-cased name starting with the text
        ' wins, so "JU" gives "JUNE" before "JULY"; no match gives "".
        For iMon As Short = 1 To 12 'Check for month names that start with the typed text
            sTmpMon = cMonth(iMon).ToUpper
            If sTmpMon.StartsWith(sStr.ToUpper) Then Return sTmpMon
        Next
    End Function

    Private Function cMonth(ByVal Data As Object) As String
        'Converts number to month name
        cMonth = ""
        If IsDate(Data) Then
            cMonth = Format(Data, "mmmm")
        ElseIf isNumericKey(CStr(Data)) And (Data >= 1 And Data <= 12) Then
            ' For 1 to 12 the full month name comes from formatting a date in that month with
            ' "MMMM".
            cMonth = Format(DateSerial(2007, Data, 1), "MMMM")
        End If
    End Function


    Private Function TxtMkProper(ByVal sChar As Char) As Char
        'Make 1st letter of all words of the field cap
        If Me.SelectionStart = 0 Then
            sChar = sChar.ToString.ToUpper
        ElseIf InStr(",. ", Mid(Text, Me.SelectionStart, 1)) <> 0 Then
            sChar = sChar.ToString.ToUpper
        End If
        Return sChar
    End Function

    Private Function TxtMkSentence(ByVal sChar As Char) As Char
        'Sentence case field where every sentence begins with a capital
        If Me.SelectionStart = 0 Then
            sChar = sChar.ToString.ToUpper
        ElseIf InStr(".", Mid(Text, Me.SelectionStart, 1)) <> 0 Then
            sChar = sChar.ToString.ToUpper
        ElseIf Me.SelectionStart > 1 Then
            ' Takes the two characters before the caret. Only ". " matches, that is a full stop
            ' followed by a space.
            If InStr(". ", Mid(Text, Me.SelectionStart - 1, 2)) <> 0 Then
                sChar = sChar.ToString.ToUpper
            End If
        End If
        Return sChar
    End Function

    Private Function CheckChar(ByVal sChar As Char) As Boolean
        ' E.g. ValidKeys "YN" with ValidKeysData {"Yes", "No"} turns a typed N into "No"; the
        ' lookup is case-sensitive, and digits are refused in a Char field.
        If isChar(sChar) Then  'Check to see if key is valid
            'In a character data entry field, if Valid Key is pressed then allocate that corresponding value
            If mValidKeys <> "" Then
                If mValidKeys.Contains(sChar) Then
                    Text = mValidKeysData(mValidKeys.IndexOf(sChar))
                    Me.SelectionStart = 0
                    Me.SelectionLength = Text.Length
                    ' The key itself is swallowed, so the allocated text stays, selected.
                    Return False
                End If
            End If
            Return True
        Else
            Return False
        End If
    End Function

#Region "Some general Functionsand Utility functions"
    'Returns the separator used between days, months and years
    Private Function GetSep(ByVal sStr As String) As String
        ' Checked in the order slash, hyphen, point, so the first kind on that list that is
        ' present wins even if another appears earlier in the text; "" when none is found.
        Dim sSeparators() As String = {"/", "-", "."}
        For nCtr As Short = 0 To UBound(sSeparators)
            If sStr.Contains(sSeparators(nCtr)) Then Return (sSeparators(nCtr))
        Next
        Return ""
    End Function

    Private Function Text2Dbl(ByVal sTxt As String) As Double
        'Get the number from a string
        If isNumericKey(CChar(sTxt)) Then
            Return CDbl(sTxt)
        Else
            Return 0D
        End If
    End Function

    Public Function Conv2Int(ByVal value As Object) As Integer
        ' Returns 0 when the value is not numeric or the conversion throws, since a VB function
        ' that ends without Return yields its type's default. CInt rounds halves to even: "2.5"
        ' gives 2, "3.7" gives 4, and "99999999999" overflows and gives 0.
        Try
            If (IsNumeric(value)) Then
                Return CInt(value)
            End If
        Catch e As Exception
        End Try
    End Function

    Public Function Conv2Int16(ByVal value As Object) As Short
        ' Same zero-on-failure pattern as Conv2Int for a Short: "40000" overflows and gives 0.
        Try
            If (IsNumeric(value)) Then
                Return CShort(value)
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Function Conv2Int64(ByVal value As Object) As Long
        Try
            If (IsNumeric(value)) Then
                Return CLng(value)
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Function Conv2Lng(ByVal value As Object) As Long
        Try
            ' Delegates to Conv2Int64, so it follows the same zero-on-failure rule.
            Return Conv2Int64(value)
        Catch ex As Exception
        End Try
    End Function

    Public Function Conv2UInt(ByVal value As Object) As UInteger
        ' A value outside the unsigned range, such as "-1", throws inside and gives 0; the same
        ' holds for the other unsigned conversions below.
        Try
            If (IsNumeric(value)) Then
                Return CUInt(value)
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Function Conv2UShort(ByVal value As Object) As UShort
        Try
            If (IsNumeric(value)) Then
                Return CUShort(value)
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Function Conv2UInt64(ByVal value As Object) As ULong
        Try
            If (IsNumeric(value)) Then
                Return CULng(value)
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Function Conv2ULng(ByVal value As Object) As ULong
        Try
            Return Conv2UInt64(value)
        Catch ex As Exception
        End Try
    End Function

    Public Function Conv2Sng(ByVal value As Object) As Single
        Try
            If (IsNumeric(value)) Then
                Return CSng(value)
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Function Conv2Dbl(ByVal value As Object) As Double
        ' Used by the range check in OnValidating; empty text is not numeric and gives 0.
        Try
            If (IsNumeric(value)) Then
                Return CDbl(value)
            End If
        Catch ex As Exception
        End Try
    End Function
#End Region

End Class
