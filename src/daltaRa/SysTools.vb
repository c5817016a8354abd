Imports System.IO
Imports daltaRa.Common
Imports daltaRa.BusinessLayer
Imports daltaRa.ApplicationLayer
Imports System.Text
Imports System.Collections.Generic
Imports System.Linq
Module SysTools

    Private ChangedCol As System.Drawing.Color
    Public Const GW_HWNDFIRST As Integer = 0
    Public Const GW_HWNDNEXT As Integer = 2

    Public Declare Function GetActiveWindow Lib "User" () As Integer
    Public Declare Function GetWindow Lib "User" (ByVal hWnd As Integer, ByVal wCmd As Integer) As Integer
    Public Declare Function SetActiveWindow Lib "User" (ByVal hWnd As Integer) As Integer

    Public Sub SetPos(ByVal sender As System.Windows.Forms.Form)
        sender.Left = SystemSettings.frmPageLeft
        sender.Top = SystemSettings.frmPageTop
    End Sub


    Public Function ToBoolean(ByVal value As String) As Boolean
        ' Matching is by prefix after trimming and upper-casing, so "yes", " True " and "10" all
        ' give True. Passing Nothing throws a NullReferenceException.
        Dim str = value.ToUpper.Trim
        If str.ToUpper.StartsWith("YES") Then
            Return True
        End If
        If str.ToUpper.StartsWith("TRUE") Then
            Return True
        End If
        If str.ToUpper.StartsWith("1") Then
            Return True
        End If
        Return False
    End Function

    Public pnlStatus_H As Integer

    ''' <summary>
    ''' The order of attempts is fixed. First the given font at its size is tried, then a bold font
    ''' as regular at the same size, then sizes sn(14) down to sn(6). Text fits only when its
    ''' wrapped height is strictly below the control height.
    ''' </summary>
    Public Sub FitText(ByVal ctrl As System.Windows.Forms.Control, Optional ByVal Txt As String = "", Optional ByVal fnt As Font = Nothing)
        If fnt Is Nothing Then fnt = ctrl.Font
        If Txt = "" Then Txt = ctrl.Text
        If Txt <> "" Then
            ctrl.Text = Txt
            If GetTextHeight(Txt, ctrl, fnt) < ctrl.Height Then
                ctrl.Font = fnt
                Exit Sub
            Else
                If fnt.Style = FontStyle.Bold Then
                    fnt = eFont.Font(fnt.FontFamily, fnt.Size, FontStyle.Regular)
                    If GetTextHeight(Txt, ctrl, fnt) < ctrl.Height Then
                        ctrl.Font = fnt
                        Exit Sub
                    End If
                End If
                If GetTextHeight(Txt, ctrl, fnt) > ctrl.Height Then
                    For i As Integer = 14 To 6 Step -1
                        fnt = eFont.Font(fnt.FontFamily, sn(i), fnt.Style)
                        If GetTextHeight(Txt, ctrl, fnt) < ctrl.Height Then
                            ctrl.Font = fnt
                            Exit Sub
                        End If
                    Next
                End If
                ' When no size fits, the last font tried stays on the control, which is the
                ' smallest step.
                ctrl.Font = fnt
            End If
        Else
            ' An empty text, whether passed in or taken from the control, leaves the control blank
            ' and its font unchanged.
            ctrl.Text = ""
        End If

    End Sub

    Public Sub doBeep()
        Dim SoundFile As String
        If SystemSettings.KeyboardSoundOn Then
            SoundFile = System.IO.Path.Combine(daltaRaSpecialFolders.RootFolder, "Blip.wav")
            Dim myfile As New FileInfo(SoundFile)
            ' A missing sound file is skipped without error. Playback does not wait for the sound
            ' to finish.
            If myfile.Exists Then My.Computer.Audio.Play(myfile.FullName)
        End If
    End Sub

    Public Function Unify(ByVal UniText As String) As String

        ' Trim and UCase turn Nothing into an empty string, so callers get "" rather than an
        ' exception.
        Return UCase(Trim(UniText))

    End Function

    Public Function GetSplit(ByVal index As Integer, ByVal text As String, Optional ByVal delimiter As String = "|", Optional ByVal unified As Boolean = False) As String
        'An improved Function for spliting text

        Dim mySplit() As String = {""}
        mySplit = Split(text, delimiter)
        ' An index of -1 selects the last field. For example, GetSplit(-1, "a|b|c") returns "c".
        ' No other negative index gets this treatment.
        If index = -1 Then
            index = UBound(mySplit)
        End If

        ' An index past the end returns an empty string, so GetSplit(5, "a|b") gives "". An empty
        ' text splits into a single empty field.
        If index < mySplit.Length Then
            If unified = True Then
                Return Unify(mySplit(index))
            Else
                Return mySplit(index)
            End If
        Else
            Return String.Empty
        End If
    End Function


    Public Function NormalCase(ByVal text As String) As String
        Dim sb As New StringBuilder
        Dim textLength As Integer = Len(text)
        For i As Integer = 1 To textLength
            If i = 1 Then
                ' Only the first character of the whole text is upper-cased, so "hELLO wORLD"
                ' becomes "Hello world".
                sb.Append(UCase(Mid(text, i, 1)))
            Else
                sb.Append(LCase(Mid(text, i, 1)))
            End If
        Next
        Return sb.ToString
    End Function

    Public Function sd(ByVal no As Single) As Integer
        ' Math.Round uses banker's rounding. With DeckScaleFactor 1.5, sd(5) = Round(7.5) = 8 but
        ' sd(3) = Round(4.5) = 4.
        Return Math.Round(no * DeckScaleFactor)
    End Function


    Public DeckScaleFactor As Single

    Public Function rds(ByVal no As Object) As Integer
        ' Val reads a leading number and ignores the rest, so "12mm" gives 12 and "abc" gives 0.
        If TypeOf (no) Is String Then no = Val(no)
        ' The Double product is rounded to Integer on return. With RunDeckScaling 0.5, rds(5) =
        ' 2.5, which becomes 2, and rds(7) = 3.5, which becomes 4.
        Return RunDeckScaling * CInt(no)
    End Function
    Public RunDeckScaling As Double

    Public Function sn(ByVal int As Object) As Integer
        ' CInt rounds the input before scaling, so 10.5 is scaled as 10.
        Return CInt(int) * SystemSettings.scalefactor
    End Function

    ''' <summary>
    ''' sn for the pages that always fill the screen (the viewers): the screen-size percent that
    ''' windowed pages are scaled by is left out.
    ''' </summary>
    Public Function Fixed_sn(ByVal int As Object) As Integer
        Dim scale As Single = SystemSettings.scalefactor
        If Not AppGlobals.DISPLAY.isFullScreen AndAlso SystemSettings.ScreenSizePercent > 0 Then scale = scale * 100.0F / SystemSettings.ScreenSizePercent
        Return CInt(CInt(int) * scale)
    End Function


    Public Enum VarsSortType
        ByPriority
        ByGroup
    End Enum

    Public Function GetFontStyle(ByVal fs As String) As FontStyle
        Select Case Unify(fs)
            ' Codes are trimmed and upper-cased first. Combinations such as "BI", and unknown
            ' codes, give Regular.
            Case "B" : Return FontStyle.Bold
            Case "I" : Return FontStyle.Italic
            Case "R" : Return FontStyle.Regular
            Case "S" : Return FontStyle.Strikeout
            Case "U" : Return FontStyle.Underline
            Case Else : Return FontStyle.Regular
        End Select
    End Function

    Public Enum AlphaNumeric
        Alpha
        Numeric
    End Enum

    Public Function GetSplitAlphaNumeric(ByVal Text As String, ByVal an As AlphaNumeric)
        Dim textLength As Integer = Len(Text)
        Dim start As Integer
        For i As Integer = 1 To textLength
            ' The first position whose remaining text is numeric marks where the number starts.
            ' For "Arial12", start is 6, the Alpha part is "Arial" and the Numeric part is sn(12).
            If IsNumeric(Mid(Text, i)) Then
                start = i
                Exit For
            End If
        Next
        If an = AlphaNumeric.Alpha Then
            If start = 0 Then
                Return Text
            Else
                Return Mid(Text, 1, start - 1)
            End If
        Else
            If an = AlphaNumeric.Numeric Then
                If start <> 0 Then
                    Return sn(CSng(Mid(Text, start)))
                Else
                    ' When the text has no numeric tail, Numeric returns an unscaled 1 while a
                    ' found value is returned scaled through sn.
                    Return 1
                End If
            Else
                Return ""
            End If
        End If
    End Function

    Public Function ReturnSplit(ByVal Text As String, ByVal index As Integer) As String
        Dim mySplit() As String = Split(Text, ",")
        ' Fields are comma-separated and zero-based. An index past the last field returns "".
        If UBound(mySplit) >= index Then
            Return mySplit(index)
        Else
            Return ""
        End If
    End Function

    Public Function CheckForRecoveredWorkflow() As FileInfo

        Dim bCreatedNew As Boolean = True
        Return Nothing

    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetTextHeight(ByVal text As String, ByVal c As System.Windows.Forms.Control, ByVal f As Font) As Integer
        Dim sg As SizeF = New SizeF()
        Dim grf As Graphics = c.CreateGraphics()
        ' The text wraps at the control width, and the Single height is rounded to Integer.
        sg = grf.MeasureString(text, f, c.Width)
        Return sg.Height
    End Function

    Public Function FontSize_ToFit(ByVal myObj As System.Windows.Forms.Control, ByVal txtMargin As Windows.Forms.Padding, ByVal txt As String, Optional ByVal startsize As Integer = 4, Optional ByVal endsize As Integer = 30, Optional ByVal t_width As Integer = -1, Optional ByVal t_height As Integer = -1) As Integer
        Dim sg As SizeF = New SizeF()
        Dim lbl As New Label
        Try
            If t_width = -1 Then t_width = myObj.Width - txtMargin.Left - txtMargin.Right
            If t_height = -1 Then t_height = 10000


            lbl.Width = t_width
            lbl.Height = t_height
            lbl.Font = myObj.Font
            Dim grf As Graphics = lbl.CreateGraphics


            Dim f As Font = lbl.Font
            Dim retval As Integer = startsize
            If startsize < endsize Then
                ' Sizes go up until the first one that no longer fits, and the last fitting size
                ' is returned. If startsize itself does not fit, startsize is returned.
                For i As Integer = startsize To endsize
                    f = eFont.Font(f.FontFamily, i, f.Style)
                    ' Text is wrapped at the page width, not at t_width, so the width test only
                    ' catches text wider than the target.
                    sg = grf.MeasureString(txt, f, SystemSettings.frmPageWidth)
                    If sg.Width <= t_width And sg.Height <= t_height Then
                        retval = i
                    Else
                        Exit For
                    End If
                Next
            Else
                ' A descending range returns the first size that fits. If none fits, startsize is
                ' returned. Equal start and end sizes take this branch.
                For i As Integer = startsize To endsize Step -1
                    f = eFont.Font(f.FontFamily, i, f.Style)
                    sg = grf.MeasureString(txt, f, SystemSettings.frmPageWidth)
                    If sg.Width <= t_width And sg.Height <= t_height Then
                        retval = i
                        Exit For
                    End If
                Next

            End If
            Return retval

        Catch ex As Exception
            ' Any failure while measuring falls back to a scaled size of 10, while the sizes found
            ' by the loops are not scaled.
            GoTo DefaultReturn
        End Try
DefaultReturn:
        Return sn(10)
    End Function

    Public Function FontSize_ToFit_Auto(ByVal myObj As Object, Optional ByVal txt As String = "", Optional ByVal startsize As Integer = 4, Optional ByVal endsize As Integer = 40, Optional ByVal auxtext As Boolean = False) As Integer
        Dim sg As SizeF = New SizeF()
        Dim lbl As New Label

        If txt = "" Then txt = myObj.Text
        ' An empty text returns an unscaled 10, unlike the scaled sn(10) returned on failure.
        If txt = "" Then Return 10
        Dim LnCount As Integer = 0
        Try
            ' Controls without AuxSpacePercent leave LnCount at 0, so no space is reserved for
            ' auxiliary text.
            LnCount = (myObj.Height * (myObj.AuxSpacePercent / 100))
        Catch
        End Try
        Try

            Dim h As Integer
            Dim w As Integer
            If auxtext Then
                h = LnCount - myObj.auxtextMargin.Top - myObj.auxtextMargin.Bottom
                w = myObj.Width - myObj.auxtextMargin.Left - myObj.auxtextMargin.Right
                lbl.Font = CType(myObj.AuxFont, Drawing.Font)
            Else
                h = myObj.Height - LnCount - myObj.TextMargin.Top - myObj.TextMargin.Bottom
                w = myObj.Width - myObj.textMargin.Left - myObj.textMargin.Right
                lbl.Font = CType(myObj.Font, Drawing.Font)
            End If


            Dim grf As Graphics = lbl.CreateGraphics

            Dim f As Font = lbl.Font



            Dim retval As Integer = startsize
            Dim mytxt() As Object = txt.Split(Environment.NewLine)
            Dim mxLngth As Integer = 0
            Dim mxLngthItem As Integer = -1
            ' Only the widest line at the starting font is carried forward, and only its width is
            ' checked against w.
            For x As Integer = 0 To mytxt.Count - 1
                sg = grf.MeasureString(mytxt(x), f, SystemSettings.frmPageWidth)


                If sg.Width > mxLngth Then
                    mxLngth = sg.Width
                    mxLngthItem = x
                End If
            Next


            If startsize < endsize Then
                For i As Integer = startsize To endsize
                    f = eFont.Font(f.FontFamily, i, f.Style)

                    sg = grf.MeasureString(mytxt(mxLngthItem), f, SystemSettings.frmPageWidth)
                    If sg.Width <= w Then
                        retval = i
                    Else

                        Exit For
                    End If
                Next
            Else

                For i As Integer = startsize To endsize Step -1
                    f = eFont.Font(f.FontFamily, i, f.Style)
                    sg = grf.MeasureString(mytxt(mxLngthItem), f, SystemSettings.frmPageWidth)
                    If sg.Width <= w Then
                        retval = i
                        Exit For
                    End If
                Next

            End If
            Return retval
        Catch ex As Exception
            GoTo DefaultReturn
        End Try
DefaultReturn:
        Return sn(10)

    End Function

    ''' <summary>
    ''' Both width and height of the control bound the fit. The chosen size is applied to the
    ''' control rather than returned.
    ''' </summary>
    Public Sub FontToFitTextBox(ByRef ctrl As Object, ByVal startSize As Integer, ByVal endsize As Integer)
        Dim sg As SizeF = New SizeF()
        Dim grf As Graphics = ctrl.CreateGraphics()
        Dim f As Font = ctrl.Font
        Dim retval As Integer = startSize
        If startSize < endsize Then
            For i As Integer = startSize To endsize
                f = eFont.Font(f.FontFamily, i, f.Style)
                sg = grf.MeasureString(ctrl.text, f, ctrl.width)
                If sg.Width <= ctrl.width And sg.Height <= ctrl.height Then
                    retval = i
                Else
                    Exit For
                End If
            Next
        Else
            For i As Integer = startSize To endsize Step -1
                f = eFont.Font(f.FontFamily, i, f.Style)
                sg = grf.MeasureString(ctrl.text, f, ctrl.width)
                If sg.Width <= ctrl.width And sg.Height <= ctrl.height Then
                    retval = i

                    Exit For
                End If
            Next

        End If
        ctrl.font = eFont.Font(f.FontFamily, retval, f.Style)

    End Sub


    <System.Runtime.CompilerServices.Extension()>
    Public Function GetTextWidth(ByVal text As String, ByVal c As System.Windows.Forms.Control, Optional ByVal f As Font = Nothing) As Integer
        Dim sg As SizeF = New SizeF()
        If f Is Nothing Then
            f = c.Font
        End If
        Dim grf As Graphics = c.CreateGraphics()
        ' Measuring wraps only at the page width, so the result is the width of a single line for
        ' most texts.
        sg = grf.MeasureString(text, f, SystemSettings.frmPageWidth)
        Return sg.Width
    End Function


    Public Sub DoScrollGestureText(ByVal scrollPanel As Object, ByRef scrollpanelHolder As pnl_SimplePanel, ByRef UpArrow As but_IndentedRound, ByRef dwnArrow As but_IndentedRound, ByVal Val As Single)
        Dim toScroll As Integer
        ' Top is 0 or negative, and Val is the drag delta. The result is clamped between 0 and
        ' -(content height - holder height). For content 1000 and holder 400, with Top -550 and
        ' Val -100, the result clamps to -600.
        If scrollPanel.Top + Val > 0 Then
            toScroll = 0
        Else

            If Math.Abs(scrollPanel.Top + Val) + scrollpanelHolder.Height < scrollPanel.Height Then
                toScroll = scrollPanel.Top + Val
            Else
                toScroll = (-1 * (scrollPanel.Height - scrollpanelHolder.Height))
            End If


        End If
        ' Nothing is repainted, and the arrows keep their state, when the clamped position has not
        ' moved.
        If toScroll <> scrollPanel.Top Then
            scrollPanel.Top = toScroll
            scrollPanel.Update()
            ' Either arrow may be Nothing here. DoScrollGesture below needs both.
            If Not IsNothing(UpArrow) Then
                If toScroll < 0 Then
                    UpArrow.Enabled = True
                Else
                    UpArrow.Enabled = False
                End If
            End If
            If Not IsNothing(dwnArrow) Then
                If Math.Abs(toScroll) + scrollpanelHolder.Height < scrollPanel.Height Then
                    dwnArrow.Enabled = True
                Else
                    dwnArrow.Enabled = False
                End If
            End If
        End If
    End Sub

    Public Function DoScrollReleasedText(ByRef Owner As Object) As Integer

        For i As Integer = 0 To Owner.NoOfLines - 1
            ' Snaps to the first line whose midpoint is still below the top edge, which is the
            ' first line at least half visible. Returns 0 when no line qualifies.
            If Owner.LinePos(i) + (Owner.Lineheight(i) / 2) > -1 * Owner.Top Then
                DoGestureStop_VText(Owner, Owner.LinePos(i))
                Owner.Update()

                Return i
            End If
        Next

        Return 0

    End Function

    Public Sub DoGestureStop_VText(ByVal Obj As RCTextDisp, ByVal pos As Integer)
        Dim Pscroll As Integer = Math.Abs(Obj.Top)
        ' Step sizes shrink as the target nears: 50 while 50 or more away, 10 under 50, 5 under
        ' 10. Clamping makes the last step land exactly on pos. Each Update repaints at once, so
        ' the loop animates on the calling thread until it finishes.
        If Pscroll < pos Then
            Do
                If pos - Pscroll < 10 Then
                    Pscroll += 5
                ElseIf pos - Pscroll < 50 Then
                    Pscroll += 10
                ElseIf pos - Pscroll >= 50 Then
                    Pscroll += 50

                End If
                If Pscroll > pos Then
                    Pscroll = pos
                End If
                Obj.Top = Pscroll * -1
                Obj.Update()

            Loop Until Pscroll >= pos


        ElseIf Pscroll > pos Then
            Do
                If Pscroll - pos < 10 Then
                    Pscroll -= 5
                ElseIf Pscroll - pos < 50 Then
                    Pscroll -= 10
                ElseIf Pscroll - pos >= 50 Then
                    Pscroll -= 50

                End If
                If pos > Pscroll Then
                    Pscroll = pos
                End If
                Obj.Top = Pscroll * -1
                Obj.Update()

            Loop Until pos >= Pscroll

        End If
    End Sub


    Public Sub DoScrollGesture(ByVal sender As Object, ByVal NoOfButs As Integer, ByVal NoOfVisButs As Integer, ByRef scrollPanel As pnl_SimplePanel, ByRef scrollpanelHolder As pnl_SimplePanel, ByRef UpArrow As Object, ByRef dwnArrow As Object, Optional ByVal Val As Single = 0)

        Try
            ' Content that fits inside the holder and is not offset cannot scroll. Any error while
            ' reading the panels also ends the gesture silently.
            If scrollPanel.Height <= scrollpanelHolder.Height And scrollPanel.Top >= 0 Then
                'No scroll panel
                Exit Sub
            End If
        Catch
            Exit Sub
        End Try

        Dim toScroll As Integer
        If scrollPanel.Top + Val > 0 Then
            toScroll = 0
        Else

            If Math.Abs(scrollPanel.Top + Val) + scrollpanelHolder.Height < scrollPanel.Height Then
                toScroll = scrollPanel.Top + Val
            Else
                toScroll = (-1 * (scrollPanel.Height - scrollpanelHolder.Height))
            End If


        End If
        If toScroll > 0 Then
            toScroll = 0
        End If
        If toScroll <> scrollPanel.Top Then
            scrollPanel.Top = toScroll
            scrollPanel.Update()
            If toScroll < 0 Then
                UpArrow.Enabled = True
            Else
                UpArrow.Enabled = False
            End If
            If Math.Abs(toScroll) + scrollpanelHolder.Height < scrollPanel.Height Then
                dwnArrow.Enabled = True
            Else
                dwnArrow.Enabled = False
            End If
        End If
    End Sub


    Public Function DoScrollReleasedPanel(ByRef Buts() As pnl_SimplePanel, ByRef scrollpanel As pnl_SimplePanel, ByVal buttonCount As Integer) As Integer
        'Snap to closest button

        For i = 0 To buttonCount
            ' The loop runs 0 To buttonCount inclusive, so Buts needs at least buttonCount + 1
            ' entries. If no button qualifies, the function returns 0.
            If Buts(i).Top + (Buts(i).Height / 2) > -1 * scrollpanel.Top Then
                DoGestureStop_V(scrollpanel, Buts(i).Top)
                scrollpanel.Update()
                Return i
            End If
        Next
    End Function


    Public Function DoScrollReleasedList(ByRef Buts As List(Of but_ListButton), ByRef scrollpanel As pnl_SimplePanel, ByVal buttonCount As Integer) As Integer
        'Snap to closest button

        For i = 0 To buttonCount
            If Buts(i).Top + (Buts(i).Height / 2) > -1 * scrollpanel.Top Then
                DoGestureStop_V(scrollpanel, Buts(i).Top)
                scrollpanel.Update()
                Return i
            End If
        Next
    End Function

    Public Function DoScrollReleasedGroupedList(ByRef Buts As List(Of List(Of but_ListButton)), ByRef butsHead As List(Of but_ListButton), ByRef pnls As List(Of pnl_SimplePanel), ByRef scrollpanel As pnl_SimplePanel, ByVal catorder As List(Of catDisp)) As Integer
        'Snap to closest button
        Dim actualindex As Integer
        Dim pos As Integer = Math.Abs(scrollpanel.Top)
        For i = 0 To pnls.Count - 1
            actualindex = catorder(i).index
            ' Panels are visited in catorder display order, and the return value is that display
            ' position, not the panel index.
            If pnls(actualindex).Top < pos And pnls(actualindex).Top + pnls(actualindex).Height > pos Then
                For j = 0 To Buts(actualindex).Count - 1
                    If pnls(actualindex).Top + Buts(actualindex)(j).Top < pos And pnls(actualindex).Top + Buts(actualindex)(j).Top + Buts(actualindex)(j).Height > pos Then
                        ' Past the middle of a button, the list snaps to the end of that button.
                        ' Otherwise it snaps to the button's top. Top is set directly, with no
                        ' animation.
                        If pnls(actualindex).Top + Buts(actualindex)(j).Top + (Buts(actualindex)(j).Height / 2) < pos Then
                            scrollpanel.Top = -1 * pnls(actualindex).Top - Buts(actualindex)(j).Top - Buts(actualindex)(j).Height
                        Else
                            scrollpanel.Top = -1 * pnls(actualindex).Top - Buts(actualindex)(j).Top
                        End If

                        Exit For
                    End If
                Next

                Return i
            End If
        Next
    End Function

    Public Class catDisp
        Public index As Integer
        Public order As Integer
        Public visible As Boolean
        Public category As String
    End Class
    Public Function DoScrollReleasedVars(ByRef Buts As List(Of but_ListButton), ByRef scrollpanel As pnl_SimplePanel, ByVal buttonCount As Integer) As Integer
        'Snap to closest button
        For i = 0 To buttonCount
            If Buts(i).Top + (Buts(i).Height / 2) > -1 * scrollpanel.Top Then

                DoGestureStop_V(scrollpanel, Buts(i).Top)
                scrollpanel.Update()
                Return i
            End If
        Next
    End Function
    Public Function DoScrollReleasedFile(ByRef Buts As List(Of List_Button), ByRef scrollPanel As pnl_SimplePanel, ByVal buttonCount As Integer, ByVal spacer As Integer) As Integer
        'Snap to closest button
        For i = 0 To buttonCount
            ' The spacer leaves a gap above the snapped button, both in the midpoint test and in
            ' the target position.
            If Buts(i).Top + (Buts(i).Height / 2) > -1 * scrollPanel.Top - spacer Then
                DoGestureStop_V(scrollPanel, Buts(i).Top - spacer)
                scrollPanel.Update()
                Return i
            End If
        Next
    End Function
    Public Function DoScrollReleasedFile(ByRef Buts As List(Of but_ListButton), ByRef scrollPanel As pnl_SimplePanel, ByVal buttonCount As Integer, ByVal spacer As Integer) As Integer
        'Snap to closest button
        For i = 0 To buttonCount
            ' These buttons sit inside a sub panel, so the parent's Top is added to get their
            ' position within the scroll panel.
            If Buts(i).Parent.Top + Buts(i).Top + (Buts(i).Height / 2) > -1 * scrollPanel.Top - spacer Then
                DoGestureStop_V(scrollPanel, Buts(i).Parent.Top + Buts(i).Top - spacer)
                scrollPanel.Update()
                Return i
            End If
        Next
    End Function
    Public Function DoScrollReleasedFile(ByRef Buts As List(Of but_Button), ByRef scrollPanel As pnl_SimplePanel, ByVal buttonCount As Integer, ByVal spacer As Integer) As Integer
        'Snap to closest button
        For i = 0 To buttonCount
            If Buts(i).Top + (Buts(i).Height / 2) > -1 * scrollPanel.Top - spacer Then
                DoGestureStop_V(scrollPanel, Buts(i).Top - spacer)
                scrollPanel.Update()
                Return i
            End If
        Next
    End Function

    Public Function DoScrollReleased_H(ByRef Buts As List(Of List_Button), ByRef scrollpanel As pnl_SimplePanel, ByVal nOOfButs As Integer, ByVal spacer As Integer) As Integer
        For i = 0 To nOOfButs
            ' This is the horizontal counterpart of the vertical snaps, using Left and Width in
            ' place of Top and Height.
            If Buts(i).Left + (Buts(i).Width / 2) > -1 * scrollpanel.Left - spacer Then
                DoGestureStop_H(scrollpanel, Buts(i).Left - spacer)
                scrollpanel.Update()
                Return i
            End If
        Next
    End Function

    Public Sub DoGestureStop_H(ByVal Obj As pnl_SimplePanel, ByVal pos As Integer)


        Dim Pscroll As Integer = Math.Abs(Obj.Left)
        If Pscroll < pos Then
            Do
                If pos - Pscroll < 10 Then
                    Pscroll += 5
                ElseIf pos - Pscroll < 50 Then
                    Pscroll += 25
                ElseIf pos - Pscroll >= 50 Then
                    Pscroll += 50

                End If
                If Pscroll > pos Then
                    Pscroll = pos
                End If
                Obj.Left = Pscroll * -1
                Obj.Update()

            Loop Until Pscroll >= pos


        ElseIf Pscroll > pos Then
            Do
                If Pscroll - pos < 10 Then
                    Pscroll -= 5
                ElseIf Pscroll - pos < 50 Then
                    Pscroll -= 25
                ElseIf Pscroll - pos >= 50 Then
                    Pscroll -= 50

                End If
                If pos > Pscroll Then
                    Pscroll = pos
                End If
                Obj.Left = Pscroll * -1
                Obj.Update()

            Loop Until pos >= Pscroll

        End If
    End Sub

    Public Sub DoGestureStop_V(ByVal Obj As pnl_SimplePanel, ByVal pos As Integer)
        Try

            Dim Pscroll As Integer = Math.Abs(Obj.Top)
            If Pscroll < pos Then
                Do
                    ' These are larger steps than the other stop routines, up to 250 when 200 or
                    ' more away. Errors are logged rather than raised.
                    If pos - Pscroll < 10 Then
                        Pscroll += 10
                    ElseIf pos - Pscroll < 50 Then
                        Pscroll += 20
                    ElseIf pos - Pscroll < 100 Then
                        Pscroll += 35
                    ElseIf pos - Pscroll < 200 Then
                        Pscroll += 100
                    Else
                        Pscroll += 250
                    End If
                    If Pscroll > pos Then
                        Pscroll = pos
                    End If
                    Obj.Top = -1 * Pscroll
                    Obj.Parent.Update()

                Loop Until Pscroll >= pos


            ElseIf Pscroll > pos Then
                Do
                    If Pscroll - pos < 10 Then
                        Pscroll -= 10
                    ElseIf Pscroll - pos < 50 Then
                        Pscroll -= 20
                    ElseIf Pscroll - pos < 100 Then
                        Pscroll -= 35
                    ElseIf Pscroll - pos < 200 Then
                        Pscroll -= 100
                    Else
                        Pscroll -= 250
                    End If
                    If pos > Pscroll Then
                        Pscroll = pos
                    End If
                    Obj.Top = -1 * Pscroll
                    Obj.Update()

                Loop Until pos >= Pscroll

            End If
        Catch ex As Exception
            SysDebug.WriteDebugError(ex)
        End Try
    End Sub

    Public Sub DoGestureStop_V2(ByVal Obj As pnl_DragPanel, ByVal pos As Integer)
        Try

            Dim Pscroll As Integer = Math.Abs(Obj.Top)
            If Pscroll < pos Then
                Do
                    If pos - Pscroll < 10 Then
                        Pscroll += 5
                    ElseIf pos - Pscroll < 50 Then
                        Pscroll += 25
                    ElseIf pos - Pscroll >= 50 Then
                        Pscroll += 50

                    End If
                    If Pscroll > pos Then
                        Pscroll = pos
                    End If
                    Obj.Top = -1 * Pscroll
                    Obj.Update()

                Loop Until Pscroll >= pos


            ElseIf Pscroll > pos Then
                Do
                    If Pscroll - pos < 10 Then
                        Pscroll -= 5
                    ElseIf Pscroll - pos < 50 Then
                        Pscroll -= 25

                    ElseIf Pscroll - pos >= 50 Then
                        Pscroll -= 50

                    End If
                    If pos > Pscroll Then
                        Pscroll = pos
                    End If
                    Obj.Top = -1 * Pscroll
                    Obj.Update()

                Loop Until pos >= Pscroll

            End If
        Catch ex As Exception
            SysDebug.WriteDebugError(ex)
        End Try
    End Sub


    Public frmNotes As FrmDialog = Nothing

    Private m_hideCenterFrame As Boolean = False
    Public Sub WaitDisplay(Optional ByVal Owner As Form = Nothing, Optional ByVal STATUS As Boolean = False, Optional ByVal Txt As String = "", Optional ByVal AuxTxt As String = "", Optional ByVal pos As Point = Nothing, Optional ByVal size As Size = Nothing, Optional ByVal overlay As but_Button = Nothing, Optional ByVal myfont As Drawing.Font = Nothing, Optional ByVal disptime As Integer = -1)

        If STATUS Then
            ' A Point or Size of (0,0) equals Nothing, so an explicit origin or zero size is also
            ' turned into -1 before being passed to ShowWaitMessage.
            If pos = Nothing Then
                pos.X = -1 : pos.Y = -1
            End If
            If size = Nothing Then
                size.Width = -1 : size.Height = -1
            End If
            ' One shared dialog serves every wait message. It is created on first use and shown
            ' topmost, and later calls only change its text.
            If IsNothing(frmNotes) Then
                frmNotes = New FrmDialog
                frmNotes.TopMost = True
                frmNotes.Show()
            End If
            frmNotes.ShowWaitMessage(Owner, Txt, AuxTxt, ContentAlignment.MiddleCenter, pos.X, pos.Y, size.Width, size.Height, myfont, disptime)
            frmNotes.Update()
        Else
            If Not IsNothing(frmNotes) Then
                frmNotes.Hide()
                ' Dropping the reference after hiding means the next call with STATUS True builds
                ' a new dialog.
                frmNotes = Nothing
            End If
        End If

    End Sub
    Public Sub SystemPause(ByVal seconds As Integer)
        ' The loop sleeps 100 ms per pass for seconds * 10 passes. For example, 3 seconds gives 30
        ' passes, or 3000 ms. Zero or negative values return at once.
        For i As Integer = seconds * 1000 To 1 Step -100
            System.Threading.Thread.Sleep(100)
        Next
    End Sub

    Public Sub Pause2(ByVal MySeconds As Integer)
        Dim FinalTimer As Double
        Dim Time_Remaining, TWhen_Started As Double
        Dim Precalculated As Boolean

        'Max seconds = 86,400, Or 24 hours
        'This puts a maximum on the delay of 24 hours, 
        'but that should be enough in just about every conceivable situation

        'Number of seconds remaining in the day
        'Use this value to avoid problems if we pass midnight
        Time_Remaining = 86400 - DateAndTime.Timer

        'Number of seconds from Start Of Day to Now
        TWhen_Started = DateAndTime.Timer

        'Do while we haven't passed midnight yet
        If MySeconds > Time_Remaining Then
            Precalculated = False
            ' Timer counts seconds since midnight. If the wait starts at 86390 with MySeconds 30,
            ' Time_Remaining is 10 and FinalTimer is 20. The loop first waits for Timer to fall
            ' below the start, then for it to reach 20.
            FinalTimer = MySeconds - Time_Remaining
        Else
            FinalTimer = TWhen_Started + MySeconds
            Precalculated = True
        End If

        'Loop while the current number of seconds since the start of today, is still
        'Less then the 1st precalculated OR the current number of seconds since today has started
        'is still less than the second precalculated. This handles the change of day situation.


        Do
            If Not Precalculated Then
                If DateAndTime.Timer < TWhen_Started Then Precalculated = True
            End If
            If (Precalculated = True) And (DateAndTime.Timer >= FinalTimer) Then Exit Do

        Loop

    End Sub

    Public Sub pause_Sec(ByVal sec As Integer)
        Dim stime As Date
        stime = Now
        ' This is a busy wait with no sleep, and the thread stays occupied until the second count
        ' is reached.
        Do
        Loop While (DateDiff(DateInterval.Second, stime, Now) < sec)

    End Sub

    Public Function trimWhiteSpaces(ByVal input As String) As String
        Dim mystring As String
        ' Spaces and tabs are removed everywhere in the text, not only at the ends. "a b\tc"
        ' becomes "abc", while line breaks stay.
        mystring = Replace(input, " ", "")  'a blank between the two quotes
        Return Replace(mystring, vbTab, "")
    End Function

    Public Function IsValidFileName(ByVal FileName As String) As Boolean
        ' The characters in Path.GetInvalidFileNameChars are rejected. An empty name returns
        ' True, and Nothing throws.
        For Each ic As Char In Path.GetInvalidFileNameChars()
            Select Case FileName.IndexOf(ic)
                Case Is >= 0
                    Return False
            End Select
        Next
        Return True
    End Function

    Public Function IsEmpty(ByVal TheObj() As Object) As Boolean
        ' True for Nothing, for an empty array, or for an array whose every element is Nothing.
        If IsNothing(TheObj) Then Return True
        For i As Integer = 0 To TheObj.Length - 1
            If Not IsNothing(TheObj(i)) Then Return False
        Next
        Return True
    End Function

    Public Function IsEmptyList(ByVal TheObj As IEnumerable(Of Object)) As Boolean
        If IsNothing(TheObj) Then Return True
        For i As Integer = 0 To TheObj.Count - 1
            If Not IsNothing(TheObj(i)) Then Return False
        Next
        Return True
    End Function

    Public Sub CreateMessage(ByRef mypanel As pnl_SimplePanel, ByVal Msg As String, ByVal Keys As String, ByRef but As but_SimpleButton())

        Dim aMsg() As String

        With mypanel
            Set_Dialog_New(mypanel)
        End With

        Dim keysmissing As Integer = 0
        ' Keys is pipe-separated. Its field count, including empty fields, sizes the panel, with
        ' sn(120) per key.
        If Keys <> "" Then
            aMsg = Split(Keys, "|")
            keysmissing = UBound(aMsg) + 1
        End If

        Dim basewid As Integer = mypanel.Width
        With mypanel  'Setup for Current Message

            Dim g As System.Drawing.Graphics = .CreateGraphics
            Dim s As SizeF = g.MeasureString(Msg, .Font)
            ' The panel widens to the message width plus sn(40) when that is larger than the room
            ' the keys need. Otherwise it is set to sn(400) or the room the keys need, whichever is
            ' larger.
            If s.Width + sn(40) > keysmissing * sn(120) Then
                .Width = s.Width + sn(40)
            Else
                .Width = Math.Max(sn(400), keysmissing * sn(120))
            End If
            ' The panel never shrinks below its width from Set_Dialog_New, and when wider than the
            ' page it is capped at page width minus sn(40).
            If .Width < basewid Then .Width = basewid
            If .Width > SystemSettings.frmPageWidth Then .Width = SystemSettings.frmPageWidth - sn(40)
            ' The height is measured after the width is settled so the wrapping matches the final
            ' width.
            .Height = GetTextHeight(Msg, mypanel, .Font) + sn(80)
        End With
        mypanel.Text = Msg

        If keysmissing > 0 Then
            aMsg = Split(Keys, "|")
            Dim aCount As Integer = -1

            ' Keys are placed from the last one back, so the last key is rightmost and gets Tag 0.
            ' For "Cancel|OK", OK is Tag 0 and Cancel is Tag 1. Empty keys get no button.
            For i As Integer = UBound(aMsg) To 0 Step -1
                If aMsg(i) <> "" Then
                    aCount += 1
                    ' The array is grown in place, so the caller receives exactly one button per
                    ' non-empty key.
                    ReDim Preserve but(aCount)
                    but(aCount) = New but_SimpleButton
                    Set_FunctionButton_New(but(aCount), -1)
                    With but(aCount)
                        .Parent = mypanel
                        .Tag = aCount
                        .Width = sn(100)
                        If GetTextWidth(aMsg(i), but(aCount), .Font) > .Width Then .Width = GetTextWidth(aMsg(i), but(aCount), .Font) + sn(20)
                        .Height = sn(30)
                        .CanLock = False
                        If aCount = 0 Then
                            .Left = mypanel.Width - .Width - sn(20)
                        Else
                            .Left = but(aCount - 1).Left - .Width - sn(10)
                        End If
                        .Top = mypanel.Height - .Height - sn(15)
                    End With
                    but(aCount).Text = aMsg(i)
                End If
            Next
        End If

    End Sub

    Public Function ReturnColor(ByVal myColor As String) As System.Drawing.Color
        ' The single-letter codes are case-sensitive. Anything else goes to Color.FromName, and an
        ' unknown name yields a color with all ARGB components zero.
        If myColor = "B" Then Return System.Drawing.Color.RoyalBlue
        If myColor = "G" Then Return System.Drawing.Color.GreenYellow
        If myColor = "Y" Then Return System.Drawing.Color.Gold
        Return System.Drawing.Color.FromName(myColor)
    End Function

    Public Enum List_Type
        TopDown
        BottomUp
        lefttoRight
        Righttoleft
    End Enum

    Public Enum ValidationSource
        Task
        Vars
    End Enum

End Module
