Imports System.Text

Module SysTools

    Private ChangedCol As Color
    Public Const GW_HWNDFIRST = 0
    Public Const GW_HWNDNEXT = 2
    Declare Function GetActiveWindow Lib "User" Alias "GetActiveWindow" () As Integer
    Public Declare Function GetWindow Lib "User" Alias "GetWindow" (ByVal hWnd As Integer, ByVal wCmd As Integer) As Integer
    Public Declare Function SetActiveWindow Lib "User" Alias "SetActiveWindow" (ByVal hWnd As Integer) As Integer
    Public Enum AlphaNumeric
        Alpha = 0
        Numeric = 1
    End Enum
    Public Enum List_Type
        TopDown = 0
        BottomUp = 1
        lefttoRight = 2
        Righttoleft = 3
    End Enum
    Public Enum ValidationSource
        Task = 0
        Vars = 1
    End Enum
    Public Enum VarsSortType
        ByPriority = 0
        ByGroup = 1
    End Enum
    Public pnlStatus_H As Integer
    Public DeckScaleFactor As Single
    Public RunDeckScaling As Double
    Private m_hideCenterFrame As Boolean = False
    Private frmNotes As FrmDialog = Nothing

    Public Sub doBeep()
    End Sub
    Public Sub SetPos(sender As Windows.Forms.Form)
        sender.Left = vbSettings.frmPageLeft
        sender.Top = vbSettings.frmPageTop
    End Sub

    ''' <summary>
    ''' This matches prefixes after trimming. "yesterday" and "10" are true, and anything else is
    ''' false. value must not be Nothing.
    ''' </summary>
    Public Function ToBoolean(value As String) As Boolean
        Dim upperValue As String = value.ToUpper.Trim
        If upperValue.ToUpper.StartsWith("YES") Then
            Return True
        ElseIf upperValue.ToUpper.StartsWith("TRUE") Then
            Return True
        ElseIf upperValue.ToUpper.StartsWith("1") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub FitText(ctrl As Control, Optional Txt As String = "", Optional fnt As Font = Nothing)
        If fnt Is Nothing Then fnt = ctrl.Font
        If Txt = "" Then Txt = ctrl.Text
        If Txt <> "" Then
            ctrl.Text = Txt
            If GetTextHeight(Txt, ctrl, fnt) < ctrl.Height Then
                ctrl.Font = fnt
            Else
                If fnt.Style = FontStyle.Bold Then
                    fnt = New Font(fnt.FontFamily(), fnt.Size(), FontStyle.Regular)
                    If GetTextHeight(Txt, ctrl, fnt) < ctrl.Height Then
                        ctrl.Font = fnt
                        Exit Sub
                    End If
                End If
                ' The size loop runs only when the text is strictly taller than the control. At
                ' exactly equal height it is skipped and the font from above is kept.
                If GetTextHeight(Txt, ctrl, fnt) > ctrl.Height Then
                    ' Sizes go from sn(14) down to sn(6) and the first one that fits wins. If none
                    ' fits, the loop leaves fnt at sn(6), and that font is applied.
                    For fsize As Integer = 14 To 6 Step -1
                        fnt = New Font(fnt.FontFamily(), sn(fsize), fnt.Style())
                        If GetTextHeight(Txt, ctrl, fnt) < ctrl.Height Then
                            ctrl.Font = fnt
                            Exit Sub
                        End If
                    Next
                End If
                ctrl.Font = fnt
            End If
        Else
            ctrl.Text = ""
        End If
    End Sub

    Public Class Msg
        ''' <summary>
        ''' These shared fields are a single slot for all dialogs. A new dialog overwrites the last
        ''' message and reply.
        ''' </summary>
        Public Shared dialogMessage As String = String.Empty
        Public Shared dialogReply As DialogResult
        Public Shared Function GetStringReply() As String
            ' The reply is given as its enum name, for example "OK".
            Return (dialogReply.ToString())
        End Function
    End Class

    Public Function Unify(UniText As String) As String
        ' "  ok " gives "OK".
        Unify = UCase(Trim(UniText))
    End Function

    Public Function GetSplit(index As Integer, text As String, Optional delimiter As String = "|", Optional unified As Boolean = False) As String
        Dim strParts As String() = {""}


        strParts = Split(text, delimiter)
        ' -1 selects the last part. GetSplit(-1, "a|b|c") gives "c". An index past the end gives
        ' an empty string.
        If index = -1 Then
            index = UBound(strParts)
        End If
        If index < strParts.Length Then
            If unified Then
                Return Unify(strParts(index))
            Else
                Return strParts(index)
            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Only the first character is upper-cased and all others are lowered. "hELLO wORLD" gives
    ''' "Hello world".
    ''' </summary>
    Public Function NormalCase(text As String) As String
        Dim StrBuilder As New StringBuilder()
        For i As Integer = 1 To Len(text)
            If i = 1 Then
                StrBuilder.Append(UCase(Mid(text, i, 1)))
            Else
                StrBuilder.Append(LCase(Mid(text, i, 1)))
            End If
        Next
        Return StrBuilder.ToString
    End Function

    Public Function sd(no As Single) As Integer
        ' Assigning to Integer rounds the scaled value.
        sd = no * DeckScaleFactor
    End Function

    Public Function ds(no As Object) As Integer
        If TypeOf no Is String Then
            ' Val keeps leading digits, so "12px" counts as 12.
            no = Val(no)
        End If
        Return RunDeckScaling * CInt(no) * vbSettings.pagefactor
    End Function
    Public Function sn(int As Object) As Integer
        Return CInt(CInt(int) * vbSettings.scalefactor)
    End Function

    Public Function GetFontStyle(fs As String) As FontStyle
        ' Codes are single letters, compared after trimming and upper-casing. Combinations such as
        ' "BI" fall back to Regular.
        Select Case Unify(fs)
            Case "B"
                Return FontStyle.Bold
            Case "I"
                Return FontStyle.Italic
            Case "R"
                Return FontStyle.Regular
            Case "S"
                Return FontStyle.Strikeout
            Case "U"
                Return FontStyle.Underline
            Case Else
                Return FontStyle.Regular
        End Select
    End Function

    Public Function GetSplitAlphaNumeric(Text As String, an As AlphaNumeric) As Object
        Dim j As Integer
        For z As Integer = 1 To Len(Text)
            ' z is the first position where the whole rest of the string is numeric. "Arial12"
            ' splits into "Arial" and 12, and "A1B2" splits into "A1B" and 2.
            If IsNumeric(Mid(Text, z)) Then
                j = z
                Exit For
            End If
        Next

        If an = AlphaNumeric.Alpha Then
            If j = 0 Then
                Return Text
            Else
                Return Mid(Text, 1, j - 1)
            End If
        ElseIf an = AlphaNumeric.Numeric Then
            If j = 0 Then
                ' When there is no numeric tail the size is 1, and it is not scaled.
                Return 1
            Else
                ' sn rounds with CInt before scaling. "Size1.5" gives CInt(1.5) = 2, then 2 *
                ' scalefactor.
                Return sn(CSng(Mid(Text, j)))
            End If
        Else
            Return ""
        End If
    End Function


    Public Function ReturnSplit(Text As String, index As Integer) As String
        Dim strParts As String()
        strParts = Split(Text, ",")
        ' The index is zero-based. Out of range gives an empty string.
        If UBound(strParts) >= index Then
            Return strParts(index)
        Else
            Return ""
        End If
    End Function

    Public Function GetTextHeight(text As String, c As Control, f As Font) As Integer
        Dim szF As New SizeF
        ' Text wraps at the control width, and the height is rounded to an integer.
        szF = c.CreateGraphics.MeasureString(text, f, c.Width)
        Return szF.Height
    End Function

    Public Function FontSize_ToFit(myObj As Control, txtMargin As Padding, txt As String, Optional startsize As Integer = 4, Optional endsize As Integer = 30, Optional t_width As Integer = -1) As Integer
        Dim myLabel As New Label
        Dim mySize As New SizeF
        Try
            myLabel.Width = myObj.Width - txtMargin.Left - txtMargin.Right
            myLabel.Height = myObj.Height
            myLabel.Font = myObj.Font
            Dim measureEvaluation As Graphics = myLabel.CreateGraphics()
            Dim testFont As Font = myLabel.Font
            Dim k As Integer = startsize
            If t_width = -1 Then t_width = myLabel.Width
            ' When startsize < endsize, sizes grow and the largest that fits is kept. Otherwise
            ' sizes shrink and the first that fits is returned. In both cases startsize is
            ' returned if nothing fits, and only width is compared.
            If startsize < endsize Then
                For i As Integer = startsize To endsize
                    testFont = New Font(testFont.FontFamily, i, testFont.Style)
                    ' The layout width is the page width, so text wraps only past the page. The
                    ' measured width is then compared with the target.
                    mySize = measureEvaluation.MeasureString(txt, testFont, vbSettings.frmPageWidth)
                    If mySize.Width <= t_width Then
                        k = i
                    Else
                        Exit For
                    End If
                Next
            Else
                For i As Integer = startsize To endsize Step -1
                    testFont = New Font(testFont.FontFamily, i, testFont.Style)
                    mySize = measureEvaluation.MeasureString(txt, testFont, vbSettings.frmPageWidth)
                    If mySize.Width <= t_width Then
                        k = i
                        Exit For
                    End If
                Next
            End If
            ' A successful fit returns an unscaled size, but the error path returns the scaled
            ' sn(10).
            Return k
        Catch ex As Exception
            Beep()
        End Try
        Return sn(10)
    End Function

    Public Function FontSize_ToFit_Auto(myObj As Object, Optional txt As String = "", Optional startsize As Integer = 4, Optional endsize As Integer = 40, Optional auxtext As Boolean = False) As Integer
        Dim myLabel As New Label
        Dim mySize As New SizeF
        If txt = "" Then txt = myObj.Text
        ' Empty text returns an unscaled 10.
        If txt = "" Then Return 10
        Dim aux As Integer = 0
        Try
            ' Objects without AuxSpacePercent leave aux at 0, so the whole height is used for the
            ' main text.
            aux = myObj.Height * (myObj.AuxSpacePercent / 100)
        Catch
        End Try
        Dim AuxLabelHeight As Integer
        Dim AuxLabelWidth As Integer
        Try
            If auxtext Then
                AuxLabelHeight = aux - myObj.auxtextMargin.Top - myObj.auxtextMargin.Bottom
                AuxLabelWidth = myObj.Width - myObj.auxtextMargin.Left - myObj.auxtextMargin.Right
                myLabel.Font = myObj.AuxFont
            Else
                AuxLabelHeight = myObj.Height - aux - myObj.TextMargin.Top - myObj.TextMargin.Bottom
                AuxLabelWidth = myObj.Width - myObj.textMargin.Left - myObj.textMargin.Right
                myLabel.Font = myObj.Font
            End If
            Dim measureEvaluation As Graphics = myLabel.CreateGraphics()
            Dim testFont As Font = myLabel.Font
            Dim k As Integer = startsize
            If startsize < endsize Then
                For i As Integer = startsize To endsize
                    testFont = New Font(testFont.FontFamily, i, testFont.Style)
                    mySize = measureEvaluation.MeasureString(txt, testFont, vbSettings.frmPageWidth)
                    If mySize.Width <= AuxLabelWidth Then
                        k = i
                    Else
                        Exit For
                    End If
                Next
            Else
                For i As Integer = startsize To endsize Step -1
                    testFont = New Font(testFont.FontFamily, i, testFont.Style)
                    mySize = measureEvaluation.MeasureString(txt, testFont, vbSettings.frmPageWidth)
                    If mySize.Width <= AuxLabelWidth Then
                        k = i
                        Exit For
                    End If
                Next
            End If
            Return k
        Catch ex As Exception
            Beep()
        End Try
        Return sn(10)
    End Function

    Public Sub FontToFitTextBox(ByRef ctrl As Object, startSize As Integer, endsize As Integer)
        Dim myLabel As Graphics
        Dim measuredSize As New SizeF
        myLabel = ctrl.CreateGraphics()
        Dim CurrentFont As Font = ctrl.Font
        Dim maxSize As Integer = startSize
        Dim testFont As Font
        If startSize < endsize Then ' Growing font
            For i As Integer = startSize To endsize
                testFont = New Font(CurrentFont.FontFamily, i, CurrentFont.Style)
                measuredSize = myLabel.MeasureString(ctrl.text, testFont, ctrl.width)
                ' Measuring wraps at the control width, so height is usually the limit that
                ' decides.
                If measuredSize.Width <= ctrl.width And measuredSize.Height <= ctrl.height Then
                    maxSize = i
                Else : Exit For
                End If
            Next
        Else ' Shrinking Font
            For i As Integer = startSize To endsize Step -1
                testFont = New Font(CurrentFont.FontFamily, i, CurrentFont.Style)
                measuredSize = myLabel.MeasureString(ctrl.text, testFont, ctrl.width)
                If measuredSize.Width <= ctrl.width And measuredSize.Height <= ctrl.height Then
                    maxSize = i
                    Exit For
                End If
            Next
        End If
        ' The font is always replaced, at startSize when no size fits.
        ctrl.font = New Font(CurrentFont.FontFamily(), maxSize, CurrentFont.Style())
    End Sub

    Public Function XFontSize_ToFit(myObj As Object, txtMargin As Padding, Optional txt As String = "", Optional startsize As Integer = 4, Optional endsize As Integer = 30, Optional t_width As Integer = -1, Optional auxtext As Boolean = False) As Integer
        Dim myLabel As New Label
        Dim mySize As New SizeF
        ' This runs outside the Try, so a myObj without AuxspacePercent throws to the caller
        ' instead of returning sn(10).
        Dim aux As Integer = myObj.Height * (myObj.AuxspacePercent / 100)
        Try
            If auxtext Then
                myLabel.Height = aux
                myLabel.Width = myObj.Width - myObj.auxtextMargin.Left - myObj.auxtextMargin.Right
                myLabel.Font = myObj.AuxFont
            Else
                myLabel.Height = myObj.Height - aux
                myLabel.Width = myObj.Width - txtMargin.Left - txtMargin.Right
                myLabel.Font = myObj.Font
            End If
            If txt = "" Then txt = myObj.Text
            If txt = "" Then Return 10
            Dim measureEvaluation As Graphics = myLabel.CreateGraphics()
            Dim testFont As Font = myLabel.Font
            Dim k As Integer = startsize
            ' With the default t_width the text margins are taken off twice. For a width of 200
            ' with margins of 10 and 10, the label is 180 wide and t_width becomes 160.
            If t_width = -1 Then t_width = myLabel.Width - txtMargin.Horizontal
            If startsize < endsize Then
                For i As Integer = startsize To endsize
                    testFont = New Font(testFont.FontFamily, i, testFont.Style)
                    mySize = measureEvaluation.MeasureString(txt, testFont, vbSettings.frmPageWidth)
                    If mySize.Width <= t_width Then
                        k = i
                    Else
                        Exit For
                    End If
                Next
            Else
                For i As Integer = startsize To endsize Step -1
                    testFont = New Font(testFont.FontFamily, i, testFont.Style)
                    mySize = measureEvaluation.MeasureString(txt, testFont, vbSettings.frmPageWidth)
                    If mySize.Width <= t_width Then
                        k = i
                        Exit For
                    End If
                Next
            End If
            Return k
        Catch ex As Exception
            Beep()
        End Try
        Return sn(10)
    End Function

    Public Function GetTextWidth(text As String, c As Control, Optional f As Font = Nothing) As Integer
        Dim szF As New SizeF
        If f Is Nothing Then f = c.Font
        szF = c.CreateGraphics.MeasureString(text, f, vbSettings.frmPageWidth)
        Return szF.Width
    End Function

    Public Sub DoScrollGesture(sender As Object, NoOfButs As Integer, NoOfVisButs As Integer, ByRef scrollPanel As pnl_SimplePanel, ByRef scrollpanelHolder As pnl_SimplePanel, ByRef UpArrow As Object, ByRef dwnArrow As Object, Val As Single)
        Dim TopPoint As Integer
        ' Top is clamped to the range from -(panel height - holder height) to 0. With a panel of
        ' 600, a holder of 200, Top -350 and Val -100, 450 + 200 is not below 600, so Top becomes
        ' -400.
        If scrollPanel.Top + Val > 0 Then
            TopPoint = 0
        ElseIf Math.Abs(scrollPanel.Top + Val) + scrollpanelHolder.Height < scrollPanel.Height Then
            TopPoint = scrollPanel.Top + Val
        Else
            TopPoint = -1 * (scrollPanel.Height - scrollpanelHolder.Height)
        End If
        ' The arrows change only when the panel actually moved.
        If TopPoint <> scrollPanel.Top Then
            scrollPanel.Top = TopPoint
            scrollPanel.Update()
            If TopPoint < 0 Then
                UpArrow.Enabled = True
            Else
                UpArrow.Enabled = False
            End If
            If Math.Abs(TopPoint) + scrollpanelHolder.Height < scrollPanel.Height Then
                dwnArrow.Enabled = True
            Else
                dwnArrow.Enabled = False
            End If
        End If
    End Sub

    Public Function DoScrollReleasedPanel(ByRef Buts() As pnl_SimplePanel, ByRef scrollpanel As pnl_SimplePanel, buttonCount As Integer) As Integer
        ' buttonCount is the last index, so Buts needs buttonCount + 1 entries.
        For i As Integer = 0 To buttonCount
            ' This picks the first button whose vertical midpoint is below the visible top, and
            ' snaps to it.
            If Buts(i).Top + Buts(i).Height / 2 > (-1 * scrollpanel.Top) Then
                DoGestureStop_V(scrollpanel, Buts(i).Top)
                scrollpanel.Update()
                Return i
            End If
        Next
        ' 0 is returned both when button 0 matched and when nothing matched.
        Return 0
    End Function

    Public Sub DoGestureStop_H(Obj As pnl_SimplePanel, pos As Integer)
        ' Math.Abs treats Left as a non-positive scroll offset.
        Dim currPos = Math.Abs(Obj.Left)
        If currPos < pos Then
            ' This blocks until done and repaints on each step. Steps shrink as the target nears:
            ' from 0 to 130 the positions are 50, 100, 125, 130.
            Do While currPos < pos
                If pos - currPos < 10 Then
                    currPos = currPos + 5
                ElseIf pos - currPos < 50 Then
                    currPos = currPos + 25
                ElseIf pos - currPos >= 50 Then
                    currPos = currPos + 50
                End If
                ' The last step is clamped so the loop cannot overshoot pos.
                If currPos > pos Then currPos = pos
                Obj.Left = (-1) * currPos
                Obj.Update()
            Loop
        ElseIf currPos > pos Then
            Do While pos < currPos
                If currPos - pos < 10 Then
                    currPos = currPos - 5
                ElseIf currPos - pos < 50 Then
                    currPos = currPos - 25
                ElseIf currPos - pos >= 50 Then
                    currPos = currPos - 50
                End If
                If pos > currPos Then currPos = pos
                Obj.Left = (-1) * currPos
                Obj.Update()
            Loop
        End If
    End Sub

    Public Sub DoGestureStop_V(Obj As pnl_SimplePanel, pos As Integer)
        Try
            Dim currPos = Math.Abs(Obj.Top)
            If currPos < pos Then
                ' Steps are 50, 35, 20 or 10 by remaining distance. Any exception ends the
                ' animation where it is.
                Do While currPos < pos
                    If pos - currPos < 10 Then
                        currPos = currPos + 10
                    ElseIf pos - currPos < 50 Then
                        currPos = currPos + 20
                    ElseIf pos - currPos < 100 Then
                        currPos = currPos + 35
                    Else
                        currPos = currPos + 50
                    End If
                    If currPos > pos Then currPos = pos
                    Obj.Top = (-1) * currPos
                    Obj.Parent.Update()
                Loop
            ElseIf currPos > pos Then
                Do While pos < currPos
                    If currPos - pos < 10 Then
                        currPos = currPos - 10
                    ElseIf currPos - pos < 50 Then
                        currPos = currPos - 20
                    ElseIf currPos - pos < 100 Then
                        currPos = currPos - 35
                    Else
                        currPos = currPos - 50
                    End If
                    If pos > currPos Then currPos = pos
                    Obj.Top = (-1) * currPos
                    Obj.Update()
                Loop
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub WaitDisplay_2(Owner As Form, STATUS As Boolean, Optional Txt As String = "", Optional AuxTxt As String = "", Optional pos As Point = Nothing, Optional size As Size = Nothing, Optional Bold As Boolean = True)
        Dim pp As Integer = pos.X
        Dim pp2 As Integer = pos.Y
        Dim ss As Integer = size.Width
        Dim ss2 As Integer = size.Height
        If STATUS = True Then
            ' Only one wait dialog exists. Calling again while it is shown reuses the same
            ' instance.
            If IsNothing(frmNotes) Then frmNotes = New FrmDialog
            ' The given position and size are passed on; -1 is passed for them when omitted.
            If pos = Nothing Then pp = -1 : pp2 = -1
            If size = Nothing Then ss = -1 : ss2 = -1

            frmNotes.ShowWaitMessage(Owner, Txt, AuxTxt, ContentAlignment.MiddleCenter, pp, pp2, ss, ss2, False)
            frmNotes.TopMost = True
            frmNotes.Show()
            frmNotes.Refresh()
        Else
            If Not IsNothing(frmNotes) Then
                frmNotes.Hide()
                ' After hiding, the reference is dropped, so the next show creates a new
                ' FrmDialog.
                frmNotes = Nothing
            End If
        End If
    End Sub

    Public Sub SystemPause(seconds As Integer)
        Dim seconds2 As Integer = seconds * 1000
        ' The calling thread sleeps in steps of 100 ms and no messages are pumped. Zero or
        ' negative values return at once.
        Do While seconds2 > 0
            seconds2 -= 100
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    Public Sub Pause2(MySeconds As Integer)
        Dim Mysecs, Mystart, Myexpire As Double, itsTomorrow As Boolean
        ' Timer counts seconds since midnight. If the wait crosses midnight, the expiry is counted
        ' from midnight and the loop first waits for Timer to wrap below the start. At 86390 with
        ' a wait of 30, Mysecs is 10 and the expiry is 20 after midnight.
        Mysecs = 86400 - DateAndTime.Timer
        Mystart = DateAndTime.Timer
        If MySeconds > Mysecs Then
            itsTomorrow = False : Myexpire = MySeconds - Mysecs
        Else : Myexpire = Mystart + MySeconds : itsTomorrow = True
        End If
        ' This busy-waits without yielding the thread.
        Do
            If itsTomorrow = False Then If DateAndTime.Timer < Mystart Then itsTomorrow = True
            If itsTomorrow And DateAndTime.Timer >= Myexpire Then
                Exit Do
            End If
        Loop

    End Sub

    Public Sub pause_Sec(ByVal sec As Integer)
        Dim hasPast As Boolean = False
        Dim startTime As Date = Now

        ' This busy-waits on the clock. sec <= 0 returns on the first check.
        While hasPast = False
            If DateDiff(DateInterval.Second, startTime, Now) >= sec Then
                Return
            End If
        End While

    End Sub

    Public Function trimWhiteSpaces(input As String) As String
        ' Spaces and tabs are removed anywhere in the string. Other whitespace such as line breaks
        ' stays, so "a b\tc" gives "abc".
        Return Replace(Replace(input, " ", ""), vbTab, "")
    End Function

    Public Function IsValidFileName(ByVal FileName As String) As Boolean
        ' The set of invalid file name characters is checked.
        For Each invalidPathChar As Char In System.IO.Path.GetInvalidFileNameChars
            If FileName.IndexOf(invalidPathChar) >= 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns true for Nothing, for an empty array, or when every element is Nothing.
    ''' </summary>
    Public Function IsEmpty(TheObj() As Object) As Boolean
        If IsNothing(TheObj) Then Return True
        For X As Integer = 0 To TheObj.Length - 1
            If IsNothing(TheObj(X)) = False Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same rule as IsEmpty. Elements are reached by index through the enumeration.
    ''' </summary>
    Public Function IsEmptyList(TheObj As IEnumerable(Of Object)) As Boolean
        If IsNothing(TheObj) Then Return True
        For X As Integer = 0 To TheObj.Count - 1
            If IsNothing(TheObj(X)) = False Then Return False
        Next
        Return True
    End Function

    Public Sub CreateMessage(ByRef mypanel As pnl_SimplePanel, Msg As String, Keys As String, ByRef but() As but_SimpleButton)
        Set_Dialog_New(mypanel)
        ' Do some button layout
        Dim mykeys() As String
        Dim mybuttonCount As Integer = 0
        If Keys <> "" Then
            mykeys = Split(Keys, "|")
            ' Empty segments count here for width, but they get no button below.
            mybuttonCount = UBound(mykeys) + 1
        End If
        Dim pnlWidth As Integer = mypanel.Width
        With mypanel
            Dim measureEvaluation As Graphics = .CreateGraphics()
            Dim mySize As SizeF = measureEvaluation.MeasureString(Msg, .Font)
            ' The panel is as wide as the text plus sn(40) if that is more than sn(120) per key,
            ' and otherwise the larger of sn(400) and sn(120) per key. With sn = 1, a 250-wide text
            ' and 3 keys give 290, which is not above 360, so the width is 400.
            If mySize.Width + sn(40) > mybuttonCount * sn(120) Then
                .Width = mySize.Width + sn(40)
            Else
                .Width = Math.Max(sn(400), mybuttonCount * sn(120))
            End If
            If .Width < pnlWidth Then .Width = pnlWidth
            ' The page cap is checked after the minimum, so the cap wins.
            If .Width > vbSettings.frmPageWidth Then .Width = vbSettings.frmPageWidth - sn(40)

            ' Height is measured at the new width, so the wrapping matches. sn(80) leaves room for
            ' the button row.
            Dim h As Integer = GetTextHeight(Msg, mypanel, .Font)
            .Height = h + sn(80)
        End With
        mypanel.Text = (Msg)

        If mybuttonCount > 0 Then
            ' We have buttons to draw
            Dim keys2() As String = Split(Keys, "|")
            Dim i As Integer = -1
            ' Keys are laid out from the last to the first. The last key becomes but(0) at the far
            ' right, and each earlier key goes to its left.
            For j As Integer = UBound(keys2) To 0 Step -1
                If keys2(j) <> "" Then
                    i += 1
                    ' but ends with exactly one entry per non-empty key. With no keys it is left
                    ' untouched.
                    ReDim Preserve but(i)
                    but(i) = New but_SimpleButton
                    Set_FunctionButton_New(but(i), -1)
                    With but(i)
                        .Parent = mypanel
                        ' Tag holds the right-to-left index, and not the key's position in Keys.
                        .Tag = i
                        .Width = sn(100)
                        If GetTextWidth(keys2(j), but(i), .Font) > .Width Then .Width = GetTextWidth(keys2(j), but(i), .Font) + sn(20)
                        .Height = sn(30)
                        .CanLock = False
                        If i = 0 Then
                            .Left = mypanel.Width - .Width - sn(20)
                        Else
                            .Left = but(i - 1).Left - .Width - sn(10)
                        End If
                        .Top = mypanel.Height - .Height - sn(15)
                    End With
                    but(i).Text = keys2(j)
                End If
            Next
        End If
    End Sub

    Public Function ReturnColor(myColor As String) As Color
        If myColor = "B" Then
            Return Color.RoyalBlue
        ElseIf myColor = "G" Then
            Return Color.GreenYellow
        ElseIf myColor = "Y" Then
            Return Color.Gold
        Else
            ' Codes are case-sensitive. A name that is not a known colour gives a colour whose
            ' ARGB is all zero.
            Return Color.FromName(myColor)
        End If
    End Function

End Module
