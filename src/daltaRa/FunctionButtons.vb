Option Strict Off

Module FunctionButtons
    'this function will redraw both header and HdrStrip buttons
    '--------------------------------------------------------------------------------------------------------------------
    Sub CreateHeaderStrip_New(ByVal sender As Object, ByVal butArray() As ButtonProperties _
                        , ByRef but() As but_SimpleButton, ByVal Measure As MeasureType, Vpos As StripButPos _
                        , Optional ByVal startIndex As Integer = 0, Optional ByVal endIndex As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)

        Dim xPosn As Integer = 0

        ' -1 means through the last element. An empty butArray gives UBound -1, so the loop does
        ' not run.
        If endIndex = -1 Then endIndex = UBound(butArray)

        For i As Integer = startIndex To endIndex
            but(i) = New but_SimpleButton
            Dim pButProp As ButtonProperties = butArray(i)
            With but(i)
                sender.Controls.Add(but(i))

                .Parent = sender

                ' A zero width or height is filled from the parent on the first pass only. After
                ' that the variable is nonzero, so every later button uses the same value.
                If mywidth = 0 Then mywidth = .Parent.Width - 1
                If MyHeight = 0 Then MyHeight = .Parent.Height

                Dim HPos As StripButPos
                ' A range of one button gets the single-button shape; otherwise the first, last
                ' and middle buttons get distinct end shapes. xPosn is reset only in the
                ' multi-button branch, which is enough because the first button takes startpointx
                ' directly.
                If startIndex = endIndex Then
                    HPos = StripButPos.SingleHorizontalBut
                Else
                    If i = startIndex Then
                        HPos = StripButPos.Horizontal_Left
                        xPosn = startpointx
                    ElseIf i = endIndex Then
                        HPos = StripButPos.Horizontal_Right
                    Else
                        HPos = StripButPos.Horizontal_Mid
                    End If
                End If

                .Top = startpointy
                .Height = MyHeight - .Top

                ' Top and Height are assigned before the skin call, so it runs with the vertical
                ' size already in place. Left, Width and the text are set after it.
                Call Skin_1.Set_HeaderButton_New(but(i), HPos, Vpos _
                          , sn(10))

                ' mStyle is cast without a range check, so a value outside eHLStyle is stored as
                ' it is.
                .HLStyle = CType(pButProp.mStyle, but_SimpleButton.eHLStyle)

                .Top = startpointy
                .Margin = New Padding(0)
                If i = startIndex Then
                    .Left = startpointx
                Else
                    .Left = xPosn
                End If
                ' The final height is the full MyHeight, not the MyHeight minus Top set before the
                ' skin call. With startpointy above zero, the bottom edge sits at startpointy +
                ' MyHeight.
                .Height = MyHeight
                If Measure = MeasureType.Absolute Then
                    .Width = sn(pButProp.mWidth)
                Else
                    ' Relative widths are percentages of mywidth, and the Double result is rounded
                    ' to Integer on assignment (half to even). For example, mywidth 399 and mWidth
                    ' 25 give 99.75, which becomes 100.
                    .Width = mywidth * (pButProp.mWidth / 100)
                End If
                .Text = Trim(pButProp.mText)
                ' An empty tag falls back to the trimmed caption, so Tag is always a string in
                ' this strip.
                If pButProp.mTag = String.Empty Then
                    .Tag = .Text
                Else
                    .Tag = pButProp.mTag
                End If
                .Enabled = pButProp.mEnabled
                .AuthTask = pButProp.mPermission
                .Invalidate()

                ' This is the running left edge. Starting from startpointx 10, widths 50 and 60
                ' place buttons at 10, 60 and 120. Rounded relative widths need not add up to
                ' mywidth.
                xPosn = xPosn + .Width
            End With
        Next
    End Sub


    ''' <summary>
    ''' Uses the same horizontal layout, but the buttons go into the inner list but(ArrayIndex) and
    ''' use the strip skin.
    ''' </summary>
    Sub CreateMenuStripArray_new(ByVal sender As Object, ByVal butArray() As ButtonProperties _
                            , ByRef but As List(Of List(Of but_SimpleButton)), ByVal Measure As MeasureType _
                            , ByVal ArrayIndex As Integer _
                            , Optional ByVal startIndex As Integer = 0 _
                            , Optional ByVal endIndex As Integer = -1 _
                            , Optional ByVal startPointX As Integer = 0 _
                            , Optional ByVal startPointY As Integer = 0 _
                            , Optional ByVal myWidth As Integer = 0 _
                            , Optional ByVal myHeight As Integer = 0)

        Dim xPosn As Integer = 0

        ' Count - 1 serves here as UBound does in the other builders.
        If endIndex = -1 Then endIndex = (butArray.Count - 1)

        ' A new inner list is appended on every call, even when the range is empty. ArrayIndex
        ' must be a valid index into but once this add is done.
        but.Add(New List(Of but_SimpleButton))

        For i As Integer = startIndex To endIndex
            While but(ArrayIndex).Count < i
                but(ArrayIndex).Add(Nothing)
            End While
            but(ArrayIndex).Add(New but_SimpleButton)

            Dim PButProps As ButtonProperties = butArray(i)

            With but(ArrayIndex)(i)
                sender.Controls.Add(but(ArrayIndex)(i))
                .Parent = sender

                If myWidth = 0 Then myWidth = .Parent.Width - 1
                If myHeight = 0 Then myHeight = .Parent.Height

                Dim HPos As StripButPos
                If startIndex = endIndex Then
                    HPos = StripButPos.SingleHorizontalBut
                Else
                    If i = startIndex Then
                        HPos = StripButPos.Horizontal_Left
                        xPosn = startPointX
                    ElseIf i = endIndex Then
                        HPos = StripButPos.Horizontal_Right
                    Else
                        HPos = StripButPos.Horizontal_Mid
                    End If
                End If

                .Top = startPointY
                .Height = myHeight - .Top

                Call Skin_1.Set_StripButton_New(but(ArrayIndex)(i), HPos _
                    , sn(18))

                .HLStyle = CType(PButProps.mStyle, but_SimpleButton.eHLStyle)

                If i = startIndex Then
                    .Left = startPointX
                Else
                    .Left = xPosn
                End If

                If Measure = MeasureType.Absolute Then
                    .Width = sn(PButProps.mWidth)
                Else
                    .Width = myWidth * (PButProps.mWidth / 100)
                End If

                .Text = Trim(PButProps.mText)
                If PButProps.mTag = String.Empty Then
                    .Tag = .Text
                Else
                    .Tag = PButProps.mTag
                End If
                .Enabled = PButProps.mEnabled

                .AuthTask = PButProps.mPermission

                xPosn = xPosn + .Width
                .Invalidate()
            End With
        Next
    End Sub


    ''' <summary>
    ''' Horizontal strip of but_SimpleButton from ButtonProperties, with optional reuse of buttons
    ''' already in but().
    ''' </summary>
    Sub CreateMenuStrip_new(ByRef sender As Object, ByVal butArray() As ButtonProperties _
                            , ByRef but() As but_SimpleButton _
                            , ByVal Measure As MeasureType _
                            , Optional ByVal startIndex As Integer = 0 _
                            , Optional ByVal endIndex As Integer = -1 _
                            , Optional ByVal startPointX As Integer = 0 _
                            , Optional ByVal startPointY As Integer = 0 _
                            , Optional ByVal myWidth As Integer = 0 _
                            , Optional ByVal myHeight As Integer = 0 _
                            , Optional ByVal forcedCreate As Boolean = False)

        Dim xPosn As Integer = 0

        If endIndex = -1 Then endIndex = UBound(butArray)

        For i As Integer = startIndex To endIndex

            ' Unlike the other builders, an existing button in but(i) is reused unless it is
            ' Nothing or forcedCreate is True. Repeated calls therefore keep the same control
            ' objects along with any handlers already attached to them.
            If IsNothing(but(i)) Or forcedCreate Then but(i) = New but_SimpleButton
            Dim pButProp As ButtonProperties = butArray(i)

            With but(i)
                sender.Controls.Add(but(i))

                .Parent = sender

                If myWidth = 0 Then myWidth = .Parent.Width - 1
                If myHeight = 0 Then myHeight = .Parent.Height

                Dim HPos As StripButPos
                If startIndex = endIndex Then
                    HPos = StripButPos.SingleHorizontalBut
                Else
                    If i = startIndex Then
                        HPos = StripButPos.Horizontal_Left
                        xPosn = startPointX
                    ElseIf i = endIndex Then
                        HPos = StripButPos.Horizontal_Right
                    Else
                        HPos = StripButPos.Horizontal_Mid
                    End If
                End If

                .Top = startPointY
                .Height = myHeight - .Top

                Call Skin_1.Set_StripButton_New(but(i), HPos _
                          , sn(18))

                .HLStyle = CType(pButProp.mStyle, but_SimpleButton.eHLStyle)

                If i = startIndex Then
                    .Left = startPointX
                Else
                    .Left = xPosn
                End If

                If Measure = MeasureType.Absolute Then
                    .Width = sn(pButProp.mWidth)
                Else
                    .Width = myWidth * (pButProp.mWidth / 100)
                End If
                .Text = Trim(pButProp.mText)
                If pButProp.mTag = String.Empty Then
                    .Tag = .Text
                Else
                    .Tag = pButProp.mTag
                End If
                .Enabled = pButProp.mEnabled

                .AuthTask = pButProp.mPermission

                xPosn = xPosn + .Width
                .Invalidate()
            End With
        Next
    End Sub


    ''' <summary>
    ''' Each entry is a comma-separated spec: width, state, caption, style and an optional
    ''' permission. Fewer than four fields makes butProps(3) throw, and a caption cannot contain a
    ''' comma.
    ''' </summary>
    Sub CreateMenuStrip_new(ByVal sender As pnl_SimplePanel, ByVal butArray() As String, ByRef but() As but_SimpleButton, ByVal Measure As MeasureType, Optional ByVal startInt As Integer = 0, Optional ByVal endInt As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)
        Dim butProps() As String
        Dim xPosn As Integer = 0

        If endInt = -1 Then endInt = UBound(butArray)

        For i As Integer = startInt To endInt
            but(i) = New but_SimpleButton
            butProps = Split(butArray(i), ",")
            With but(i)
                sender.Controls.Add(but(i))

                .Parent = sender

                If mywidth = 0 Then mywidth = .Parent.Width - 1
                If MyHeight = 0 Then MyHeight = .Parent.Height

                Dim HPos As StripButPos
                If startInt = endInt Then
                    HPos = StripButPos.SingleHorizontalBut
                Else
                    If i = startInt Then
                        HPos = StripButPos.Horizontal_Left
                        xPosn = startpointx
                    ElseIf i = endInt Then
                        HPos = StripButPos.Horizontal_Right
                    Else
                        HPos = StripButPos.Horizontal_Mid
                    End If
                End If

                ' Style is L or N after Unify; any other value leaves the button's default
                ' HLStyle.
                If Unify(butProps(3)) = "L" Then
                    .HLStyle = but_SimpleButton.eHLStyle.List
                ElseIf Unify(butProps(3)) = "N" Then
                    .HLStyle = but_SimpleButton.eHLStyle.Normal
                End If

                .Top = startpointy
                If i = startInt Then
                    .Left = startpointx
                Else
                    .Left = xPosn
                End If
                .Height = MyHeight - .Top
                If Measure = MeasureType.Absolute Then
                    ' CInt throws on a non-numeric width and rounds half to even, so "12.5" gives
                    ' 12.
                    .Width = sn(CInt(butProps(0)))
                Else
                    .Width = mywidth * (CInt(butProps(0)) / 100)
                End If

                ' Here position and size are set before the skin call, the reverse of the
                ' ButtonProperties overloads.
                Skin_1.Set_StripButton_New(but(i), HPos, sn(18))

                .Text = Trim(butProps(2))
                .Tag = .Text

                ' State 1 is enabled with white text, 2 is disabled with white text and 3 is
                ' enabled with gray text. Any other code leaves Enabled and ForeColor unchanged.
                If Trim(butProps(1)) = "1" Then
                    .Enabled = True
                    .ForeColor = Color.White
                ElseIf Trim(butProps(1)) = "2" Then
                    .Enabled = False
                    .ForeColor = Color.White
                ElseIf Trim(butProps(1)) = "3" Then
                    .Enabled = True
                    .ForeColor = Color.Gray
                End If
                ' A permission field exists only when there are at least five fields.
                If UBound(butProps, 1) > 3 Then
                    ' A numeric permission is taken as the raw value. A name goes through
                    ' Enum.TryParse, which is case-sensitive in this form, and an unknown name
                    ' leaves AuthTask unchanged.
                    If IsNumeric(butProps(4)) Then
                        .AuthTask = CInt(butProps(4))
                    Else
                        Dim permission As daltaRa.Common.EnumPermission
                        'IF not a simple check of booleans just convert Permission Rights here
                        If System.Enum.TryParse(butProps(4), permission) Then
                            .AuthTask = permission
                        End If
                    End If
                End If
                ' These are applied to every button, whatever the spec says.
                .AuthDisabled = True
                .AuthShowWarn = False
                xPosn = xPosn + .Width

                .Invalidate()
            End With
        Next

    End Sub

    ''' <summary>
    ''' but_Button variant of the horizontal strip, styled through Button_Settings and drawn with a
    ''' black text shadow.
    ''' </summary>
    Sub CreateMenuStrip(ByVal sender As Object, ByVal butArray() As ButtonProperties _
                            , ByRef but() As but_Button _
                            , ByVal Measure As MeasureType _
                            , Optional ByVal startIndex As Integer = 0 _
                            , Optional ByVal endIndex As Integer = -1 _
                            , Optional ByVal startPointX As Integer = 0 _
                            , Optional ByVal startPointY As Integer = 0 _
                            , Optional ByVal myWidth As Integer = 0 _
                            , Optional ByVal myHeight As Integer = 0)

        Dim xPosn As Integer = 0

        If endIndex = -1 Then endIndex = UBound(butArray)

        For i As Integer = startIndex To endIndex
            but(i) = New but_Button
            Dim pButProp As ButtonProperties = butArray(i)

            With but(i)
                sender.Controls.Add(but(i))

                .Parent = sender

                If myWidth = 0 Then myWidth = .Parent.Width - 1
                If myHeight = 0 Then myHeight = .Parent.Height

                Dim HPos As StripButPos
                If startIndex = endIndex Then
                    HPos = StripButPos.SingleHorizontalBut
                Else
                    If i = startIndex Then
                        HPos = StripButPos.Horizontal_Left
                        xPosn = startPointX
                    ElseIf i = endIndex Then
                        HPos = StripButPos.Horizontal_Right
                    Else
                        HPos = StripButPos.Horizontal_Mid
                    End If
                End If

                .Top = startPointY
                .Height = myHeight - .Top

                Call Button_Settings.Set_StripButton(but(i), HPos _
                          , sn(18))

                .HLStyle = CType(pButProp.mStyle, but_Button.eHLStyle)

                If i = startIndex Then
                    .Left = startPointX
                Else
                    .Left = xPosn
                End If

                If Measure = MeasureType.Absolute Then
                    .Width = sn(pButProp.mWidth)
                Else
                    .Width = myWidth * (pButProp.mWidth / 100)
                End If

                ' A lone button is right-aligned in the strip and startPointX is ignored. For
                ' example, myWidth 399 and width 100 give Left 299.
                If startIndex = endIndex Then .Left = myWidth - .Width

                .Text = Trim(pButProp.mText)
                ' Tag is always the caption here; mTag is not read.
                .Tag = .Text
                .Enabled = pButProp.mEnabled

                .AuthTask = pButProp.mPermission

                xPosn = xPosn + .Width
                .TextShadow = Color.Black
                .TextShadowShow = True
                .Invalidate()
            End With
        Next
    End Sub

    ''' <summary>
    ''' String-spec strip hosted on a but_Button. It uses the same fields and state codes as the
    ''' panel overload of CreateMenuStrip_new, but does not set AuthDisabled or AuthShowWarn.
    ''' </summary>
    Sub CreateFunctionStrip(ByVal sender As but_Button, ByVal butArray() As String, ByRef but() As but_Button, ByVal Measure As MeasureType, Optional ByVal startInt As Integer = 0, Optional ByVal endInt As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)
        Dim butProps() As String
        Dim xPosn As Integer = 0

        If endInt = -1 Then endInt = UBound(butArray)

        For i As Integer = startInt To endInt
            but(i) = New but_Button
            butProps = Split(butArray(i), ",")
            With but(i)
                sender.Controls.Add(but(i))

                .Parent = sender

                If mywidth = 0 Then mywidth = .Parent.Width - 1
                If MyHeight = 0 Then MyHeight = .Parent.Height

                Dim HPos As StripButPos
                If startInt = endInt Then
                    HPos = StripButPos.SingleHorizontalBut
                Else
                    If i = startInt Then
                        HPos = StripButPos.Horizontal_Left
                        xPosn = startpointx
                    ElseIf i = endInt Then
                        HPos = StripButPos.Horizontal_Right
                    Else
                        HPos = StripButPos.Horizontal_Mid
                    End If
                End If

                If Unify(butProps(3)) = "L" Then
                    .HLStyle = but_Button.eHLStyle.List
                ElseIf Unify(butProps(3)) = "N" Then
                    .HLStyle = but_Button.eHLStyle.Normal
                End If

                .Top = startpointy
                If i = startInt Then
                    .Left = startpointx
                Else
                    .Left = xPosn
                End If
                .Height = MyHeight - .Top
                If Measure = MeasureType.Absolute Then
                    .Width = sn(CInt(butProps(0)))
                Else
                    .Width = mywidth * (CInt(butProps(0)) / 100)
                End If

                Call Button_Settings.Set_StripButton(but(i), HPos _
                          , sn(18))

                .Text = Trim(butProps(2))
                .Tag = .Text

                If Trim(butProps(1)) = "1" Then
                    .Enabled = True
                    .ForeColor = Color.White
                ElseIf Trim(butProps(1)) = "2" Then
                    .Enabled = False
                    .ForeColor = Color.White
                ElseIf Trim(butProps(1)) = "3" Then
                    .Enabled = True
                    .ForeColor = Color.Gray
                End If
                If UBound(butProps, 1) > 3 Then
                    If IsNumeric(butProps(4)) Then
                        .AuthTask = CInt(butProps(4))
                    Else
                        Dim permission As daltaRa.Common.EnumPermission
                        'IF not a simple check of booleans just convert Permission Rights here
                        If System.Enum.TryParse(butProps(4), permission) Then
                            .AuthTask = permission
                        End If
                    End If
                End If

                xPosn = xPosn + .Width
                .TextShadow = Color.Black
                .TextShadowShow = True
                .Invalidate()
            End With
        Next

    End Sub

    ''' <summary>
    ''' Stacks buttons top to bottom at startpointx, each mywidth wide, and uses mWidth as the
    ''' button height.
    ''' </summary>
    Sub CreateVerticalFunctionStrip_New(ByVal sender As pnl_SimplePanel, ByVal butArray() As ButtonProperties, ByRef but() As but_SimpleButton, ByVal Measure As MeasureType, Optional ByVal startInt As Integer = 0, Optional ByVal endInt As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)
        Dim yPosn As Integer = 0

        If endInt = -1 Then endInt = UBound(butArray)

        For i As Integer = startInt To endInt
            but(i) = New but_SimpleButton
            Dim pButProp As ButtonProperties = butArray(i)

            With but(i)
                sender.Controls.Add(but(i))

                .Parent = sender

                If mywidth = 0 Then mywidth = .Parent.Width - 1
                If MyHeight = 0 Then MyHeight = .Parent.Height

                Dim VPos As StripButPos
                If startInt = endInt Then
                    VPos = StripButPos.SingleVerticalBut
                Else
                    If i = startInt Then
                        VPos = StripButPos.Vertical_Top
                        yPosn = startpointy
                    ElseIf i = endInt Then
                        VPos = StripButPos.Vertical_Bottom
                    Else
                        VPos = StripButPos.Vertical_Mid
                    End If
                End If

                Call Skin_1.Set_StripButton_New(but(i), VPos _
                         , sn(15))

                .HLStyle = CType(pButProp.mStyle, but_SimpleButton.eHLStyle)

                .Left = startpointx
                .Margin = New Padding(0)
                If i = startInt Then
                    .Top = startpointy
                Else
                    .Top = yPosn
                End If
                .Width = mywidth

                If Measure = MeasureType.Absolute Then
                    .Height = sn(pButProp.mWidth)
                Else
                    ' Relative heights share the space below startpointy. For example, MyHeight
                    ' 300, startpointy 20 and mWidth 25 give 70.
                    .Height = (MyHeight - startpointy) * (pButProp.mWidth / 100)
                End If

                .Text = Trim(pButProp.mText)
                ' Tag holds the Integer index i, not the caption as in the horizontal strips, so
                ' handlers must read it as a number.
                .Tag = i

                .Enabled = pButProp.mEnabled
                .AuthTask = pButProp.mPermission

                ' This is the running top edge; each button starts where the previous one ended.
                yPosn = yPosn + .Height

                .Invalidate()
            End With
        Next
    End Sub

    ''' <summary>
    ''' String-spec vertical strip. Field 0 is the height, and the enabled state uses only code 1.
    ''' </summary>
    Sub CreateVerticalFunctionStrip_New(ByVal sender As pnl_SimplePanel, ByVal butArray() As String, ByRef but() As but_SimpleButton, ByVal Measure As MeasureType, Optional ByVal startInt As Integer = 0, Optional ByVal endInt As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)
        Dim yPosn As Integer = 0

        If endInt = -1 Then endInt = UBound(butArray)

        For i As Integer = startInt To endInt
            but(i) = New but_SimpleButton
            Dim butProp() As String = Split(butArray(i), ",")

            With but(i)
                sender.Controls.Add(but(i))

                .Parent = sender

                If mywidth = 0 Then mywidth = .Parent.Width - 1
                If MyHeight = 0 Then MyHeight = .Parent.Height

                Dim VPos As StripButPos
                If startInt = endInt Then
                    VPos = StripButPos.SingleVerticalBut
                Else
                    If i = startInt Then
                        VPos = StripButPos.Vertical_Top
                        yPosn = startpointy
                    ElseIf i = endInt Then
                        VPos = StripButPos.Vertical_Bottom
                    Else
                        VPos = StripButPos.Vertical_Mid
                    End If
                End If

                Call Skin_1.Set_StripButton_New(but(i), VPos _
                         , sn(15))

                If Unify(butProp(3)) = "L" Then
                    .HLStyle = but_SimpleButton.eHLStyle.List
                ElseIf Unify(butProp(3)) = "N" Then
                    .HLStyle = but_SimpleButton.eHLStyle.Normal
                End If

                .Left = startpointx
                .Margin = New Padding(0)
                If i = startInt Then
                    .Top = startpointy
                Else
                    .Top = yPosn
                End If
                .Width = mywidth
                If Measure = MeasureType.Absolute Then
                    .Height = sn(CInt(butProp(0)))
                Else
                    ' Val yields 0 for a non-numeric width, so this branch gives a zero-height
                    ' button, while CInt in the absolute branch throws instead.
                    .Height = (MyHeight - startpointy) * (Val(butProp(0)) / 100)
                End If

                .Text = Trim(butProp(2))
                .Tag = i

                ' Only an exact "1" enables the button. The field is not trimmed, so " 1" disables
                ' it, and so does the state code 3 that the horizontal strips treat as enabled.
                If butProp(1) = "1" Then
                    .Enabled = True
                Else
                    .Enabled = False
                End If
                If UBound(butProp, 1) > 3 Then
                    If IsNumeric(butProp(4)) Then .AuthTask = CInt(butProp(4))
                End If
                yPosn = yPosn + .Height


                .Invalidate()
            End With
        Next
    End Sub

    ''' <summary>
    ''' but_Button variant of the string-spec vertical strip, styled through Button_Settings.
    ''' </summary>
    Sub CreateVerticalFunctionStrip(ByVal sender As but_Button, ByVal butArray() As String, ByRef but() As but_Button, ByVal Measure As MeasureType, Optional ByVal startInt As Integer = 0, Optional ByVal endInt As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)
        Dim yPosn As Integer = 0

        If endInt = -1 Then endInt = UBound(butArray)

        For i As Integer = startInt To endInt
            but(i) = New but_Button
            Dim butProp() As String = Split(butArray(i), ",")

            With but(i)
                sender.Controls.Add(but(i))

                .Parent = sender

                If mywidth = 0 Then mywidth = .Parent.Width - 1
                If MyHeight = 0 Then MyHeight = .Parent.Height

                Dim VPos As StripButPos
                If startInt = endInt Then
                    VPos = StripButPos.SingleVerticalBut
                Else
                    If i = startInt Then
                        VPos = StripButPos.Vertical_Top
                        yPosn = startpointy
                    ElseIf i = endInt Then
                        VPos = StripButPos.Vertical_Bottom
                    Else
                        VPos = StripButPos.Vertical_Mid
                    End If
                End If

                Call Button_Settings.Set_StripButton(but(i), VPos _
                         , sn(15))

                If Unify(butProp(3)) = "L" Then
                    .HLStyle = but_Button.eHLStyle.List
                ElseIf Unify(butProp(3)) = "N" Then
                    .HLStyle = but_Button.eHLStyle.Normal
                End If

                .Left = startpointx
                .Margin = New Padding(0)
                If i = startInt Then
                    .Top = startpointy
                Else
                    .Top = yPosn
                End If
                .Width = mywidth
                If Measure = MeasureType.Absolute Then
                    .Height = sn(CInt(butProp(0)))
                Else
                    .Height = (MyHeight - startpointy) * (Val(butProp(0)) / 100)
                End If

                .Text = Trim(butProp(2))
                .Tag = i

                ' As in the panel overload, only an untrimmed "1" enables the button.
                If butProp(1) = "1" Then
                    .Enabled = True
                Else
                    .Enabled = False
                End If
                If UBound(butProp, 1) > 3 Then
                    If IsNumeric(butProp(4)) Then .AuthTask = CInt(butProp(4))
                End If
                yPosn = yPosn + .Height


                .Invalidate()
            End With
        Next
    End Sub

    ''' <summary>
    ''' Vertical strip of RC_Simple_Button hosted on a but_Button. Its style field has no effect
    ''' beyond Normal.
    ''' </summary>
    Sub CreateContVerticalFunctionStrip(ByVal sender As but_Button, ByVal butArray() As String, ByRef but() As RC_Simple_Button, ByVal Measure As MeasureType, Optional ByVal startInt As Integer = 0, Optional ByVal endInt As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)
        Dim yPosn As Integer = 0

        If endInt = -1 Then endInt = UBound(butArray)

        For i As Integer = startInt To endInt
            but(i) = New RC_Simple_Button
            Dim butProp() As String = Split(butArray(i), ",")

            With but(i)
                sender.Controls.Add(but(i))

                .Parent = sender

                If mywidth = 0 Then mywidth = .Parent.Width - 1
                If MyHeight = 0 Then MyHeight = .Parent.Height

                Dim VPos As StripButPos
                If startInt = endInt Then
                    VPos = StripButPos.SingleHorizontalBut
                Else
                    If i = startInt Then
                        VPos = StripButPos.Vertical_Top
                        yPosn = startpointy
                    ElseIf i = endInt Then
                        VPos = StripButPos.Vertical_Bottom
                    Else
                        VPos = StripButPos.Vertical_Mid
                    End If
                End If

                ' The third argument is half the width less 2, rounded half to even. For example,
                ' mywidth 99 gives 47.5, which becomes 48.
                Call Button_Settings.Set_VertStripButton(but(i), VPos _
                         , CInt((mywidth / 2) - 2))

                If Unify(butProp(3)) = "L" Then
                    .HLStyle = RC_Simple_Button.eHLStyle.Normal
                ElseIf Unify(butProp(3)) = "N" Then
                    .HLStyle = RC_Simple_Button.eHLStyle.Normal
                End If

                .Left = startpointx
                .Margin = New Padding(0)
                If i = startInt Then
                    .Top = startpointy
                Else
                    .Top = yPosn
                End If
                .Width = mywidth
                If Measure = MeasureType.Absolute Then
                    .Height = sn(CInt(butProp(0)))
                Else
                    ' Relative heights here are percentages of the whole MyHeight; startpointy is
                    ' not subtracted as it is in the other vertical strips.
                    .Height = (MyHeight) * (Val(butProp(0)) / 100)
                End If

                .Text = Trim(butProp(2))
                .Tag = i

                If butProp(1) = "1" Then
                    .Enabled = True
                Else
                    .Enabled = False
                End If
                If UBound(butProp, 1) > 3 Then
                    If IsNumeric(butProp(4)) Then .AuthTask = CInt(butProp(4))
                End If
                yPosn = yPosn + .Height


                .Invalidate()
            End With
        Next
    End Sub


    'this function will redraw both header and HdrStrip buttons
    '--------------------------------------------------------------------------------------------------------------------
    Sub CreateHeaderStrip(ByVal sender As Panel, ByVal butArray() As String, ByRef but() As but_Button, ByVal Measure As MeasureType, Vpos As StripButPos, Optional ByVal startInt As Integer = 0, Optional ByVal endInt As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)
        Dim butProps() As String
        Dim xPosn As Integer = 0

        If endInt = -1 Then endInt = UBound(butArray)

        For i As Integer = startInt To endInt
            but(i) = New but_Button
            butProps = Split(butArray(i), ",")
            With but(i)
                sender.Controls.Add(but(i))

                .Parent = sender

                If mywidth = 0 Then mywidth = .Parent.Width - 1
                If MyHeight = 0 Then MyHeight = .Parent.Height

                Dim HPos As StripButPos
                If startInt = endInt Then
                    HPos = StripButPos.SingleHorizontalBut
                Else
                    If i = startInt Then
                        HPos = StripButPos.Horizontal_Left
                        xPosn = startpointx
                    ElseIf i = endInt Then
                        HPos = StripButPos.Horizontal_Right
                    Else
                        HPos = StripButPos.Horizontal_Mid
                    End If
                End If

                Call Button_Settings.Set_HeaderButton(but(i), HPos, Vpos _
                          , sn(10))


                If Unify(butProps(3)) = "L" Then
                    .HLStyle = but_Button.eHLStyle.List
                ElseIf Unify(butProps(3)) = "N" Then
                    .HLStyle = but_Button.eHLStyle.Normal
                End If
                .Top = startpointy
                .Margin = New Padding(0)
                If i = startInt Then
                    .Left = startpointx
                Else
                    .Left = xPosn
                End If
                ' Height is the full MyHeight whatever startpointy is.
                .Height = MyHeight
                If Measure = MeasureType.Absolute Then
                    .Width = sn(CInt(butProps(0)))
                Else
                    .Width = mywidth * (Val(butProps(0)) / 100)
                End If
                ' Underscores in the caption become spaces, and Tag receives the converted
                ' caption.
                .Text = Replace(Trim(butProps(2)), "_", " ")
                .Tag = .Text

                ' Only an exact "1" enables the button; other codes, including untrimmed ones,
                ' disable it.
                If butProps(1) = "1" Then
                    .Enabled = True
                Else
                    .Enabled = False
                End If

                xPosn = xPosn + .Width

            End With
        Next
    End Sub

End Module
