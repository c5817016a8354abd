Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.Declarations

''' <summary>
''' Rack Resources (Resources > Racks): the rack classes (gRackClasses, from Scanner.
''' CreateRackClassData) listed with the racks registered of each, the chosen class's data beside
''' them (ToolEditor's list and data panel), and the deck (DeckDisplay.DrawDeck) with the racks
''' installed on it. A press on a rack on the deck chooses its class; the racks of the chosen
''' class are outlined on the deck.
''' </summary>
Public Class Deck_Racks
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

    ' The list and data panel ToolEditor draws on the page.
    Public pnlEditor As pnl_SimplePanel
    Public pnlEditorScrollHolder As pnl_SimplePanel
    Public pnlEditorScroll As pnl_SimplePanel
    Public pnlEditorFunc As pnl_SimplePanel
    Public ListUpArrow As but_IndentedRound
    Public ListDwnArrow As but_IndentedRound
    Public NumberOfVisibleButtons As Integer = 4
    Public butheight As Integer = sn(46)
    Public spacer As Integer = sn(7)
    Public PnlToolInfoHolder As pnl_SimplePanel
    Public PnlToolInfo As pnl_SimplePanel
    Public pnlPicHolder As pnl_SimplePanel
    Public PicPanel As pnl_SimplePanel
    Public Toolname As pnl_SimpleText
    Public ToolInfo As pnl_SimplePanel
    Public OptionInfo As pnl_SimplePanel
    Public ButList As New List(Of but_ListButton)

    ' The deck.
    Public DeckHolder As pnl_SimplePanel
    Public Deckframe As pnl_SimplePanel
    Public AccDeck As pnl_SimplePanel
    Public Deck As pnl_SimplePanel
    Public wash As pnl_SimplePanel
    Public deckindex As TableLayoutPanel
    Public Pos(16) As pnl_SimplePanel
    Private DeckScaling As Double
    ''' <summary>
    ''' The installed racks drawn on the deck, by deck position 0 to 15.
    ''' </summary>
    Private TopViewRack(15) As pnl_SimplePanel

    Private pnlHeader_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

    Private MyOwner As Form
    Private DataSource As Data_Display
    Private Racks As List(Of DbRack)
    Private SelectedClass As DbRackClass
    Private TopRow As Integer = 0

    Public Sub New()
        Name = "Deck_Racks"
        FormBorderStyle = FormBorderStyle.None
        ControlBox = False
        MaximizeBox = False
        MinimizeBox = False
    End Sub

    Public Sub Loadform(ByVal owner As Form, ByVal display As Declarations.Data_Display)
        MyOwner = owner
        DataSource = display

        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Active_Form = Me
        Visible = False
        Opacity = 0
        Header_New.SetSize_New(Me, False, True, True, True)
        Visible = False
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader_new, "Rack Resources//" & If(display = Data_Display.Registered, "Registered Racks", display.ToString & " Racks"))

        Scanner.CreateRackClassData()
        Racks = SysData.UofW.Racks.GetAll().ToList()

        ToolEditor.DrawEditor(Me, Nothing)
        pnlEditor.Top = Skin.Background.FramePos_top + sn(20)
        pnlEditor.Text = "Rack Classes"
        ToolEditor.DrawToolDataPanel(Me, False)
        AddHandler ListUpArrow.ButCLick, AddressOf UpListArrow_Click
        AddHandler ListDwnArrow.ButCLick, AddressOf DownListArrow_Click

        ' The deck fills the frame's width below the list.
        DeckScaling = (Skin.Background.FrameSize_Width - sn(80)) / 1100
        DeckDisplay.DrawDeck(Me, DeckHolder, Deckframe, AccDeck, Deck, wash, deckindex, Pos, DeckDisplay.DeckPage.DeckView, DeckScaling)
        DeckHolder.Left = Skin.Background.FramePos_left + (Skin.Background.FrameSize_Width - DeckHolder.Width) \ 2
        DeckHolder.Top = pnlEditor.Top + pnlEditor.Height + sn(20)

        ShowRacks()
        ShowRackClasses()
    End Sub

    Private Function ds(ByVal value As Single) As Integer
        Return CInt(value * DeckScaling)
    End Function

    Private Sub Deck_Racks_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetPos(Me)
        Show()
        Transition.fade_in(Me, 3)
        BringToFront()
    End Sub

    Private Sub Deck_Racks_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Active_Form = Me
        Header_New.SetDemoMode()
    End Sub

    ''' <summary>
    ''' The registered racks installed on the deck (positions 0 to 15), each over the mats it
    ''' spans, with its class's top-view image or, without one, its class name.
    ''' </summary>
    Private Sub ShowRacks()
        For Each rack As DbRack In Racks
            If rack.Position < 0 OrElse rack.Position > 15 OrElse rack.RackClass Is Nothing Then Continue For
            Dim panel As New pnl_SimplePanel
            With panel
                .Parent = Deck
                Set_SimplePanel_New(panel)
                .ColorFillSolid = Color.Gray
                .BorderShow = True
                .BorderWidth = sn(2)
                .ForeColor = Color.White
                .Left = rack.Position * ds(55)
                .Top = 0
                .Width = rack.RackClass.MatSpan * ds(55)
                .Height = ds(330)
                .Tag = rack.Position
                .Text = rack.RackClass.Name
                .BackgroundImageLayout = ImageLayout.Stretch
                AddHandler .ButCLick, AddressOf Rack_Click
            End With
            Try
                Dim file As String = Images.Rack_Image(rack, Images.Rack_View.Top)
                If IO.File.Exists(file) Then
                    panel.BackgroundImage = SetBitmap(Image.FromFile(file), rackColorTransparent)
                    panel.Text = ""
                End If
            Catch ex As Exception
                Debug.WriteDebugError(ex)
            End Try
            TopViewRack(rack.Position) = panel
            Pos(rack.Position).ForeColor = Color.White
        Next
    End Sub

    ''' <summary>
    ''' One row per rack class with the number of its registered racks.
    ''' </summary>
    Private Sub ShowRackClasses()
        For Each rackClass As DbRackClass In gRackClasses
            Dim count As Integer = Racks.Where(Function(r) r.ClassID = rackClass.ClassID).Count()
            Dim but As New but_ListButton
            With but
                .Parent = pnlEditorScroll
                .Height = butheight
                Skin_1.Set_ListButton_New(but, but_ListButton.eStyle.Task)
                .AuxSpacePercent = 50
                .AuxFont = eFont.Font("Calibri", sn(9), FontStyle.Regular)
                .Left = sn(5)
                .Width = pnlEditorScroll.Width - .Left
                .Top = ButList.Count * (butheight + spacer)
                .Text = rackClass.Name
                .AuxText = String.Format("Rack Class: {0}   {1} rack(s) registered", rackClass.ClassID, count)
                .TagEx = rackClass
                .Tag = ButList.Count
                .ForeColor = Color.White
                .AuxForeColor = Color.LightGray
                AddHandler .ButCLick, AddressOf RackClass_Click
            End With
            ButList.Add(but)
            pnlEditorScroll.Height = Math.Max(pnlEditorScrollHolder.Height, but.Top + but.Height + spacer)
        Next
        SetListArrows()
    End Sub

    Private Sub RackClass_Click(sender As but_ListButton, e As EventArgs)
        ShowRackClass(DirectCast(sender.TagEx, DbRackClass))
    End Sub

    Private Sub Rack_Click(sender As pnl_SimplePanel, e As MouseEventArgs)
        Dim rack As DbRack = Racks.FirstOrDefault(Function(r) r.Position = CInt(sender.Tag))
        If rack IsNot Nothing Then ShowRackClass(rack.RackClass)
    End Sub

    ''' <summary>
    ''' The class's data beside the list, its row highlighted and its racks outlined on the deck.
    ''' </summary>
    Private Sub ShowRackClass(ByVal rackClass As DbRackClass)
        SelectedClass = rackClass
        For Each but As but_ListButton In ButList
            but.HLState = but.TagEx Is rackClass
        Next
        For p As Integer = 0 To 15
            If TopViewRack(p) Is Nothing Then Continue For
            Dim chosen As Boolean = Racks.Any(Function(r) r.Position = p AndAlso r.ClassID = rackClass.ClassID)
            TopViewRack(p).BorderFillBlend = New DaltaraControlClass({If(chosen, Color.Gold, Color.Gray), If(chosen, Color.Gold, Color.Gray)}, {0.0F, 1.0F})
            TopViewRack(p).Refresh()
        Next

        Toolname.Text = rackClass.Name
        Toolname.ForeColor = Color.White
        ToolInfo.Controls.Clear()
        Dim facts As String() = {
            String.Format("Rack Class: {0}   Version {1}", rackClass.ClassID, rackClass.Version),
            rackClass.Description,
            String.Format("Type: {0}{1}", rackClass.Type, If(rackClass.IsAccessory, " (accessory)", "")),
            String.Format("Positions: {0}   Mats spanned: {1}", rackClass.Capacity, rackClass.MatSpan),
            String.Format("Object volume: {0}   diameter {1} mm   height {2} mm", rackClass.DefaultObjVolumeRange, rackClass.DefaultObjectDiameter, rackClass.DefaultObjectHeight),
            String.Format("Registered racks: {0}   installed at: {1}", Racks.Where(Function(r) r.ClassID = rackClass.ClassID).Count(),
                          String.Join(", ", Racks.Where(Function(r) r.ClassID = rackClass.ClassID AndAlso r.Position >= 0).Select(Function(r) (r.Position + 1).ToString())))}
        For i As Integer = 0 To facts.Length - 1
            Dim row As New pnl_SimpleText
            With row
                .Parent = ToolInfo
                .Left = 0
                .Top = i * sn(30)
                .Width = ToolInfo.Width
                .Height = sn(28)
                .Font = eFont.Font("Arial", sn(10), FontStyle.Regular)
                .ForeColor = Color.White
                .ColorFillSolid = Color.Transparent
                .TextAlign = ContentAlignment.MiddleLeft
                .Text = facts(i)
            End With
        Next
        PicPanel.BackgroundImage = Nothing
        Try
            Dim file As String = Images.Rack_Image(rackClass, Images.Rack_View.Top)
            If IO.File.Exists(file) Then PicPanel.BackgroundImage = Image.FromFile(file)
        Catch ex As Exception
            Debug.WriteDebugError(ex)
        End Try
        PnlToolInfoHolder.Visible = True
        Refresh()
    End Sub

    Private Sub SetListArrows()
        ListUpArrow.Enabled = TopRow > 0
        ListDwnArrow.Enabled = TopRow + NumberOfVisibleButtons < ButList.Count
    End Sub

    Private Sub UpListArrow_Click(sender As but_IndentedRound, e As EventArgs)
        If TopRow > 0 Then TopRow -= 1
        pnlEditorScroll.Top = -TopRow * (butheight + spacer)
        SetListArrows()
    End Sub

    Private Sub DownListArrow_Click(sender As but_IndentedRound, e As EventArgs)
        If TopRow + NumberOfVisibleButtons < ButList.Count Then TopRow += 1
        pnlEditorScroll.Top = -TopRow * (butheight + spacer)
        SetListArrows()
    End Sub

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        Hide()
        Close()
        Dispose()
    End Sub

    Public Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
    End Sub

End Class
