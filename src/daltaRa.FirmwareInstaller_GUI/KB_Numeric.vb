Public Class KB_Numeric
    Implements Interfaces_VB.iKBText

    Public Event Numeric_Close()
    Public Event NumericLogin()
    Private counter As Integer
    Dim kb As pnl_SimplePanel
    Dim KeyPressed As String
    Dim Entry_note As pnl_SimplePanel
    Dim Entry As TextBox
    ''' <summary>
    ''' The value the keypad opened with; Exit and tapping the text box restore it.
    ''' </summary>
    Dim Entry_Value As String
    Dim EntryRange As pnl_SimplePanel
    ''' <summary>
    ''' A non-zero value switches CheckRange from limit checking to the cycle count.
    ''' </summary>
    Dim ToolVol As Single = 0
    Dim Entry_Units As String
    Dim Entry_Range As String
    Dim MinRange As Single
    Dim MaxRange As Single
    Dim CanBeNegative As Boolean = False
    ''' <summary>
    ''' Indexed by Key values 0 to 17; the array has 21 slots.
    ''' </summary>
    Dim kb_BUT(20) As but_KB_Button
    Dim ChangedCol As Color
    Dim ShiftPressed As Boolean
    Dim Numeric As String = "1234567890."
    Dim HideIt As Boolean
    Dim target As Object
    Dim useAuxText As Boolean
    Dim DataType As Declarations.EntryReplyType
    Dim CtrlParent As Form
    Dim MinVal As String
    Dim MaxVal As String
    Dim AppearDirection As Declarations.eEntryMode
    Dim PreviousOrientation As Orientation
    Dim AppearSpeed As Integer = 2
    ''' <summary>
    ''' The slide distance is split into this many steps.
    ''' </summary>
    Dim AppearSteps As Integer = 15
    Dim Entry_Type As Declarations.EnumDataType
    Dim non_modal As Boolean
    Dim Prev_Entry_Type As Declarations.EnumDataType
    Dim spacer As Integer
    Dim RHeight As Integer ' The row height
    Dim butWidthUnits As Single
    Dim KeySpacer As Integer
    Dim hasAuto As Boolean = False
    Dim activeButton As but_KB_Button = Nothing

    Private Sub Numeric_Activated(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub Numeric_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Finalize()
    End Sub

    Private Sub Numeric_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        End

    End Sub

    Private Sub Numeric_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)

    End Sub
    ''' <summary>
    ''' In non-modal use, losing activation counts as Enter: a value Enter would accept is committed,
    ''' otherwise the opening value is restored, and the form is closed.
    ''' </summary>
    Private Sub KB_Numeric_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        If non_modal Then
            If kb_BUT(16).Locked Then
                Entry.Text = Entry_Value
                DisplayTextOnTarget()
                SysTools.Msg.dialogMessage = ""
            Else
                DoEnter()
            End If
            Me.Close()
        End If
    End Sub

    Private Sub Numeric_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ShowMe()

    End Sub

    ''' <summary>
    ''' Prepares the keypad and must be called before the form is shown, because Load runs ShowMe,
    ''' which reads CtrlParent and AppearDirection set here. range may be "min-max" (any separator
    ''' SetRange knows), may start with "AUTO/" to allow an Auto entry, or may be "ToolVol=n" to
    ''' show a cycle count instead of limits.
    ''' </summary>
    Public Sub Display(ByVal MyParent As Form, _
                       ByVal my_Target As Interfaces_VB.iKBText, _
                       ByVal Aux_Text As Boolean, _
                       ByVal Note As String, _
                       ByVal Value As String, _
                       ByVal range As String, _
                       ByVal Units As String, _
                       Optional ByVal EType As Declarations.EnumDataType = Declarations.EnumDataType.Numeric_Single, _
                       Optional ByVal DispDirection As Declarations.eEntryMode = Declarations.eEntryMode.FromBottom, _
                       Optional ByVal NonModal As Boolean = False)
        ' Double buffering with all painting in WM_PAINT reduces flicker while the form slides.
        Me.SetStyle(ControlStyles.DoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        Entry_Range = range
        non_modal = NonModal
        AppearDirection = DispDirection
        Entry_Type = EType
        Entry_Units = Units

        CtrlParent = MyParent
        ' Must run after Entry_Type is set. It folds the _Neg types into Numeric_Integer or
        ' Numeric_Single and records the sign permission in CanBeNegative, so later code tests
        ' only the plain types.
        Check_CanBeNegative()
        target = my_Target
        useAuxText = Aux_Text
        MinVal = ""
        MaxVal = ""
        ToolVol = 0
        If range <> String.Empty Then
            If InStr(range, "/", CompareMethod.Binary) > 0 Then
                If SysTools.GetSplit(0, range, "/") = "AUTO" Then
                    hasAuto = True
                End If
            End If
            ' For "AUTO/5-25", hasAuto is set above and the range parsed below is "5-25". The
            ' match is case sensitive and removes every "AUTO/".
            range = Replace(range, "AUTO/", "", 1, , CompareMethod.Binary)
        End If

        If range <> "" And range.StartsWith("ToolVol") Then
            Entry_Range = Units
            Dim spl() As String = Split(range, "=")
            ' For example, "ToolVol=250" gives ToolVol 250 and shows only the units. Without "="
            ' or with a non-numeric value after it, CSng throws.
            ToolVol = CSng(spl(1))


        ElseIf Entry_Type = Declarations.EnumDataType.ValidDate Or range = "" Then
            Entry_Range = Units
        ElseIf range <> "" Then
            ' SetRange also fills MinVal and MaxVal. MinVal must be numeric text here, and MaxVal
            ' numeric or empty, because CSng rejects anything else.
            Entry_Range = SetRange(range, Units)
            MinRange = CSng(MinVal)
            If MaxVal <> "" Then
                MaxRange = CSng(MaxVal)
            End If
            ' Equal limits mean no usable range, so only the units are shown; CheckRange skips the
            ' limit test for the same reason.
            If MinVal = MaxVal Then
                Entry_Range = Units
            End If
        End If

        ' Entry_note, Entry, EntryRange and the keys are created only in these branches, and the
        ' lines after the Select use them.
        Select Case AppearDirection
            Case Declarations.eEntryMode.FromBottom, Declarations.eEntryMode.FromTop
                LoadNumeric_Horizontal()
                DrawNumeric_Horizontal()
            Case Declarations.eEntryMode.FromLeft, Declarations.eEntryMode.FromRight
                LoadNumeric_Horizontal()
                DrawNumeric_Horizontal()
        End Select
        Entry_note.Text = Note
        Entry.TextAlign = HorizontalAlignment.Right
        Entry.Text = Value
        Entry_Value = Value
        EntryRange.Text = Entry_Range
        ' The whole text is selected so the first key pressed replaces the initial value instead
        ' of appending to it.
        Me.ActiveControl = Entry
        Entry.SelectionStart = 0
        Entry.SelectionLength = Len(Entry.Text)
        ' Sets the Enter lock and colours for the initial value before any key is pressed.
        CheckRange()
        Entry.Focus()
    End Sub

    Private Sub Check_CanBeNegative()
        CanBeNegative = False
        If Entry_Type = Declarations.EnumDataType.Numeric_Integer_Neg Then
            CanBeNegative = True
            Entry_Type = Declarations.EnumDataType.Numeric_Integer
        ElseIf Entry_Type = Declarations.EnumDataType.Numeric_Single_Neg Then
            CanBeNegative = True
            Entry_Type = Declarations.EnumDataType.Numeric_Single
        End If
    End Sub

    ''' <summary>
    ''' Separators are tried in list order, and the first one giving a non-empty first field wins,
    ''' so "-" is tried before the others. Example: "5-25" with units "mm" gives MinVal "5", MaxVal
    ''' "25" and "Range: 5 - 25 mm".
    ''' </summary>
    Private Function SetRange(ByVal range As String, ByVal units As String) As String
        '
        'This sub sets the valid Minimum, & maximum value ranges
        'typically numeric entries will have something like " 5-25 " entered, this routine
        'reads the first separator char (one of   "-,:|/\_" )
        'and sets the Minimum/maximum values
        '
        Dim mystr As String
        Dim separators() = {"-", ",", ":", "|", "/", "\", "_"}
        Dim i As Integer
        MinVal = ""
        MaxVal = ""
        For i = 0 To separators.Count - 1
            MinVal = Trim(SysTools.GetSplit(0, range, separators(i)))
            If MinVal <> "" Then
                MaxVal = Trim(SysTools.GetSplit(1, range, separators(i)))
                Exit For
            End If
        Next i

        'Does it have both parts of the range
        If MinVal <> "" And MaxVal <> "" Then
            mystr = String.Format("Range: {0} - {1} {2}", _
                                  MinVal, _
                                  MaxVal, _
                                  units)


            'Only the minimum is set
        ElseIf MinVal <> "" Then
            mystr = String.Format("Min Value {0} {1}", _
                                  MinVal, _
                                  units)

        ElseIf MaxVal <> "" Then
            mystr = String.Format("Max Value {0} {1}", _
                                  MaxVal, _
                                  units)
        Else
            mystr = String.Empty
        End If
        Return mystr
    End Function
    '###################################################
    '############ !! Numeric Horizontal functions !! 
    '###################################################
    Private Sub LoadNumeric_Horizontal()
        If kb Is Nothing Then
            Header_New.SetSize_New(Me, False, True, True, False)
            Me.Visible = False
            Me.BackColor = Color.FromArgb(0, 11, 0)
            ' Pixels in the form's own back colour become transparent, so only the panel shows.
            ' The form stays hidden until ShowMe slides it in.
            Me.TransparencyKey = Me.BackColor
            Me.Opacity = 0.95
        End If
    End Sub

    Public Sub DrawNumeric_Horizontal()

        HideIt = True
        ' Controls are built once per instance; later calls only redo the key visibility at the
        ' end.
        If kb Is Nothing Then
            kb = New pnl_SimplePanel
            Prev_Entry_Type = Entry_Type

            '
            ' Force me to be the size of the window i'm contained in
            '
            Me.Left = 0
            Me.Height = sn(142)
            ' Parked at the parent's height, out of view; ShowMe sets the real start position.
            Me.Top = Me.CtrlParent.Height
            Me.Width = CtrlParent.Width - Me.Left * 2
            '
            ' Now the panel i'm containing
            '
            With kb
                .Parent = Me
                Set_SimplePanel_New(kb)
                .ColorFillSolid = Skin.KeyBoard.KB_BackColor
                .Corners = Skin.KeyBoard.KB_Corners
                .Left = 0
                .Top = 0
                .Height = Me.Height
                .Width = Me.Width - .Left * 2
            End With

            'Inner col, row
            Dim col As Integer = kb.Width - kb.Padding.Left - kb.Padding.Right
            Dim row As Integer = kb.Height - kb.Padding.Top - kb.Padding.Bottom
            KeySpacer = sn(4)
            ' Three rows with four spacers between and around them: kb.Height 142 and KeySpacer 4
            ' give (142 - 16) / 3 = 42.
            RHeight = ((kb.Height - (4 * KeySpacer)) / 3)
            ' The width is split into 22 units and a key is 2 units wide, giving 11 key columns (0
            ' to 10). Width 800 and KeySpacer 4 give 36 per unit and 72 per key.
            butWidthUnits = CInt((kb.Width - (KeySpacer * 2)) / 22)
            Entry_note = New pnl_SimplePanel
            With Entry_note
                .Parent = kb
                Set_SimplePanel_New(Entry_note)
                .Padding = New Padding(sn(1), sn(1), sn(1), sn(1))
                .BackColor = kb.ColorFillSolid
                .ForeColor = Color.Black
                .Font = New Font("Calibri", sn(13), FontStyle.Regular)
                .TextAlign = ContentAlignment.MiddleRight
                .Top = KeySpacer
                .Left = KeySpacer
                .Width = kb.Width * 0.495
                .Height = RHeight - (.Top * 2)
                .Text = "The entry note goes here"
                .Text = "Enter new value:"
            End With

            Entry = New System.Windows.Forms.TextBox()
            With Entry
                .Parent = kb
                .Multiline = False
                .BackColor = Color.White
                .Padding = New Padding(sn(1), sn(5), sn(5), sn(3))
                .Font = New Font("Calibri", sn(13), FontStyle.Regular)
                .Height = RHeight
                ' A single-line TextBox sizes its own height to the font, so centring uses the
                ' height it actually took.
                .Top = (RHeight / 2) - (.Height / 2)
                .Left = KeySpacer + (kb.Width * 0.5)
                .Width = kb.Width * 0.2
                .TextAlign = HorizontalAlignment.Left
                .BorderStyle = BorderStyle.FixedSingle
                AddHandler .Click, AddressOf Entry_Click
            End With

            EntryRange = New pnl_SimplePanel()
            With EntryRange
                .Parent = kb
                Set_SimplePanel_New(EntryRange)
                .ForeColor = Color.White
                .BackColor = kb.ColorFillSolid
                .Padding = New Padding(1)
                .Font = New Font("Calibri", sn(12), FontStyle.Italic)
                .TextAlign = ContentAlignment.MiddleLeft
                .Top = KeySpacer
                .Left = Entry.Left + Entry.Width + (sn(4))
                .Width = kb.Width - .Left - sn(4)
                .Height = RHeight - (.Top * 2)
            End With
            Counter = 0

            For i As Integer = 0 To 8 'This loops through the digit keys 1 to 9
                AddKey(i, i, 1, 1, ButType.Standard)
                ' Integer plus string adds numerically here, so key i is labelled i + 1, giving 1
                ' to 9.
                kb_BUT(i).Text = (i + 1.ToString)
            Next i

            AddKey(Key.key0, 9, 1, 1, ButType.Standard)
            kb_BUT(9).Text = "0"

            AddKey(Key.Keydecimal, 8, 2, 1, ButType.Standard)
            ' The label follows the culture's decimal separator, and pressing the key inserts that
            ' label text.
            kb_BUT(10).Text = My.Application.Culture.NumberFormat.NumberDecimalSeparator

            AddKey(Key.sign, 7, 2, 1, ButType.Standard)
            kb_BUT(11).Text = "+/-"

            ' Row 0 holds the note, entry and range; digits fill row 1 in columns 0 to 9; Enter at
            ' column 10 spans rows 1 and 2.
            AddKey(Key.enter, 10, 1, 1, ButType.stdFunction, 2)
            kb_BUT(16).Text = "Enter"


            AddKey(Key.left, 0, 2, 1, ButType.stdFunction)
            ' The glyph text is also the key identity. but_Click and Repeat select on these exact
            ' characters, so the Text here must match the Case labels there.
            kb_BUT(13).Font = New Font("Wingdings", sn(16), FontStyle.Bold)
            kb_BUT(13).Text = "ß"

            AddKey(Key.right, 1, 2, 1, ButType.stdFunction)
            kb_BUT(12).Font = New Font("Wingdings", sn(16), FontStyle.Bold)
            kb_BUT(12).Text = "à"

            AddKey(Key.clear, 2, 2, 2, ButType.stdFunction)
            kb_BUT(15).Text = "Clear"

            AddKey(Key.backspace, 4, 2, 1, ButType.stdFunction)
            kb_BUT(14).Font = New Font("Wingdings", sn(16), FontStyle.Bold)
            kb_BUT(14).Text = "Õ"

            AddKey(Key.Keyexit, 9, 2, 1, ButType.ExitKey)
            kb_BUT(17).Text = "Exit"

            Me.Refresh()
            ' Added only once per instance, inside the kb guard. Each tick runs both Repeat (the
            ' key action) and Repeater_Tick (the speed-up).
            AddHandler Repeater.Tick, AddressOf Me.Repeat 'the timer
        End If
        ' Re-evaluated on every call. The sign key shows when negatives were allowed or the
        ' minimum is below zero. Other entry types hide the decimal key but leave the sign key as
        ' it was.
        If Entry_Type = Declarations.EnumDataType.Numeric_Single Then
            kb_BUT(10).Visible = True
            If MinRange < 0 Or CanBeNegative = True Then
                kb_BUT(11).Visible = True
            Else
                kb_BUT(11).Visible = False
            End If
        ElseIf Entry_Type = Declarations.EnumDataType.Numeric_Integer Then
            kb_BUT(10).Visible = False
            If MinRange < 0 Or CanBeNegative = True Then
                kb_BUT(11).Visible = True
            Else
                kb_BUT(11).Visible = False
            End If
        Else
            kb_BUT(10).Visible = False
        End If
    End Sub


    ''' <summary>
    ''' The Key value is also the index into kb_BUT, so every Key must stay within its 21 slots.
    ''' Exit keys get no ButMouseUp handler.
    ''' </summary>
    Private Sub AddKey(ByVal counter As Key, _
                       ByVal col As Integer, _
                       ByVal row As Integer, _
                       ByVal Butwidth As Integer, _
                       ByVal BType As ButType, _
                       Optional ByVal Butheight As Integer = 1)
        kb_BUT(counter) = New but_KB_Button
        With kb_BUT(counter)

            .BorderWidth = 3
            Select Case BType
                Case ButType.LockFunction
                    Set_KB_LockFuncBut_New(kb_BUT(counter))
                    AddHandler kb_BUT(counter).ButCLick, AddressOf but_Click
                    AddHandler kb_BUT(counter).ButMouseUp, AddressOf ButMouseUp
                Case ButType.Standard
                    Set_KB_StandardBut_New(kb_BUT(counter))
                    AddHandler kb_BUT(counter).ButCLick, AddressOf but_Click
                    AddHandler kb_BUT(counter).ButMouseUp, AddressOf ButMouseUp
                Case ButType.stdFunction
                    Set_KB_StdFuncBut_New(kb_BUT(counter))
                    AddHandler kb_BUT(counter).ButCLick, AddressOf but_Click
                    AddHandler kb_BUT(counter).ButMouseUp, AddressOf ButMouseUp
                Case ButType.ExitKey
                    Set_KB_StdFuncBut_New(kb_BUT(counter))
                    .HLStyle = but_KB_Button.eHLStyle.KeyBoard
                    AddHandler kb_BUT(counter).ButCLick, AddressOf but_Click
            End Select
            .Margin = New System.Windows.Forms.Padding(sn(4))
            .Padding = New System.Windows.Forms.Padding(KeySpacer / 2)

            .HLState = False
            .Parent = kb

            .Top = (row * RHeight) + spacer
            .Left = KeySpacer + (col * ((butWidthUnits * 2)))
            .Width = (butWidthUnits * 2 * Butwidth)
            .Height = (Butheight * RHeight)
            .Invalidate()
        End With

    End Sub
    ''' <summary>
    ''' Tapping the text box restores the value the keypad opened with, echoes it to the target and
    ''' selects it all.
    ''' </summary>
    Private Sub Entry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Entry.Text = Entry_Value

        DisplayTextOnTarget()
        Me.ActiveControl = Entry
        Entry.Focus()
        Entry.SelectionStart = 0
        Entry.SelectionLength = Len(Entry.Text)
        SysTools.doBeep()

        If Not String.IsNullOrEmpty(MinVal) AndAlso Not String.IsNullOrEmpty(MaxVal) Then
            CheckRange()
        End If
    End Sub
    Private Enum ButType
        Standard = 0
        stdFunction = 1
        ExitKey = 2
        LockFunction = 3
    End Enum


    Private Enum Key As Integer
        key1 = 0
        Key2 = 1
        key3 = 2
        key4 = 3
        key5 = 4
        key6 = 5
        key7 = 6
        key8 = 7
        key9 = 8
        key0 = 9
        Keydecimal = 10
        sign = 11
        right = 12
        left = 13
        backspace = 14
        clear = 15
        enter = 16
        Keyexit = 17
    End Enum

    ''' <summary>
    ''' The button text is the dispatch key. The timer is stopped first so an auto-repeat from an
    ''' earlier press cannot continue. Arrows and backspace act once immediately through Repeat,
    ''' then repeat on the timer until the button is released.
    ''' </summary>
    Private Sub but_Click(ByVal sender As but_KB_Button, ByVal e As System.EventArgs)
        KeyPressed = sender.Text
        Repeater.Enabled = False
        activeButton = sender

        Select Case sender.Text
            Case "ß"
                SysTools.doBeep()
                Repeater.Interval = 350
                Repeater.Enabled = True
                Repeat()
            Case "à"
                SysTools.doBeep()
                Repeater.Interval = 350
                Repeater.Enabled = True
                Repeat()
            Case "Õ"
                ' Backspace does nothing on the Auto placeholder.
                If Entry.Text = "Auto" Then
                    GoTo finished
                End If
                SysTools.doBeep()
                Repeater.Interval = 350
                Repeater.Enabled = True
                Repeat()


            ' Val("-") is 0, so the lone "-" test must come before the empty-or-zero test, or
            ' pressing +/- on "-" would leave "-" in place. Examples: "12" becomes "-12", "-12"
            ' becomes "12", and "" or "0" becomes "-".
            Case "+/-"
                If Val(Entry.Text) > 0 Then
                    Entry.Text = String.Format("{0}{1}", "-", Entry.Text)
                ElseIf Val(Entry.Text) < 0 Then
                    Entry.Text = Replace(Entry.Text, "-", "")
                ElseIf Entry.Text = "-" Then
                    Entry.Text = ""
                ElseIf Entry.Text = "" Or Val(Entry.Text) = 0 Then
                    Entry.Text = "-"
                End If
                Entry.Focus()
                Entry.SelectionStart = Len(Entry.Text)
                Entry.SelectionLength = 0
                DisplayTextOnTarget()
                CheckRange()
                SysTools.doBeep()
            Case "+"
                Entry.Text = Replace(Entry.Text, "+", "")
                sender.Text = "-"
                Entry.Focus()
                Entry.SelectionStart = Len(Entry.Text)
                Entry.SelectionLength = 0
            Case "Clear"
                SysTools.doBeep()
                If hasAuto Then
                    Entry.Text = "Auto"
                Else
                    Entry.Text = ""
                End If
                DisplayTextOnTarget()
                CheckRange()
                SysTools.doBeep()
            ' Exit puts the opening value back on the target and leaves dialogMessage empty, so
            ' the caller sees no entry.
            Case "Exit"
                SysTools.doBeep()
                sender.HLState = False
                sender.Refresh()
                If Not IsNothing(target) Then
                    Entry.Text = Entry_Value
                    DisplayTextOnTarget()
                    SysTools.Msg.dialogMessage = ""
                Else
                    SysTools.Msg.dialogMessage = ""
                End If
                HideMe()
                Me.Dispose()
            Case "Enter"
                sender.HLState = False
                sender.Refresh()
                DoEnter()
            Case Else
                ' The Auto placeholder is dropped before typing. SelectedText inserts at the caret
                ' and replaces any selection.
                If Entry.Text = "Auto" Then
                    Entry.Text = ""
                End If
                Entry.SelectedText = Trim(sender.Text)
                DisplayTextOnTarget()

                CheckRange()
                SysTools.doBeep()
        End Select
finished:

    End Sub

    ''' <summary>
    ''' The confirmed value goes back through SysTools.Msg.dialogMessage; HideMe slides the form out
    ''' and closes it.
    ''' </summary>
    Private Sub DoEnter()
        SysTools.Msg.dialogMessage = Entry.Text
        SysTools.doBeep()
        HideMe()
    End Sub
    Private Sub DisplayTextOnTarget()
        If Not IsNothing(target) Then
            If useAuxText = False Then
                CType(target, Interfaces_VB.iKBText).Text = Entry.Text
            Else
                ' target is an Object, so AuxText is resolved at run time, and a target without
                ' that member fails here.
                target.AuxText = Entry.Text
            End If
            Me.ActiveControl = Entry
            Entry.Focus()
        End If
    End Sub

    Private Sub CheckRange()
        ' exit if is a valid date entry
        If Entry_Type = Declarations.EnumDataType.ValidDate Then
            If IsDate(Entry.Text) Then
                Entry.ForeColor = Color.Black
                kb_BUT(16).Locked = False
                EntryRange.ForeColor = Color.White
                EntryRange.Text = Entry_Range
            Else
                Entry.ForeColor = Color.Red
                kb_BUT(16).Locked = True
                EntryRange.ForeColor = Color.Red
                EntryRange.Text = Entry_Range & "(Invalid Date)"
            End If
            Me.Refresh()
            Exit Sub
        End If

        Select Case Entry.Text
            ' A lone "-" is a negative number still being typed. Returning here keeps colours and
            ' the edit key locks as they were, locks Enter outside cycle count mode, and keeps the
            ' cycle count conversion below from seeing it.
            Case "-"
                If ToolVol = 0 Then
                    kb_BUT(16).Locked = True
                End If
                Exit Sub
            Case "."
                Entry.Text = "0."
                DisplayTextOnTarget()
                Entry.Focus()
                Entry.SelectionStart = Len(Entry.Text)
                Entry.SelectionLength = 1
                Entry.SelectedText = ""
                Entry.Focus()
        End Select

        If ToolVol <> 0 Then
            Dim Cycles As Integer = 0
            ' Commas and points are stripped before dividing, then the result is rounded up:
            ' "1000" with ToolVol 250 gives 4 cycles, and "1001" gives 5. This branch does no
            ' min/max check and leaves the Enter lock as it was.
            Dim Amount As Single
            If Single.TryParse(Replace(Replace(Entry.Text, ",", ""), ".", ""), Amount) Then
                Cycles = CInt(Math.Ceiling(Amount / ToolVol))
            End If
            If Cycles > 1 Then
                EntryRange.Text = String.Format("{0} ({1} cycle(s) required)", Entry_Units, Cycles)
            Else
                EntryRange.Text = Entry_Units
            End If
            Entry.Focus()

        ElseIf Entry.Text = "" Or Entry.Text = "Auto" Then
            If hasAuto Then
                Entry.Text = "Auto"
                Entry.SelectionStart = Len(Entry.Text)
                Entry.SelectionLength = 0
                Entry.SelectedText = ""


                EntryRange.ForeColor = Color.White
                EntryRange.Text = Entry_Range
                Entry.ForeColor = Color.Black
                kb_BUT(16).Locked = False
                Exit Sub
            Else

                kb_BUT(16).Locked = True
                EntryRange.ForeColor = Color.Red

                EntryRange.Text = Entry_Range
            End If

        ElseIf IsNumeric(Entry.Text) Then
            'don't use range check if range is not set (MaxVal = MinVal)
            If ((MinVal <> MaxVal) And _
                            ((Not String.IsNullOrEmpty(MinVal) AndAlso CSng(Entry.Text) < CSng(MinVal)) Or _
                             (Not String.IsNullOrEmpty(MaxVal) AndAlso CSng(Entry.Text) > CSng(MaxVal)))) Then
                ' For example, with range 5-25 and "30" typed, the text turns red, Enter is locked
                ' and the range label reads "ERROR (Range: 5 - 25 mm)".
                Entry.ForeColor = Color.Red
                kb_BUT(16).Locked = True
                EntryRange.ForeColor = Color.White
                EntryRange.Text = "ERROR (" & Entry_Range & ")"
            Else
                Entry.ForeColor = Color.Black
                kb_BUT(16).Locked = False
                EntryRange.ForeColor = Color.White
                EntryRange.Text = Entry_Range
            End If
        Else
            Entry.ForeColor = Color.Red
            kb_BUT(16).Locked = True
        End If

        ' Edit key locks: all four lock on empty text. Left locks with the caret at the start, and
        ' backspace locks while text is selected. Right and clear stay usable otherwise.
        If Entry.Text = "" Then
            kb_BUT(13).Locked = True
            kb_BUT(12).Locked = True
            kb_BUT(14).Locked = True
            kb_BUT(15).Locked = True
        Else
            If Entry.SelectionStart = 0 Then
                kb_BUT(13).Locked = True
            Else
                kb_BUT(13).Locked = False
            End If
            kb_BUT(12).Locked = False

            If Entry.SelectionLength = 0 Then
                kb_BUT(14).Locked = False
            Else
                kb_BUT(14).Locked = True
            End If
            kb_BUT(15).Locked = False
        End If
        Me.Refresh()

    End Sub
    ''' <summary>
    ''' Slides the form back out the way it came, then closes it.
    ''' </summary>
    Private Sub HideMe()
        Dim FormTop As Single
        Dim FormEnd As Single
        Dim Direction As Integer
        Dim FormStart As Integer
        Dim FormRestLoc As Integer
        With Me
            With Me.CtrlParent
                'Form Start
                FormStart = .Top
                FormStart = .Left + PageLeft + sn(1)
                'Form End
                FormRestLoc = .Left
                FormRestLoc = .Top + .Height
            End With
            Select Case AppearDirection
                Case Declarations.eEntryMode.FromBottom
                    'just place it
                    FormTop = Me.Top
                    FormEnd = FormRestLoc
                    Direction = 1
                Case Declarations.eEntryMode.FromTop
                    .Left = sn(1)
                    FormTop = 0
                    FormEnd = -Me.Height
                    Direction = -1
                Case Declarations.eEntryMode.FromLeft
                    .Top = sn(36)
                    FormTop = 0
                    FormEnd = -Me.Width
                    Direction = -1
                Case Declarations.eEntryMode.FromRight
                    .Top = sn(36)
                    FormTop = CInt(Me.Width - .Width)
                    FormEnd = Me.Width
                    Direction = 1
            End Select
        End With
        ' The step is the height split into AppearSteps parts: 142 / 15 rounds to 9. A step of 0
        ' skips the loop, and the form jumps straight to its end position.
        CrawlKB = CInt(kb.Height / AppearSteps)
        If CrawlKB Then
            For i As Integer = FormTop + Direction * CrawlKB To FormEnd Step Direction * CrawlKB
                Select Case AppearDirection
                    Case Declarations.eEntryMode.FromBottom, Declarations.eEntryMode.FromTop
                        Me.Top = i
                    Case Declarations.eEntryMode.FromLeft, Declarations.eEntryMode.FromRight
                        Me.Left = i
                End Select
            Next
        End If
        ' The loop stops at the last whole step, so the exact end position is set here.
        Select Case AppearDirection
            Case Declarations.eEntryMode.FromBottom, Declarations.eEntryMode.FromTop
                Me.Top = FormEnd
            Case Declarations.eEntryMode.FromLeft, Declarations.eEntryMode.FromRight
                Me.Left = FormEnd
        End Select
        Me.Visible = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Runs from Load. For FromBottom with parent Top 0 and Height 600 and a form Height of 142,
    ''' the form starts at 600, moves up by 9 per step and is set to 600 - 142 - FormRestLoc at the
    ''' end.
    ''' </summary>
    Private Sub ShowMe()
        Dim FormTop As Single
        Dim FormEnd As Single
        Dim Direction As Integer
        Dim FormStart As Integer
        Dim FormRestLoc As Integer
        Dim ParentLeft As Integer
        Dim ParentRight As Integer
        Dim ParentBottom As Integer
        Dim LeftPos As Integer = Me.Left

        FormRestLoc = sn(0)
        With Me
            With CtrlParent
                'Form Start
                FormStart = .Top
                ParentLeft = .Left
                'Form End
                ParentRight = (.Left + .Right)
                ParentBottom = .Top + .Height
                Select Case AppearDirection
                    Case Declarations.eEntryMode.FromBottom
                        'Initial start position while hidden
                        Me.Top = FormStart + .Height
                        FormTop = FormStart + .Height
                        'Final Resting place
                        FormEnd = FormTop - Me.Height - FormRestLoc
                        'Crawl direction

                        Direction = -1
                    Case Declarations.eEntryMode.FromTop
                        'Initial start position while hidden
                        Me.Left = FormStart + sn(1)
                        Me.Top = FormStart - Me.Height
                        FormTop = FormStart + Me.Top
                        'Final Resting place
                        FormEnd = FormStart + FormRestLoc
                        'Crawl direction
                        Direction = 1
                    Case Declarations.eEntryMode.FromLeft
                        'Initial start position while hidden
                        Me.Top = FormStart + sn(36)
                        Me.Left = ParentLeft - Me.Width
                        FormTop = ParentLeft - Me.Left
                        'Final Resting place
                        FormEnd = ParentLeft + FormRestLoc
                        'Crawl direction
                        Direction = 1
                    Case Declarations.eEntryMode.FromRight
                        'Initial start position while hidden
                        Me.Top = FormStart + sn(36)
                        Me.Left = ParentRight + .Width
                        FormTop = ParentRight + Me.Left
                        'Final Resting place
                        FormEnd = ParentRight - Me.Width - FormRestLoc
                        'Crawl direction
                        Direction = -1
                End Select
            End With
        End With
        ' Shown and painted before the slide, so the movement is visible.
        Me.Visible = True
        CrawlKB = CInt(Me.Height / AppearSteps)
        Me.Show()
        Me.Refresh()
        If CrawlKB Then

            For i As Integer = FormTop + Direction * CrawlKB To FormEnd Step Direction * CrawlKB
                Select Case AppearDirection
                    Case Declarations.eEntryMode.FromBottom, Declarations.eEntryMode.FromTop
                        Me.Top = i
                    Case Declarations.eEntryMode.FromLeft, Declarations.eEntryMode.FromRight
                        Me.Left = i
                End Select
            Next
        End If

        Select Case AppearDirection
            Case Declarations.eEntryMode.FromBottom, Declarations.eEntryMode.FromTop
                Me.Top = FormEnd
            Case Declarations.eEntryMode.FromLeft, Declarations.eEntryMode.FromRight
                Me.Left = FormEnd
        End Select

    End Sub
 
    Private Sub ButMouseUp(ByVal sender As but_KB_Button, ByVal e As System.EventArgs)
        RestoreButton(sender)
    End Sub
    ''' <summary>
    ''' Stops auto-repeat and re-checks the state. Called on release and when Repeat reaches a text
    ''' boundary.
    ''' </summary>
    Private Sub RestoreButton(ByVal sender As but_KB_Button)
        Repeater.Enabled = False
        sender.HLState = False
        sender.Invalidate()
        CheckRange()
    End Sub
    ''' <summary>
    ''' Runs once on the press and then on every timer tick. Reaching either end of the text stops
    ''' the timer. Backspace selects the character before the caret and replaces it with nothing.
    ''' </summary>
    Private Sub Repeat()
        Select Case KeyPressed 'What key was pressed
            Case "ß" 'If it's left or
                If Entry.SelectionStart > 0 Then
                    Me.ActiveControl = Entry
                    Entry.Focus()
                    Entry.SelectionStart = Entry.SelectionStart - 1
                Else
                    Repeater.Enabled = False
                    RestoreButton(activeButton)
                End If
            Case "à" 'If it's right or
                If Entry.SelectionStart < Entry.TextLength Then
                    Me.ActiveControl = Entry
                    Entry.Focus()
                    Entry.SelectionStart = Entry.SelectionStart + 1
                Else
                    Repeater.Enabled = False
                    RestoreButton(activeButton)
                End If
            Case "Õ" 'if it is Backspace
                If Entry.SelectionStart > 0 Then
                    Me.ActiveControl = Entry
                    Entry.Focus()
                    Entry.SelectionStart = Entry.SelectionStart - 1
                    Entry.SelectionLength = 1
                    Entry.SelectedText = ""
                    DisplayTextOnTarget()
                    Me.ActiveControl = Entry
                    Entry.Focus()
                Else
                    Repeater.Enabled = False
                    RestoreButton(activeButton)
                End If
            Case Else
        End Select
        CheckRange()
    End Sub

    Private Sub Repeater_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Repeater.Disposed

    End Sub

    ''' <summary>
    ''' Speeds up auto-repeat: 350 ms after the press, then 300, 250 and so on, down to a floor of
    ''' 50 ms.
    ''' </summary>
    Private Sub Repeater_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Repeater.Tick
        If Repeater.Interval > 50 Then
            Repeater.Interval -= 50
        End If
    End Sub
    Private _Text1 As String
    Public Property Text() As String Implements Interfaces_VB.iKBText.Text
        Get
            Return _Text1
        End Get
        Set(ByVal Value As String)
            _Text1 = Value
        End Set
    End Property
    Private _AuxText1 As String
    Public Property AuxText() As String
        Get
            Return _AuxText1
        End Get
        Set(ByVal Value As String)
            _AuxText1 = Value
        End Set
    End Property
#Region "enums"
    Private Enum Orientation As Integer
        Vertical = 0
        Horizontal = 1
    End Enum
#End Region
End Class
