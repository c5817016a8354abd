Imports daltaRa.FirmwareInstaller_GUI.Interfaces_VB


Module Page_Menus_New
	Public lbheight As Single
	''' <summary>
	''' Evaluated once, when the module initializes.
	''' </summary>
	Public sbheight As Integer = sn(DotsPer_CM_Y)

	''' <summary>
	''' Builds one button per non-null row of MyArray, formatted
	''' "WriteTo,Name,Tag,ImagePath,ShowWarning". buts must be at least as long as MyArray. pnl is
	''' ByRef, so a panel created here reaches the caller.
	''' </summary>
	Public Sub DrawMenu_New(ByRef sender As iFormDisplay_New, ByRef buts As but_SimpleButton(), ByRef pnl As pnl_SimplePanel, ByVal MyArray As String())
		Dim s() As String
		Dim twidth As Integer = 0
		Dim MaxCount As Integer = 6S

	' -- Create The Menu Panel If Not Already Created.. Ss Usually Done When Loading The Skin -- 
		If pnl Is Nothing Then pnl = New pnl_SimplePanel
		With pnl
			.Parent = CType(sender, Form)
			Set_MenuPanel(pnl)
			.Top = Skin.Background.FramePos_Top + sn(10)
			.Left = Skin.Background.FramePos_Left + sn(10)
			.Width = Skin.Background.FrameSize_Width - sn(20)
			.Height = sbheight
			.BringToFront()
		End With
		vbSettings.PageTop_New = (pnl.Top + pnl.Height)

		' -- Reset Max Count To 6.. So If >6 Then Maxcount.. 
		MaxCount = 6S

		Dim arrCount As Integer = 0S
		For AI As Integer = 0 To MyArray.Count - 1S
			If IsNothing(MyArray(AI)) Then GoTo SkipBlankRow
			If MyArray(AI).StartsWith("#") Then GoTo SkipBlankRow
			arrCount = AI + 1S
		SkipBlankRow:
		Next

		' Never fewer than six slots, so a short menu keeps a fixed width. For example, a 600-wide
		' panel gives 100 per button for 4 rows and 75 for 8.
		If arrCount > MaxCount Then MaxCount = arrCount	' -- Actual No. Rows > Current MaxCount.. Change It

		twidth = pnl.Width / MaxCount

	' -- Set Up The Dialog Box Buttons -- 
		Dim WriteTo As Boolean = True
		Dim IName As String = String.Empty
		Dim Tag As String = String.Empty
		If Tag = String.Empty Then Tag = IName
		Dim IText As String = String.Empty
		Dim ShowWarning As Boolean = False
		Dim ImagePath As String

		For I As Integer = 0 To MyArray.Count - 1S
			If Not IsNothing(MyArray(I)) Then
				' Existing buttons are reused, and Parent is set only on a new one.
				If IsNothing(buts(I)) Then buts(I) = New but_SimpleButton : buts(I).Parent = pnl

				' Each row needs at least five fields, s(0) must convert with CBool and s(4) with
				' CInt.
				s = Split(MyArray(I), ",")
				If MyArray(I).StartsWith("#") Then GoTo Skip
				WriteTo = CBool(s(0)) : IName = s(1) : Tag = s(2)
				If Tag = String.Empty Then Tag = IName
				ImagePath = s(3) : ShowWarning = CInt(s(4))

				With buts(I)
					' Position uses the row index, so null rows still keep their slot.
					.Left = I * twidth
					.Width = twidth
					.Top = 1
					.Height = pnl.Height - (.Top * 2)
					Set_PageMenuButton_New(buts(I), ImagePath)
					.Text = IName
					.Tag = Tag
					.Enabled = WriteTo
					.AuthDisabled = True
					.AuthShowWarn = False
					.HelpIndex = .Text
					.BringToFront()
					.Visible = True
					.Invalidate()
					.Parent = pnl
					' Same color at both stops gives a flat disabled fill.
					.DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin.DisabledColor, Skin.DisabledColor}, New Single() {0.0F, 1.0F})
					.DisabledTextCol = Skin.DisabledColor

					.HL_Linepos = but_SimpleButton.Line_Pos.Bottom		' -- Highlite Linepos -- 
					' Gap follows the corner size, e.g. Corners.All of 10 gives 6.4.
					.HL_VLineGap = .Corners.All * 0.64
					.HL_HLineGap = sn(2)
					.HL_LineColor = Color.Transparent
					.HL_LineWidth = sn(4)

					RemoveHandler .ButMouseUp, AddressOf sender.PageMenu_Click_New
					AddHandler .ButMouseUp, AddressOf sender.PageMenu_Click_New
					pnl.Controls.Add(buts(I))
				End With
			End If
			Skip:
		Next
	End Sub


	''' <summary>
	''' Same layout for but_IndentedRound buttons, without the auth flags, disabled colors,
	''' highlight line or click handler.
	''' </summary>
	Public Sub DrawMenu_New(ByRef sender As iFormDisplay_New, ByRef buts As but_IndentedRound(), ByRef pnl As pnl_SimplePanel, ByVal MyArray As String())
		Dim s() As String
		Dim twidth As Integer = 0
		Dim MaxCount As Integer = 6S

	' -- Create The Menu Panel If Not Already Created.. Ss Usually Done When Loading The Skin -- 
		If pnl Is Nothing Then pnl = New pnl_SimplePanel
		With pnl
			.Parent = CType(sender, Form)
			Set_MenuPanel(pnl)
			.Top = Skin.Background.FramePos_Top + sn(10)
			.Left = Skin.Background.FramePos_Left + sn(10)
			.Width = Skin.Background.FrameSize_Width - sn(20)
			.Height = sbheight
			.BringToFront()
		End With
		vbSettings.PageTop_New = (pnl.Top + pnl.Height)

		' -- Reset Max Count To 6.. So If >6 Then Maxcount.. 
		MaxCount = 6S

		Dim arrCount As Integer = 0S
		For AI As Integer = 0 To MyArray.Count - 1S
			If IsNothing(MyArray(AI)) Then GoTo SkipBlankRow
			If MyArray(AI).StartsWith("#") Then GoTo SkipBlankRow
			arrCount = AI + 1S
		SkipBlankRow:
		Next

		If arrCount > MaxCount Then MaxCount = arrCount	' -- Actual No. Rows > Current MaxCount.. Change It

		twidth = pnl.Width / MaxCount

	' -- Set Up The Dialog Box Buttons -- 
		Dim WriteTo As Boolean = True
		Dim IName As String = String.Empty
		Dim Tag As String = String.Empty
		If Tag = String.Empty Then Tag = IName
		Dim IText As String = String.Empty
		Dim ShowWarning As Boolean = False
		Dim ImagePath As String


		For I As Integer = 0 To MyArray.Count - 1S
			If Not IsNothing(MyArray(I)) Then
				If IsNothing(buts(I)) Then buts(I) = New but_IndentedRound : buts(I).Parent = pnl

				s = Split(MyArray(I), ",")
				If MyArray(I).StartsWith("#") Then GoTo Skip
				WriteTo = CBool(s(0)) : IName = s(1) : Tag = s(2)
				If Tag = String.Empty Then Tag = IName
				ImagePath = s(3) : ShowWarning = CInt(s(4))

				With buts(I)
					.Left = I * twidth
					.Width = twidth
					.Top = 1
					.Height = pnl.Height - (.Top * 2)
					Set_PageMenuButton_New(buts(I), ImagePath)
					.Text = IName
					.Tag = Tag
					.Enabled = WriteTo
					.HelpIndex = .Text
					.BringToFront()
					.Visible = True
					.Invalidate()
					.Style = but_IndentedRound.eStyle.Normal
					.Parent = pnl
					pnl.Controls.Add(buts(I))
				End With
			End If
			Skip:
		Next
	End Sub


	Private Structure ButInfo
		Public Name As String
		Public Tag As String
		Public Text As String
		Public Visible As Boolean
		Public Enabled As Boolean
		Public Dir As String
	End Structure

End Module
