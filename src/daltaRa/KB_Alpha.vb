''' <summary>
''' The on-screen keyboard that slides in from the bottom of a page for text: names, passwords,
''' descriptions, comments and prompts. Like KB_Numeric, the entry goes back through
''' Msg.dialogMessage (empty when the user leaves with Exit), and as it is typed to the target
''' control's text (or AuxText). The text box also takes a hardware keyboard.
''' </summary>
Public Class KB_Alpha
    Inherits System.Windows.Forms.Form

    Private Const SPECIAL_CHARS As String = "!@#$%^&*()-_=+[]{};:'"",.<>/?\|~`"
    Private Shared ReadOnly LetterRows As String() = {"1234567890", "qwertyuiop", "asdfghjkl", "zxcvbnm"}

    Private kb As pnl_SimplePanel
    Private Entry_note As pnl_SimplePanel
    Private Entry As TextBox
    Private keyButtons As New List(Of but_KB_Button)
    Private butShift As but_KB_Button
    Private butSymbols As but_KB_Button
    Private butEnter As but_KB_Button

    Private CtrlParent As Form
    Private target As Object
    Private useAuxText As Boolean
    Private entryMode As Declarations.KB_Enter
    Private Entry_Value As String
    Private maxChars As Integer
    Private selectAllText As Boolean
    Private shiftOn As Boolean
    Private symbolsOn As Boolean
    Private RHeight As Integer
    Private KeySpacer As Integer

    ''' <summary>
    ''' The characters counted as special in a password (and offered on the symbols keys).
    ''' </summary>
    Public Shared Function GetSpecialChars() As String
        Return SPECIAL_CHARS
    End Function

    ''' <summary>
    ''' Prepares the keyboard; ShowDialog then slides it in over MyParent. entrySize gives the text
    ''' box's size, maxLength its limit (0 for none); with selectAll the first key typed replaces
    ''' the text given; password hides the text; Prompt and Notes entries are multi-line, with
    ''' lines rows of fontSize text.
    ''' </summary>
    Public Sub Display(ByVal MyParent As Form,
                       ByVal my_Target As Object,
                       ByVal Aux_Text As Boolean,
                       ByVal Note As String,
                       ByVal Value As String,
                       ByVal mode As Declarations.KB_Enter,
                       ByVal enterText As String,
                       Optional ByVal entrySize As Size = Nothing,
                       Optional ByVal maxLength As Integer = 0,
                       Optional ByVal selectAll As Boolean = False,
                       Optional ByVal password As Boolean = False,
                       Optional ByVal scroll As ScrollBars = ScrollBars.None,
                       Optional ByVal fontSize As Single = 14,
                       Optional ByVal lines As Integer = 3)
        If MyParent Is Nothing Then MyParent = AppGlobals.ActiveForm
        CtrlParent = MyParent
        target = my_Target
        useAuxText = Aux_Text
        entryMode = mode
        maxChars = maxLength
        selectAllText = selectAll
        shiftOn = False
        symbolsOn = False
        Entry_Value = If(Value, "")

        Dim multiLine As Boolean = (mode = Declarations.KB_Enter.Prompt Or mode = Declarations.KB_Enter.Notes)
        BuildKeyboard(If(multiLine, Math.Max(lines, 2), 1), fontSize, entrySize)

        Entry_note.Text = Note
        Entry.Multiline = multiLine
        Entry.ScrollBars = If(multiLine, scroll, ScrollBars.None)
        Entry.UseSystemPasswordChar = password Or mode = Declarations.KB_Enter.PWord
        Entry.MaxLength = If(maxLength > 0, maxLength, 32767)
        Entry.Text = Entry_Value
        butEnter.Text = If(String.IsNullOrEmpty(enterText), "Enter", enterText)
        SetKeyCaps()
    End Sub

    Private Sub BuildKeyboard(ByVal entryLines As Integer, ByVal fontSize As Single, ByVal entrySize As Size)
        For Each c As Control In Me.Controls.Cast(Of Control).ToList
            c.Dispose()
        Next
        keyButtons.Clear()

        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual
        Me.ShowInTaskbar = False
        Me.KeyPreview = True
        Me.BackColor = Skin.KeyBoard.KB_BackColor

        KeySpacer = sn(4)
        RHeight = sn(46)
        Dim entryFont As Font = eFont.Font("Calibri", If(fontSize > 0, fontSize, sn(13)), FontStyle.Regular)
        Dim entryHeight As Integer = Math.Max(RHeight - KeySpacer * 2, entryLines * (entryFont.Height + sn(2)) + sn(6))

        Dim parentBounds As Rectangle = If(CtrlParent IsNot Nothing, CtrlParent.Bounds, Screen.PrimaryScreen.Bounds)
        Me.Width = parentBounds.Width
        Me.Height = entryHeight + KeySpacer * 3 + RHeight * 5 + KeySpacer * 5

        kb = New pnl_SimplePanel
        With kb
            .Parent = Me
            Set_SimplePanel_New(kb)
            .ColorFillSolid = Skin.KeyBoard.KB_BackColor
            .Corners = Skin.KeyBoard.KB_Corners
            .SetBounds(0, 0, Me.Width, Me.Height)
        End With

        Entry_note = New pnl_SimplePanel
        With Entry_note
            .Parent = kb
            Set_SimplePanel_New(Entry_note)
            .BackColor = kb.ColorFillSolid
            .ForeColor = Color.Black
            .Font = eFont.Font("Calibri", sn(13), FontStyle.Regular)
            .TextAlign = ContentAlignment.MiddleRight
            .SetBounds(KeySpacer, KeySpacer, CInt(kb.Width * 0.3), entryHeight)
        End With

        Entry = New TextBox
        With Entry
            .Parent = kb
            .BorderStyle = BorderStyle.FixedSingle
            .Font = entryFont
            .Multiline = entryLines > 1
            Dim entryWidth As Integer = If(entrySize.Width > 0, Math.Min(entrySize.Width * 3, kb.Width - Entry_note.Right - KeySpacer * 3), CInt(kb.Width * 0.6))
            .SetBounds(Entry_note.Right + KeySpacer * 2, KeySpacer, entryWidth, entryHeight)
            AddHandler .KeyDown, AddressOf Entry_KeyDown
        End With

        ' Five rows of keys under the entry, on a grid of 11 columns.
        Dim top As Integer = entryHeight + KeySpacer * 3
        Dim colWidth As Integer = CInt((kb.Width - KeySpacer * 2) / 11)
        For row As Integer = 0 To LetterRows.Length - 1
            Dim offset As Single = row * 0.25F
            For i As Integer = 0 To LetterRows(row).Length - 1
                AddKey(LetterRows(row)(i).ToString, KeySpacer + CInt((i + offset) * colWidth), top + row * (RHeight + KeySpacer), colWidth, False)
            Next
        Next
        ' Function keys at the row ends and along the bottom.
        AddKey("Back", KeySpacer + 10 * colWidth, top, colWidth, True)
        AddKey("Clear", KeySpacer + CInt(10.25 * colWidth), top + (RHeight + KeySpacer), CInt(0.75 * colWidth), True)
        butEnter = AddKey("Enter", KeySpacer + CInt(9.5 * colWidth), top + 2 * (RHeight + KeySpacer), CInt(1.5 * colWidth), True)
        butShift = AddKey("Shift", KeySpacer + CInt(7.75 * colWidth), top + 3 * (RHeight + KeySpacer), CInt(1.5 * colWidth), True)
        AddKey(".", KeySpacer + CInt(9.25 * colWidth), top + 3 * (RHeight + KeySpacer), colWidth, False)
        Dim bottom As Integer = top + 4 * (RHeight + KeySpacer)
        AddKey("Exit", KeySpacer, bottom, CInt(1.5 * colWidth), True)
        butSymbols = AddKey("#+=", KeySpacer + CInt(1.5 * colWidth), bottom, CInt(1.5 * colWidth), True)
        AddKey("Space", KeySpacer + 3 * colWidth, bottom, 6 * colWidth, True)
        AddKey("<", KeySpacer + 9 * colWidth, bottom, colWidth, True)
        AddKey(">", KeySpacer + 10 * colWidth, bottom, colWidth, True)
    End Sub

    Private Function AddKey(ByVal caption As String, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal isFunction As Boolean) As but_KB_Button
        Dim key As New but_KB_Button
        With key
            If isFunction Then Set_KB_StdFuncBut_New(key) Else Set_KB_StandardBut_New(key)
            .Parent = kb
            .Tag = caption
            .Text = caption
            .HLState = False
            .SetBounds(left, top, width - KeySpacer, RHeight)
            AddHandler .ButCLick, AddressOf Key_Click
            AddHandler .ButMouseUp, AddressOf Key_MouseUp
        End With
        keyButtons.Add(key)
        Return key
    End Function

    ''' <summary>
    ''' Letter keys show capitals with Shift; the symbols key swaps the letters for the special
    ''' characters.
    ''' </summary>
    Private Sub SetKeyCaps()
        Dim letterKeys = keyButtons.Where(Function(k) CStr(k.Tag).Length = 1 AndAlso Char.IsLetterOrDigit(CStr(k.Tag)(0))).ToList
        For i As Integer = 0 To letterKeys.Count - 1
            Dim k As but_KB_Button = letterKeys(i)
            If symbolsOn Then
                k.Text = If(i < SPECIAL_CHARS.Length, SPECIAL_CHARS(i).ToString, "")
            Else
                k.Text = If(shiftOn, CStr(k.Tag).ToUpper, CStr(k.Tag))
            End If
            k.Visible = k.Text <> ""
            k.Invalidate()
        Next
        butShift.HLState = shiftOn
        butSymbols.HLState = symbolsOn
        butShift.Invalidate()
        butSymbols.Invalidate()
    End Sub

    Private Sub KB_Alpha_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Slides up from the bottom of the parent page.
        Dim parentBounds As Rectangle = If(CtrlParent IsNot Nothing, CtrlParent.Bounds, Screen.PrimaryScreen.Bounds)
        Me.Left = parentBounds.Left
        Dim restTop As Integer = parentBounds.Bottom - Me.Height
        Dim steps As Integer = 10
        For i As Integer = 1 To steps
            Me.Top = parentBounds.Bottom - CInt(Me.Height * i / steps)
            Me.Refresh()
        Next
        Me.Top = restTop
        Me.ActiveControl = Entry
        Entry.Focus()
        If selectAllText Then
            Entry.SelectAll()
        Else
            Entry.SelectionStart = Entry.TextLength
        End If
    End Sub

    Private Sub Key_Click(ByVal sender As but_KB_Button, ByVal e As MouseEventArgs)
        SysTools.doBeep()
        Select Case CStr(sender.Tag)
            Case "Exit"
                Msg.dialogMessage = ""
                Entry.Text = Entry_Value
                DisplayTextOnTarget()
                CloseKeyboard()
                Return
            Case "Enter"
                DoEnter()
                Return
            Case "Back"
                If Entry.SelectionLength > 0 Then
                    Entry.SelectedText = ""
                ElseIf Entry.SelectionStart > 0 Then
                    Dim pos As Integer = Entry.SelectionStart
                    Entry.Text = Entry.Text.Remove(pos - 1, 1)
                    Entry.SelectionStart = pos - 1
                End If
            Case "Clear"
                Entry.Text = ""
            Case "Shift"
                shiftOn = Not shiftOn
                SetKeyCaps()
            Case "#+="
                symbolsOn = Not symbolsOn
                SetKeyCaps()
            Case "Space"
                TypeText(" ")
            Case "<"
                If Entry.SelectionStart > 0 Then Entry.SelectionStart -= 1
                Entry.SelectionLength = 0
            Case ">"
                If Entry.SelectionStart < Entry.TextLength Then Entry.SelectionStart += 1
                Entry.SelectionLength = 0
            Case Else
                TypeText(sender.Text)
                If shiftOn Then
                    shiftOn = False
                    SetKeyCaps()
                End If
        End Select
        DisplayTextOnTarget()
        Me.ActiveControl = Entry
        Entry.Focus()
    End Sub

    Private Sub Key_MouseUp(ByVal sender As but_KB_Button, ByVal e As MouseEventArgs)
        If sender IsNot butShift AndAlso sender IsNot butSymbols Then sender.HLState = False
        sender.Invalidate()
    End Sub

    Private Sub TypeText(ByVal text As String)
        If maxChars > 0 AndAlso Entry.TextLength - Entry.SelectionLength + text.Length > maxChars Then Return
        Entry.SelectedText = text
    End Sub

    ''' <summary>
    ''' A hardware keyboard's Enter confirms a one-line entry, and Escape leaves.
    ''' </summary>
    Private Sub Entry_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter AndAlso Not Entry.Multiline Then
            e.SuppressKeyPress = True
            DoEnter()
        ElseIf e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            Msg.dialogMessage = ""
            Entry.Text = Entry_Value
            DisplayTextOnTarget()
            CloseKeyboard()
        End If
    End Sub

    Private Sub DoEnter()
        Msg.dialogMessage = Entry.Text
        DisplayTextOnTarget()
        CloseKeyboard()
    End Sub

    ''' <summary>
    ''' The text as typed shows on the target control (not for passwords).
    ''' </summary>
    Private Sub DisplayTextOnTarget()
        If target Is Nothing OrElse Entry.UseSystemPasswordChar Then Return
        Try
            If useAuxText Then
                target.AuxText = Entry.Text
            Else
                target.Text = Entry.Text
            End If
        Catch ex As Exception
            ' A target without that text property only gets the reply.
        End Try
    End Sub

    Private Sub CloseKeyboard()
        Me.Visible = False
        Me.Close()
    End Sub

End Class
