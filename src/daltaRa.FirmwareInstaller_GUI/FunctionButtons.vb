Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Module FunctionButtons


    ''' <summary>
    ''' Lays out buttons startIndex..endIndex of butArray left to right inside sender and creates
    ''' each control at the same index of but, so but must already hold endIndex. sender is late
    ''' bound, so it needs Controls, Width and Height.
    ''' </summary>
    Public Sub CreateHeaderStrip_New(ByVal sender As Object, ByVal butArray() As ButtonProperties, ByRef but() As but_SimpleButton, ByVal Measure As Declarations.MeasureType, ByVal Vpos As Declarations.StripButPos, Optional ByVal startIndex As Integer = 0, Optional ByVal endIndex As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)


        Dim i As Integer
        Dim nextHelpPos As Integer = 0
        Dim thisPos As StripButPos

        ' An endIndex of -1 means the strip runs to the last entry of butArray.
        If endIndex = -1 Then endIndex = UBound(butArray)

        For i = startIndex To endIndex

            '- Create the button
            but(i) = New but_SimpleButton
            '- Modify Button Properties
            With but(i)
                ' The control is added and parented before the size defaults are read from
                ' .Parent. mywidth (parent width minus one) and MyHeight are filled only on the
                ' first pass, because after that they are no longer zero.
                sender.Controls.Add(but(i))
                'set the buttons parent
                .Parent = sender
                'if no width given, set width to form width
                If mywidth = 0 Then mywidth = .Parent.Width - 1
                'if no height given, set height to parent height 
                If MyHeight = 0 Then MyHeight = .Parent.Height
                'pick an aperance according to the position on the task panel
                If startIndex = endIndex Then
                    ' A strip of one button gets the single shape. Otherwise the first, last and
                    ' middle buttons get their end or middle shapes.
                    thisPos = StripButPos.SingleHorizontalBut
                ElseIf i = startIndex Then
                    thisPos = StripButPos.Horizontal_Left
                    ' The running x position restarts at startpointx, so each later button sits at
                    ' startpointx plus the widths already placed.
                    nextHelpPos = startpointx
                ElseIf i = endIndex Then
                    thisPos = StripButPos.Horizontal_Right
                Else
                    thisPos = StripButPos.Horizontal_Mid
                End If
                '- button dimensions
                .Top = startpointy
                ' The skin call sees this height, but it is replaced by the full MyHeight below,
                ' so header buttons end up MyHeight tall even when startpointy is not zero.
                .Height = MyHeight - .Top

                Skin_1.Set_HeaderButton_New(but(i), thisPos, Vpos, SysTools.sn(10))
                ' This is set after the skin call, so the button keeps the style from butArray.
                .HLStyle = CType(butArray(i).mStyle, but_SimpleButton.eHLStyle)

                '- button dimensions
                .Top = startpointy

                .Margin = New Padding(0)
                If i = startIndex Then
                    .Left = startpointx
                Else
                    .Left = nextHelpPos
                End If
                .Height = MyHeight

                If Measure = Declarations.MeasureType.absolute Then
                    .Width = SysTools.sn(butArray(i).mWidth)
                Else
                    ' Relative widths are percentages of mywidth, rounded to whole pixels. For
                    ' example, 30 of 799 gives 239.7, so 240.
                    .Width = mywidth * (butArray(i).mWidth / 100)
                End If

                '- caption, tag, visible, enabled ... 
                .Text = Replace(Trim(butArray(i).mText), "_", " ")
                ' Underscores in the entry show as spaces, and Tag holds that shown text, not the
                ' raw entry.
                .Tag = .Text
                .Enabled = butArray(i).mEnabled
                .AuthTask = butArray(i).mPermission

                .Invalidate()
                ' Advancing by the final width makes the next button start flush at this one's
                ' right edge.
                nextHelpPos += .Width
            End With

        Next i

    End Sub

    ''' <summary>
    ''' This is the same layout as the header strip but with the strip skin. Height stays MyHeight
    ''' minus startPointY, and Margin is left as it is.
    ''' </summary>
    Public Sub CreateMenuStrip_new(ByVal sender As Object, ByVal butArray() As ButtonProperties, ByRef but() As but_SimpleButton, ByVal Measure As Declarations.MeasureType, Optional ByVal startIndex As Integer = 0, Optional ByVal endIndex As Integer = -1, Optional ByVal startPointX As Integer = 0, Optional ByVal startPointY As Integer = 0, Optional ByVal myWidth As Integer = 0, Optional ByVal myHeight As Integer = 0)

        Dim i As Integer
        Dim HelpPos As Integer = 0
        Dim thisPos As StripButPos

        If endIndex = -1 Then endIndex = UBound(butArray)

        For i = startIndex To endIndex

            '- Create the button
            but(i) = New but_SimpleButton
            '- Modify Button Properties
            With but(i)
                sender.Controls.Add(but(i))
                'set the buttons parent
                .Parent = sender
                'if no width given, set width to form width
                If myWidth = 0 Then myWidth = .Parent.Width - 1
                'if no height given, set height to parent height 
                If myHeight = 0 Then myHeight = .Parent.Height
                'pick an aperance according to the position on the task panel
                If startIndex = endIndex Then
                    thisPos = StripButPos.SingleHorizontalBut
                ElseIf i = startIndex Then
                    thisPos = StripButPos.Horizontal_Left
                    HelpPos = startPointX
                ElseIf i = endIndex Then
                    thisPos = StripButPos.Horizontal_Right
                Else
                    thisPos = StripButPos.Horizontal_Mid
                End If

                '- button dimensions
                .Top = startPointY
                .Height = myHeight - .Top

                Skin_1.Set_StripButton_New(but(i), thisPos, SysTools.sn(18))
                .HLStyle = CType(butArray(i).mStyle, but_SimpleButton.eHLStyle)

                If i = startIndex Then
                    .Left = startPointX
                Else
                    .Left = HelpPos
                End If


                If Measure = Declarations.MeasureType.absolute Then
                    .Width = SysTools.sn(butArray(i).mWidth)
                Else
                    .Width = myWidth * (butArray(i).mWidth / 100)
                End If

                '- caption, tag, visible, enabled ... 
                .Text = Trim(butArray(i).mText)
                ' An empty mTag falls back to the caption, so Tag is empty only when the caption
                ' is too.
                If butArray(i).mTag = String.Empty Then
                    .Tag = .Text
                Else
                    .Tag = butArray(i).mTag
                End If

                .Enabled = butArray(i).mEnabled
                .AuthTask = butArray(i).mPermission
                'setting next buttons position
                HelpPos += .Width
                .Invalidate()
            End With

        Next i


    End Sub
    ''' <summary>
    ''' Text-defined horizontal strip. Each entry is "width,state,caption,style[,permission]". Fewer
    ''' than four fields makes the style lookup throw, and a non-numeric width makes CInt throw. A
    ''' style of "L" or "N" after SysTools.Unify picks List or Normal; any other value leaves the
    ''' style as it was.
    ''' </summary>
    Public Sub CreateMenuStrip_new(ByVal sender As pnl_SimplePanel, ByVal butArray() As String, ByRef but() As but_SimpleButton, ByVal Measure As Declarations.MeasureType, Optional ByVal startInt As Integer = 0, Optional ByVal endInt As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)


        Dim i As Integer
        Dim HelpPos As Integer = 0
        Dim thisPos As StripButPos
        Dim ArrBut() As String

        If endInt = -1 Then endInt = UBound(butArray)

        For i = startInt To endInt

            '- Create the button
            but(i) = New but_SimpleButton

            ' For example, "25,1,Install,N,7" gives width 25 (absolute or percent), enabled white
            ' text, caption Install, Normal style and AuthTask 7.
            ArrBut = Split(butArray(i), ",")

            '- Modify Button Properties
            With but(i)
                sender.Controls.Add(but(i))
                'set the buttons parent
                .Parent = sender
                'if no width given, set width to form width
                If mywidth = 0 Then mywidth = .Parent.Width - 1
                'if no height given, set height to parent height 
                If MyHeight = 0 Then MyHeight = .Parent.Height
                'pick an aperance according to the position on the task panel
                If startInt = endInt Then
                    thisPos = StripButPos.SingleHorizontalBut
                ElseIf i = startInt Then
                    thisPos = StripButPos.Horizontal_Left
                    HelpPos = startpointx
                ElseIf i = endInt Then
                    thisPos = StripButPos.Horizontal_Right
                Else
                    thisPos = StripButPos.Horizontal_Mid
                End If

                'set button style
                If SysTools.Unify(ArrBut(3)) = "L" Then
                    .HLStyle = but_SimpleButton.eHLStyle.List
                ElseIf SysTools.Unify(ArrBut(3)) = "N" Then
                    .HLStyle = but_SimpleButton.eHLStyle.Normal
                End If


                .Top = startpointy

                '- button dimensions

                If i = startInt Then
                    .Left = startpointx
                Else
                    .Left = HelpPos
                End If

                ' Unlike the header strip, the final height here is MyHeight minus startpointy.
                .Height = MyHeight - .Top


                If Measure = Declarations.MeasureType.absolute Then
                    .Width = SysTools.sn(CInt(ArrBut(0)))
                Else
                    ' In percent mode, a mywidth of 600 and a field of "30" give 180.
                    .Width = mywidth * (CInt(ArrBut(0)) / 100)
                End If

                ' Here the skin is applied after the size is set and before the caption and state,
                ' so the ForeColor chosen below is the one the button keeps.
                Skin_1.Set_StripButton_New(but(i), thisPos, SysTools.sn(18))

                '- caption, tag, visible, enabled ... 
                .Text = Trim(ArrBut(2))
                .Tag = .Text

                ' State 1 is enabled with white text, 2 is disabled with white text and 3 is
                ' enabled with gray text. Any other code leaves Enabled and ForeColor unchanged.
                If Trim(ArrBut(1)) = "1" Then
                    .Enabled = True
                    .ForeColor = Color.White
                ElseIf Trim(ArrBut(1)) = "2" Then
                    .Enabled = False
                    .ForeColor = Color.White
                ElseIf Trim(ArrBut(1)) = "3" Then
                    .Enabled = True
                    .ForeColor = Color.Gray
                End If

                ' The permission field may be a number or an EnumPermission name. A name that does
                ' not parse leaves AuthTask unchanged.
                If UBound(ArrBut) > 3 Then
                    If IsNumeric(ArrBut(4)) Then
                        .AuthTask = CInt(ArrBut(4))
                    Else
                        Dim tmp_enum As Permissions.EnumPermission

                        '- Try to convert the text to the enum
                        If [Enum].TryParse(Of Permissions.EnumPermission)(ArrBut(4), tmp_enum) Then
                            .AuthTask = tmp_enum
                        End If
                    End If
                End If

                ' Every button from this overload gets these two flags, whatever its permission
                ' field says.
                .AuthDisabled = True
                .AuthShowWarn = False

                'setting next buttons position
                HelpPos += .Width
                .Invalidate()

            End With


        Next i
    End Sub
    ''' <summary>
    ''' Vertical counterpart: buttons stack top to bottom at startpointx, all mywidth wide, and
    ''' mWidth is used as each button's height.
    ''' </summary>
    Public Sub CreateVerticalFunctionStrip_New(ByVal sender As pnl_SimplePanel, ByVal butArray() As ButtonProperties, ByRef but() As but_SimpleButton, ByVal Measure As Declarations.MeasureType, Optional ByVal startInt As Integer = 0, Optional ByVal endInt As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)


        Dim i As Integer
        Dim HelpPos As Integer = 0
        Dim thisPos As StripButPos

        If endInt = -1 Then endInt = UBound(butArray)

        For i = startInt To endInt

            '- Create the button
            but(i) = New but_SimpleButton
            '- Modify Button Properties
            With but(i)
                sender.Controls.Add(but(i))
                'set the buttons parent
                .Parent = sender
                'if no width given, set width to form width
                If mywidth = 0 Then mywidth = .Parent.Width - 1
                'if no height given, set height to parent height 
                If MyHeight = 0 Then MyHeight = .Parent.Height
                'pick an aperance according to the position on the task panel
                If startInt = endInt Then
                    thisPos = StripButPos.SingleVerticalBut
                ElseIf i = startInt Then
                    thisPos = StripButPos.Vertical_Top
                    ' The running y position restarts at startpointy on the first button.
                    HelpPos = startpointy
                ElseIf i = endInt Then
                    thisPos = StripButPos.Vertical_Bottom
                Else
                    thisPos = StripButPos.Vertical_Mid
                End If

                Skin_1.Set_StripButton_New(but(i), thisPos, SysTools.sn(15))
                .HLStyle = CType(butArray(i).mStyle, but_SimpleButton.eHLStyle)

                '- button dimensions
                .Left = startpointx
                .Margin = New Padding(0)

                If i = startInt Then
                    .Top = startpointy
                Else
                    .Top = HelpPos
                End If
                .Width = mywidth

                If Measure = Declarations.MeasureType.absolute Then
                    .Height = SysTools.sn(butArray(i).mWidth)
                Else
                    ' Relative heights are percentages of the space below startpointy. For
                    ' example, MyHeight 500, startpointy 100 and a value of 20 give 80.
                    .Height = (MyHeight - startpointy) * (butArray(i).mWidth / 100)
                End If

                '- caption, tag, visible, enabled ... 
                .Text = Trim(butArray(i).mText)
                ' Tag is the button's index in but, not its caption as in the horizontal strips.
                .Tag = i
                .Enabled = butArray(i).mEnabled
                .AuthTask = butArray(i).mPermission

                '- going on
                HelpPos += .Height
                .Invalidate()

            End With
        Next i

    End Sub
    ''' <summary>
    ''' Text-defined vertical strip with the fields "height,state,caption,style[,permission]". At
    ''' least four fields are required.
    ''' </summary>
    Public Sub CreateVerticalFunctionStrip_New(ByVal sender As pnl_SimplePanel, ByVal butArray() As String, ByRef but() As but_SimpleButton, ByVal Measure As Declarations.MeasureType, Optional ByVal startInt As Integer = 0, Optional ByVal endInt As Integer = -1, Optional ByVal startpointx As Integer = 0, Optional ByVal startpointy As Integer = 0, Optional ByVal mywidth As Integer = 0, Optional ByVal MyHeight As Integer = 0)


        Dim i As Integer
        Dim HelpPos As Integer = 0
        Dim thisPos As StripButPos
        Dim ArrBut() As String

        If endInt = -1 Then endInt = UBound(butArray)

        For i = startInt To endInt

            '- Create the button
            but(i) = New but_SimpleButton

            ArrBut = Split(butArray(i), ",")

            '- Modify Button Properties
            With but(i)
                sender.Controls.Add(but(i))
                'set the buttons parent
                .Parent = sender
                'if no width given, set width to form width
                If mywidth = 0 Then mywidth = .Parent.Width - 1
                'if no height given, set height to parent height 
                If MyHeight = 0 Then MyHeight = .Parent.Height
                'pick an aperance according to the position on the task panel
                If startInt = endInt Then
                    thisPos = StripButPos.SingleVerticalBut
                ElseIf i = startInt Then
                    thisPos = StripButPos.Vertical_Top
                    HelpPos = startpointy
                ElseIf i = endInt Then
                    thisPos = StripButPos.Vertical_Bottom
                Else
                    thisPos = StripButPos.Vertical_Mid
                End If

                Skin_1.Set_StripButton_New(but(i), thisPos, SysTools.sn(15))
                If SysTools.Unify(ArrBut(3)) = "L" Then
                    .HLStyle = but_SimpleButton.eHLStyle.List
                ElseIf SysTools.Unify(ArrBut(3)) = "N" Then
                    .HLStyle = but_SimpleButton.eHLStyle.Normal
                End If

                '- button dimensions
                .Left = startpointx
                .Margin = New Padding(0)

                If i = startInt Then
                    .Top = startpointy
                Else
                    .Top = HelpPos
                End If
                .Width = mywidth

                If Measure = Declarations.MeasureType.absolute Then
                    .Height = SysTools.sn(CInt(ArrBut(0)))
                Else
                    ' Val reads a non-numeric percent as 0 and gives a zero-height button, while
                    ' the absolute branch's CInt throws on the same text.
                    .Height = (MyHeight - startpointy) * (Val(ArrBut(0)) / 100)
                End If

                '- caption, tag, visible, enabled ... 
                .Text = Trim(ArrBut(2))
                .Tag = i

                ' Only an exact "1" enables the button. The field is not trimmed here, so " 1" and
                ' every other code, including "3", disable it.
                If ArrBut(1) = "1" Then
                    .Enabled = True
                Else
                    .Enabled = False
                End If

                ' Only a numeric permission is used; enum names are ignored.
                If UBound(ArrBut) > 3 AndAlso IsNumeric(ArrBut(4)) Then
                    .AuthTask = CInt(ArrBut(4))
                End If

                '- going on
                HelpPos += .Height
                .Invalidate()

            End With


        Next i

    End Sub


End Module
