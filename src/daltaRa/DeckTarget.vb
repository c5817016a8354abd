Imports daltaRa.Data
Imports daltaRa.Workflow
Imports daltaRa.Presentation
Imports System.Drawing

''' <summary>
''' Shared state for one crosshair target on the deck view. T_X and T_Y hold the last drawn centre
''' in screen pixels, used by DrawLines and ChangeTargetDiameter.
''' </summary>
Friend Module DeckTarget
    Public Target_X As Int32
    Public Target_Y As Int32
    Private InnerGap As Int32
    Private MyOwner, MyParent As Object
    Const MoveSteps As Integer = 10
    Private halfTargetDiameter As Single
    Private targetColor As Color = Skin.DeckGraphics.Deck_Target
    Private lineWidth As Integer = 2
    Private targetOffset As Integer = 0
    Private graphic_XOffset As Integer = 0
    Private graphic_YOffset As Integer = 0

    Public T_X As Integer = 0
    Public T_Y As Integer = 0

    Private m_drawtheLines As Boolean = True
    Private m_XOffset As Integer = 0
    Private m_YOffset As Integer = 0
    Private MoveFactor As Single = 0.5
    '========== T A R G E T ==========
    Public Sub LoadTarget(Owner As Object)
        MyOwner = Owner
    End Sub

    Public Property DrawtheLines As Boolean
        Get
            Return m_drawtheLines
        End Get
        Set(value As Boolean)
            m_drawtheLines = value
        End Set
    End Property

    Public Property XOffset As Integer
        Get
            Return m_XOffset
        End Get
        Set(value As Integer)
            m_XOffset = value
        End Set
    End Property
    Public Property YOffset As Integer
        Get
            Return m_YOffset
        End Get
        Set(value As Integer)
            m_YOffset = value
        End Set
    End Property

    ''' <summary>
    ''' Takes deck coordinates and adds XOffset/YOffset first. Does nothing when the offset position
    ''' equals the stored Pos_X/Pos_Y, unless setpos forces a redraw.
    ''' </summary>
    Public Sub Move_Topview(x As Single, y As Single, Optional setpos As Boolean = False)
        On Error Resume Next
        Dim i As Integer
        Dim NewX, NewY As Integer
        Dim moveX, moveY As Integer

        'performs absolute move
        x = x + XOffset
        y = y + YOffset

        halfTargetDiameter = wr.Target.Width * 0.5
        If Not (x = wr.Target.Pos_X) Or Not (y = wr.Target.Pos_Y) Or setpos = True Then
            'run pointer to a intermediate position


            MoveX = (x - wr.Target.Pos_X) / MoveSteps
            MoveY = (y - wr.Target.Pos_Y) / MoveSteps
            If ((Math.Abs(MoveX) > MoveSteps * MoveFactor) Or (Math.Abs(MoveY) > MoveSteps * MoveFactor)) And setpos = False Then

                For i = 1 To MoveSteps
                    'calculate new position
                    T_X = gRun.TopView_XZero + sd((wr.Target.Pos_X + i * MoveX))
                    T_Y = gRun.TopView_YZero + sd((wr.Target.Pos_Y + i * MoveY))

                    If wr.Target.Visible Then
                        wr.Target.Left = T_X - (halfTargetDiameter) + targetOffset + graphic_XOffset
                        wr.Target.Top = T_Y - (halfTargetDiameter) + targetOffset + graphic_YOffset
                        wr.Target.Update()
                    End If

                    DrawLines()

                Next
            End If
            ' Always lands on the exact target, so rounding in the integer steps does not add up.
            ' Example: 105 / 10 rounds to 10, the loop reaches 100, and this places it at 105.
            T_X = gRun.TopView_XZero + sd(x)
            T_Y = gRun.TopView_YZero + sd(y)

            If wr.Target.Visible Then
                wr.Target.Left = T_X - (halfTargetDiameter) + targetOffset + graphic_XOffset
                wr.Target.Top = T_Y - (halfTargetDiameter) + targetOffset + graphic_YOffset
                wr.Target.Update()
            End If
            wr.Target.BringToFront()

            DrawLines()

            ' Stored only after drawing, and with offsets applied, so the next call's comparison
            ' and step size start from here.
            wr.Target.Pos_X = x
            wr.Target.Pos_Y = y
        End If

    End Sub
    Private Sub DrawLines(Optional _Innergap As Integer = -1)
        If Not DrawtheLines Then Return
        If _Innergap = -1 Then _Innergap = InnerGap
        ' The value is rounded to an integer. For lineWidth 2, 0.5 rounds to 0 (banker's
        ' rounding); for 3 it gives 1.
        Dim nOffset As Integer = (lineWidth - 1) / 2
        With wr.VlineT
            .Left = T_X - nOffset + graphic_YOffset
            .Top = wr.DeckHolder.Top
            ' Each line stops InnerGap short of the centre, so the crosshair leaves a gap around
            ' the target.
            .Height = T_Y - InnerGap - .Top + targetOffset + 1
            .Invalidate()
        End With

        With wr.VlineB
            .Left = T_X - nOffset + graphic_YOffset
            .Top = T_Y + InnerGap - targetOffset - 1
            .Height = wr.DeckHolder.Height - .Top
            .Invalidate()
        End With

        With wr.HLineL
            .Top = T_Y - nOffset + graphic_XOffset
            .Left = wr.DeckHolder.Left
            .Width = T_X - InnerGap - .Left + targetOffset + 1
            .Invalidate()
        End With

        With wr.HLineR
            .Top = T_Y - nOffset + graphic_XOffset
            .Left = T_X + InnerGap - targetOffset - 1
            .Width = wr.DeckHolder.Width - .Left
            .Invalidate()
        End With
        ' One Update after all four invalidations, so the lines repaint together on each animation
        ' step.
        wr.Update()

    End Sub
    ''' <summary>
    ''' Returns at once if the scaled value equals the stored TargetDiameter. A hidden target keeps its old
    ''' size.
    ''' </summary>
    Public Sub ChangeTargetDiameter(NewDiameter As Integer)
        If AdjustTargetDiameter(NewDiameter) = wr.Target.TargetDiameter Then Return
        If wr.Target.Visible Then
            wr.Target.TargetDiameter = AdjustTargetDiameter(NewDiameter)
            wr.Target.Left = T_X - CInt(wr.Target.Width / 2) + targetOffset + graphic_XOffset
            wr.Target.Top = T_Y - CInt(wr.Target.Height / 2) + targetOffset + graphic_YOffset
            wr.Target.Update()
        End If
    End Sub
    ''' <summary>
    ''' Scales with sd, then forces the diameter to match lineWidth parity: even width gives an even
    ''' diameter, odd gives odd. Example: width 2, scaled 16, radius 8, result 16.
    ''' </summary>
    Public Function AdjustDiameter(Diameter As Integer) As Integer
        Diameter = sd(Diameter)
        Dim Radius As Integer = Diameter * 0.5

        If lineWidth Mod 2 = 0 Then
            Diameter = (Radius * 2)
        Else : Diameter = (Radius * 2) + 1
        End If
        Return Diameter
    End Function

    ''' <summary>
    ''' Same parity rule as AdjustDiameter, and also sets targetOffset. Width 2 gives 1. Width 3
    ''' gives 1.5 rounded to 2, plus 1, so 3.
    ''' </summary>
    Public Function AdjustTargetDiameter(Diameter As Integer) As Integer
        Diameter = sd(Diameter)
        Dim Radius As Integer = Diameter * 0.5

        If lineWidth Mod 2 = 0 Then
            Diameter = (Radius * 2)
            targetOffset = lineWidth / 2
        Else : Diameter = (Radius * 2) + 1
            targetOffset = lineWidth / 2 + 1
        End If
        Return Diameter
    End Function

    ''' <summary>
    ''' Line visibility changes only while DrawtheLines is True.
    ''' </summary>
    Public Sub Showtarget(status As Boolean)
        wr.Target.Visible = status

        If DrawtheLines Then
            wr.HLineL.Visible = status
            wr.VlineT.Visible = status
            wr.HLineR.Visible = status
            wr.VlineB.Visible = status
        End If
    End Sub
    ''' <summary>
    ''' Creates the target and lines once and reuses them afterwards. Every call resets the target
    ''' to the deck origin. Any exception returns False.
    ''' </summary>
    Public Function DrawTarget(Owner As Object, obj As pnl_SimplePanel, diameter As Integer) As Boolean
        Try
            Dim t As RC_Line

            If IsNothing(wr.Target) Then

                wr.Target = New RC_Target
                With wr.Target
                    .Parent = wr.DeckHolder ' target
                    .BringToFront()
                    .TargetDiameter = AdjustTargetDiameter(diameter)
                    ' InnerGap is fixed from the diameter at creation; later diameter changes
                    ' leave it as is.
                    InnerGap = .TargetDiameter / 2
                    .Padding = New Padding(0)
                    .Margin = New Padding(0)
                    .TargetColor = targetColor
                    .TargetWidth = lineWidth
                    .Visible = False
                    T_X = 0
                    T_Y = 0
                End With
            End If

            With wr.Target
                ' Centre is placed at the origin and Pos is zeroed to match, so the next
                ' Move_Topview measures from 0,0.
                .Top = (0 - (.Height / 2) + targetOffset + graphic_YOffset)
                .Pos_Y = 0
                .Left = (0 - (.Width / 2) + targetOffset + graphic_XOffset)
                .Pos_X = 0
                T_X = 0
                T_Y = 0
            End With
            ChangeTargetDiameter(diameter)


            ' With lines off, the line controls are not created.
            If Not DrawtheLines Then Return True

            If IsNothing(wr.VlineT) Then
                wr.VlineT = New RC_Line
                t = wr.VlineT
                t.Parent = wr.DeckHolder ' target
                t.BringToFront()
                t.LineDirection = RC_Line.Line_Direction.Vertical
                t.Color = targetColor
                t.LineWidth = lineWidth
                t.Visible = False ' hidden
                t = Nothing
            End If

            With wr.VlineT
                ' Full-deck size only as a start; DrawLines trims each line to the gap.
                .Height = wr.DeckHolder.Height
                .Top = wr.DeckHolder.Top

            End With

            If IsNothing(wr.VlineB) Then
                wr.VlineB = New RC_Line
                t = wr.VlineB
                t.Parent = wr.DeckHolder ' target
                t.BringToFront()
                t.LineDirection = RC_Line.Line_Direction.Vertical
                t.Color = targetColor
                t.LineWidth = lineWidth
                t.Visible = False ' hidden
                t = Nothing
            End If

            With wr.VlineB
                .Height = wr.DeckHolder.Height
                .Top = wr.DeckHolder.Top
            End With
            If IsNothing(wr.HLineL) Then
                wr.HLineL = New RC_Line
                t = wr.HLineL
                t.Parent = wr.DeckHolder ' target
                t.BringToFront()
                t.LineDirection = RC_Line.Line_Direction.Horizontal
                t.Color = targetColor
                t.LineWidth = lineWidth
                t.Visible = False ' hidden
                t = Nothing
            End If

            With wr.HLineL
                .Width = wr.DeckHolder.Width
                .Left = wr.DeckHolder.Left
            End With
            If IsNothing(wr.HLineR) Then
                wr.HLineR = New RC_Line
                t = wr.HLineR
                t.Parent = wr.DeckHolder ' target
                t.BringToFront()
                t.LineDirection = RC_Line.Line_Direction.Horizontal
                t.Color = targetColor
                t.LineWidth = lineWidth
                t.Visible = False ' hidden

                t = Nothing
            End If

            With wr.HLineR
                .Width = wr.DeckHolder.Width
                .Left = wr.DeckHolder.Left

            End With
            DrawLines()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
