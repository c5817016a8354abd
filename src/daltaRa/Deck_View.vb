Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.Database
Imports daltaRa.Skin_1
Public Class Deck_View
    Public Deck As pnl_SimplePanel
    Public AccDeck As pnl_SimplePanel
    Public DeckFrame As pnl_SimplePanel
    Public DeckHolder As pnl_SimplePanel
    ''' <summary>
    ''' VB array bounds are upper indexes, so this holds 23 panels (0 to 22), matching the inclusive
    ''' rack loop in LoadForm.
    ''' </summary>
    Public Rack_View(22) As pnl_SimplePanel
    Public Tube_View As List(Of List(Of but_TubeButton))
    Public PosLabel(16) As pnl_SimplePanel
    Dim deckindex As TableLayoutPanel
    Public pnlWashStation As pnl_SimplePanel
    Public DeckScaleFactor As Single
    Public TopViewRack(22) As pnl_SimplePanel 'For top view of the racks
    Dim ShowAccessoryDeck As Boolean = True
    Public DeckScaling_View As Double = ((Skin.Background.FrameSize_Width - sn(50)) / 1370) * 1.1
    Private counter As Integer = -1
    Private mIndex As Integer = -1
    Private nextpos As Integer = -1

    ''' <summary>
    ''' Val turns a non-numeric string into 0 instead of throwing. The Double result is rounded to
    ''' Integer on return; at scale 2.0, dsv(55) is 110.
    ''' </summary>
    Private Function dsv(ByVal no As Object) As Integer 'Deck scale value
        If TypeOf no Is String Then no = Val(no) 'Safeguard
        Return (Me.DeckScaling_View * CInt(no))
    End Function
    Public Sub LoadForm(ByVal show_Acc As Boolean)

        Dim ft As Integer = Skin.Background.FramePos_top
        Dim fh As Integer = Skin.Background.FrameSize_Height
        Dim fw As Object = Skin.Background.FrameSize_Width
        Dim fl As Integer = Skin.Background.FramePos_left


        ShowAccessoryDeck = show_Acc

        Visible = True

        Me.WindowState = FormWindowState.Normal

        Me.FormBorderStyle = FormBorderStyle.None

        Me.Top = ft

        Me.Left = fl

        Me.Width = fw

        Me.Height = fh

        Me.Visible = False
        ' With TransparencyKey equal to BackColor, the form background is see-through and only the
        ' deck panels show.
        Me.BackColor = Skin.FormTransparencyKey
        Me.TransparencyKey = Me.BackColor

        Dim RackIterations As Integer = 22

        Dim deckwidth As Int32 = ((Skin.Background.FrameSize_Width) - sn(40))

        If ShowAccessoryDeck Then

            ' The full deck with the accessory area is 1110 units wide. A deckwidth of 2220 px
            ' gives a scale of 2.0.
            DeckScaling_View = deckwidth / 1110
            Call DrawDeck(Me, DeckHolder, DeckFrame, AccDeck, Deck, pnlWashStation, deckindex, PosLabel, dsv(70), dsv(450), dsv(5), deckwidth, True, DeckScaling_View)
            RackIterations = 22

        Else

            DeckScaling_View = deckwidth / 990
            Call DrawDeck(Me, DeckHolder, DeckFrame, AccDeck, Deck, pnlWashStation, deckindex, PosLabel, dsv(50), dsv(430), dsv(5), deckwidth, False, DeckScaling_View)
            RackIterations = 15


        End If


        With DeckHolder
            .Top = ft + (((Skin.Background.FramePos_bottom - ft) / 2) - (.Height / 2))
            .Left = Skin.Background.FramePos_left + (Skin.Background.FrameSize_Width / 2) - (.Width / 2)
            .BringToFront()
            .ColorFillSolid = Color.White
        End With


        ' The upper bound is inclusive, so 22 checks 23 slots and 15 checks 16.
        For idx As Integer = 0 To RackIterations
            If DeckDisplay.RackExists(idx, Nothing) Then
                Call Install_TopViewRack(Me, idx)
                Call DrawDeckObjects(Me, Rack_View, Tube_View, idx, gWFRacks(idx), False, -1, False)
            End If
        Next

    End Sub


    Private Sub Install_TopViewRack(owner As Object, Index As Integer)

        Dim racksTopFile As String = String.Empty

        Try

            Dim RPos As Integer = gWFRacks(Index).Position


            ' The panel is created once and reused on later loads, so Tag keeps the values from
            ' its first creation.
            If IsNothing(owner.TopViewRack(Index)) Then
                owner.TopViewRack(Index) = New pnl_SimplePanel 'cant be added to panel lower down only
                With owner.TopViewRack(Index)
                    .parent = owner
                    .BackColor = Color.Gray
                    Set_SimplePanel_New(owner.TopViewRack(Index))
                    .BorderWidth = 0
                    .BorderShow = False
                    .BackgroundImageLayout = ImageLayout.Stretch
                    ' Tag format is Name|Index|Position|MatSpan.
                    .Tag = String.Concat(gWFRacks(Index).RackClass.Name, "|", Index.ToString(), "|", RPos.ToString(), "|", gWFRacks(Index).RackClass.MatSpan.ToString())

                End With
            End If

            racksTopFile = String.Empty

            ' Each main-deck position is 55 units wide. RPos 3 with MatSpan 2 gives Left dsv(165)
            ' and Width dsv(110).
            If RPos < 16 Then 'not on the accessory deck
                With owner.TopViewRack(Index)
                    owner.PosLabel(RPos).ForeColor = Color.White
                    .Parent = owner.Deck
                    .Left = dsv(RPos * 55)
                    .Top = 0
                    .Height = dsv(330)
                    .Width = dsv(gWFRacks(Index).RackClass.MatSpan * 55)
                    racksTopFile = Rack_Image(gWFRacks(Index), Images.Rack_View.Top)
                End With
            Else


                If gWFRacks(Index).ClassID = "7712" Then 'do the lid

                    Dim lidObject As DbObject
                    lidObject = gWFRacks(Index).Objects.Find(Function(x) x.ClassID.Contains("7712"))

                    Dim offx As Integer = gWFRacks(Index).RackClass.OffsetX
                    Dim offy As Integer = gWFRacks(Index).RackClass.OffsetY

                    Dim width_ As Single = dsv(offx)
                    Dim height_ As Single = dsv(offy)

                    With owner.TopViewRack(Index)
                        ' Accessory positions start at 16, so 16 becomes 1 and later Top = dsv(0).
                        RPos = RPos - 15
                        .Parent = owner.deckframe
                        .Width = dsv(12)
                        .Height = dsv(50)
                        .Corners.All = sn(0)
                        .colorfillsolid = Color.Transparent
                        .Left = (owner.Deck.left + width_) - (.width / 2)
                        ' Abs places the lid above the deck whatever the sign of OffsetY.
                        .Top = (owner.Deck.top - Math.Abs(height_) - .height) + sd(10)
                        racksTopFile = Acc_Image(gWFRacks(Index), False, False, Images.Rack_View.Top) 'Bottom has no side skirt
                        .BringToFront()

                    End With

                Else
                    With owner.TopViewRack(Index)
                        RPos = RPos - 15

                        .Parent = owner.AccDeck
                        .Width = dsv(220)
                        .Left = 0
                        .Top = dsv((RPos - 1) * 55)
                        .Height = dsv(gWFRacks(Index).RackClass.MatSpan * 55)
                        racksTopFile = Acc_Image(gWFRacks(Index), Images.Rack_View.Top)
                    End With

                End If
            End If

            ' A missing or empty file makes FromFile throw. The Catch then skips the counter
            ' update for this rack.
            owner.TopViewRack(Index).BackgroundImage = SetBitmap(Image.FromFile(racksTopFile), rackColorTransparent)

            ' A new run starts unless this rack begins where the previous one ended. Position 2
            ' with span 2 sets nextpos to 4.
            If Index = 0 Or Not RPos = nextpos Then
                mIndex += 1
                counter = 0

            End If

            counter += 1
            nextpos = RPos + gWFRacks(Index).RackClass.MatSpan

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

End Class
