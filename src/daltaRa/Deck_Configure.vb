Imports daltaRa.Common
Imports daltaRa.Common.CommonSettings
Imports daltaRa.Data
Imports daltaRa.PresentationLayer
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.PresentationLayer.Debug
Imports TelroLix.Core
Imports daltaRa.Database
Imports daltaRa.Interfaces_VB
Imports daltaRa.Database.DeckData
Imports daltaRa.Sampler

''' <summary>
''' Deck rack editor page. Mats are 0 to 15 in code and labelled 1 to 16. Only the panel on a rack's
''' start mat holds its Rack_Data; the other mats it spans have no Tag. Edits stay on screen until
''' Accept Changes, or OK on exit, writes them to gWFRacks and the favourites table.
''' </summary>
Public Class Deck_Configure
    Implements iFormDisplay_New

    Dim OwnerForm As System.Windows.Forms.Form
    Dim MyPageBase As Control

    Public MenuArray() As String = New String(8) {}

    Dim pnlAvailableRack() As pnl_DragPanel
    Dim lblAvailableRack() As Label
    Dim pnlFavouriteRack() As pnl_SimplePanel
    Dim pnlFavouriteRack_Padding() As pnl_SimplePanel

    Dim Pos(15) As but_Button
    Dim pnlInstalledRack(16) As pnl_DragPanel
    Dim Deckframe As pnl_SimplePanel
    Dim DeckFrame_Avail As pnl_SimplePanel

    Dim Deck As TableLayoutPanel
    Dim Deck_Avail As TableLayoutPanel
    Dim backpanel As pnl_SimplePanel
    Dim Backpanel_Avail As pnl_SimplePanel

    Dim scrollpanel As pnl_SimplePanel
    Dim pnlNote As pnl_SimplePanel

    Dim ButFunc(5) As but_SimpleButton
    Dim But_func(6) As String

    Public but_Menu(8) As but_SimpleButton

    Dim pnl_Menu As pnl_SimplePanel
    Dim ScrollLeftArrow As but_IndentedRound
    Dim ScrollRightArrow As but_IndentedRound
    Dim filterTextPanel As pnl_SimpleText
    Dim pnl_DeckFilterPanel As DeckFilterPanel
    ''' <summary>
    ''' Column width of the available strip; it is set to MATWidth on each load.
    ''' </summary>
    Friend pnlAvailableWidth As Integer
    Protected list_FavouriteMarks As List(Of pnl_SimplePanel)
    ''' <summary>
    ''' the key is the rack class ID, the value is the Username.
    ''' </summary>
    ''' <remarks></remarks>
    Protected savedFavRacks As New Dictionary(Of String, String)
    ''' <summary>
    ''' These three heights also size the first three rows of Deck_Avail.
    ''' </summary>
    Dim lblAvailableRack_Height As Integer = SysTools.sn(40)
    Dim pnlFavouriteRack_Height As Integer = SysTools.sn(18)
    Dim pnlFavouriteRack_Padding_Height As Integer = SysTools.sn(2)

    'FOR WIDESCREEN STUFF
    Friend horizontalScaling As Single 'no movement in horizontal (all will have same size components)
    Friend verticalScaling As Single 'movement in vertical (except All will have a longer background so first screen will have move the cursor down)

    Dim MATWidth As Integer
    ''' <summary>
    ''' -1 when no rack is selected.
    ''' </summary>
    Dim RackIDIndex As Integer
    Private DragX As Single
    Private DragY As Single
    Dim dLeft As Single
    Dim dTop As Single
    Dim dRight As Single
    Dim dBottom As Single
    ''' <summary>
    ''' Last info text shown; repeated hovers skip refitting the font.
    ''' </summary>
    Dim prevScrollText As String
    Dim startMat As Integer
    Dim endMat As Integer
    ''' <summary>
    ''' -1 means no target outline is shown.
    ''' </summary>
    Dim Prevstartcol As Single = -1
    Dim Prevendcol As Single = -1
    ''' <summary>
    ''' True only while DragMove shows a valid target; DragandDrop places the rack only then.
    ''' </summary>
    Dim CanLoad As Boolean
    Dim startscrollX As Integer = 0
    Dim RackBackImage As Image = Nothing
    Dim myline As but_Button
    Dim TheSelectedRack As pnl_DragPanel = Nothing
    ''' <summary>
    ''' Set when a drag starts: SelectedRacks for a rack already on the deck, AvailableRacks for one
    ''' from the list.
    ''' </summary>
    Dim MoveMode As eMoveMode
    Dim pnlMsg As but_Button
    Dim noOfmats As Integer

    Dim butOption As but_SimpleButton

    ''' <summary>
    ''' Cache for storing loaded images to avoid repeated file I/O
    ''' </summary>
    Private imageCache As New Dictionary(Of String, Image)

    ''' <summary>
    ''' Shared resource for no favorite icon to prevent memory leaks
    ''' </summary>
    Private favNoIconBitmap As Image = Images.SetBitmap(My.Resources.fav_no_icon, 1, 1)


    Private pnlPage As New pnl_SimplePanel
    Dim notAccessory As Boolean = False
    Dim pnlHeader_new As pnl_SimplePanel = New pnl_SimplePanel
    Dim Logo_new As pnl_SimplePanel = New pnl_SimplePanel
    Public but_back_new As but_IndentedRound = New but_IndentedRound
    Public but_help_new As but_SimpleButton = New but_SimpleButton
    Public but_user_new As but_SimpleButton = New but_SimpleButton
    Public but_bat_new As but_SimpleButton = New but_SimpleButton
    Public but_settings_new As but_SimpleButton = New but_SimpleButton

    ' FOR WFClusterview()
    Dim clusterIndex As Integer
    Dim clusterSpan As Integer

    ''' <summary>
    ''' One entry per start mat, rebuilt by SetRestrictedMats each time a rack is pressed.
    ''' </summary>
    Dim restrictedMats(15) As Restriction

    Private Enum PosDisplay
        RackPos
        GroupPos
    End Enum

    ''' <summary>
    ''' StartPos is set to 3 and so equals DeckIndex; Mats follows as 4.
    ''' </summary>
    Private Enum Rack
        Desc
        RClass
        Index
        DeckIndex
        StartPos = 3
        Mats
    End Enum

    Private Enum EnumMenu
        AcceptChanges
        TextSearch
        ClearSearch
    End Enum

    ''' <summary>
    ''' Per start mat: None allows a start, NoSpace blocks only a start there, and Interference
    ''' blocks any rack covering that mat and is painted dark red.
    ''' </summary>
    Private Enum Restriction
        None
        Interference
        NoSpace
        Used
    End Enum


    Private Enum eMoveMode
        AvailableRacks
        SelectedRacks
    End Enum


    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub


    'initiate the frame used for the deck  display

    Private Sub Deck_Builder_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Active_Form = Me
    End Sub

    ''' <summary>
    ''' Builds the whole page while hidden. Order matters: favourites are read before
    ''' LoadAvailableRacks restores them, scaling is set before DrawDeck uses it, DrawDeck creates
    ''' the panels both rack loaders fill, and the installed panels exist before LoadInstalledRacks
    ''' places them.
    ''' </summary>
    Public Sub Loadform(ByRef myOwner As System.Windows.Forms.Form)

        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Me.UpdateStyles()
        Me.AllowTransparency = True
        Me.Visible = False

        MyPageBase = Me
        Header_New.SetSize_New(Me, False, True, True, True)
        DrawHeader_New("Editor - Deck Racks")

        DisplayPageMenu()

        Me.Visible = False
        ' There are 17 panels (0 to 16) for a 16-mat deck; the panel of a mat is reused whenever a
        ' rack starts on that mat.
        For Rack As Integer = 0 To 16
            pnlInstalledRack(Rack) = New pnl_DragPanel
            With pnlInstalledRack(Rack)
                Set_Transparent(pnlInstalledRack(Rack))
                .Dock = DockStyle.Fill
                .ColorFillSolid = Color.Blue
                .AuthTask = 16 'Editor_Decks
                AddHandler .ButMouseDown, AddressOf SetRestrictedMats
                AddHandler .ButMouseUp, AddressOf HideDetails
                AddHandler .Drag, AddressOf DoDrag
                AddHandler .Drag_Move, AddressOf DragMove
                AddHandler .Drag_Drop, AddressOf DragandDrop
                .Name = "SetRack " & Rack.ToString
            End With
        Next Rack

        ' create favourite racks from db, if any saved in the db
        For Each dBClass As DbFavRackClass In UofW.FavRackClasses.GetAll.ToList
            ' Null rows are skipped, and only the first row for a ClassID is kept.
            If IsNothing(dBClass) Then
                Continue For
            Else
                If savedFavRacks.ContainsKey(dBClass.ClassID) Then ' if TRUE, do nothing
                    Continue For
                Else
                    savedFavRacks.Add(dBClass.ClassID, dBClass.Username)
                End If
            End If
        Next

        'WIDESCREEN STUFF
        horizontalScaling = DISPLAY.frmPageWidth / 1920  'no movement in horizontal (all will have same size components)
        ' Both factors scale from a 1920 x 1080 layout; a 1280 x 800 page gives about 0.667 and
        ' 0.741.
        verticalScaling = DISPLAY.frmPageHeight / 1080   'movement in vertical (except All will have a longer background so first screen will have move the cursor down)

        ' initial drawing 
        DrawDeck()

        Me.Visible = True

        frmMATPos.Show()

        Deckframe.Visible = True
        DeckFrame_Avail.Visible = False
        Deckframe.Hide()
        frmMATPos.Hide()

        LoadAvailableRacks("")

        'Remove temp controls in deck buy emptying pnlDeck and redrawing the mat pos numbers
        On Error Resume Next
        ' Deck must hold only installed rack panels: SetRestrictedMats treats any control in a
        ' column as occupying it and casts deck controls to pnl_DragPanel.
        Deck.Controls.Clear()
        On Error GoTo 0

        LoadInstalledRacks(gWFRacks)

        RunCommands.ConnectToDaltara(False, False, False, True, True, True)
        Me.Hide()

    End Sub

    Public Sub ReloadHorizontalRackList(Optional ByVal textSearch As String = "")
        Deck_Avail.Controls.Clear()
        Deck_Avail.ColumnStyles.Clear()
        Deck_Avail.Update()

        noOfmats = 0 'reset

        LoadAvailableRacks(textSearch)

        Deck_Avail.Update()
        Me.Update()
    End Sub

    Private Sub DrawHeader_New(ByVal header_Text As String)
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, _
                                     but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader_new, header_Text)
    End Sub

    Private Sub DisplayPageMenu()
        ' Menu entry 0 is Accept Changes. Its Enabled state doubles as the unsaved-changes flag
        ' that Back_Click reads.
        MenuArray(0) = "0" & "," & "Accept Changes" & "," & "" & "," & "Blue" & "," & 16.ToString 'Editor_Decks

        Page_Menus_New.DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)
    End Sub

    Private Sub LoadInstalledRacks(ByRef MyRacks As List(Of DbRack))
        pnlNote.Visible = False
        Deck.Visible = False

        If Not IsNothing(MyRacks) Then
            For Rack As Integer = 0 To 15
                If RackExistsOnDeck(Rack, MyRacks) Then
                    ' MyRacks is indexed by mat, so entry Rack is the rack starting on mat Rack.
                    ' Example: a span-3 rack at mat 4 covers mats 4 to 6, and its panel spans
                    ' three columns.
                    Dim MyRckCls As DbRackClass = MyRacks(Rack).RackClass
                    startMat = Rack
                    endMat = startMat + MyRckCls.MatSpan - 1

                    pnlInstalledRack(startMat).BackgroundImageLayout = ImageLayout.Stretch
                    Dim imgPath As String = Images.Rack_Image(MyRckCls, Images.Rack_View.Top)
                    Using srcImage As Image = System.Drawing.Image.FromFile(imgPath)
                        pnlInstalledRack(startMat).BackgroundImage = Images.SetBitmap(srcImage, rackColorTransparent)
                    End Using
                    Deck.Controls.Add(pnlInstalledRack(startMat), startMat, 0)
                    Deck.SetColumnSpan(pnlInstalledRack(startMat), endMat - startMat + 1)
                    pnlInstalledRack(startMat).Visible = True
                    Dim MyRackdata As New Rack_Info.Rack_Data

                    With MyRackdata
                        .ClassID = MyRacks(Rack).ClassID
                        .Index = Rack
                        .Deck_pos = startMat
                        .Mat_Span = endMat - startMat + 1
                        .LeftMargin = MyRckCls.Outer_Margin(DbRackClass.pos.Left, True)
                        .RightMargin = MyRckCls.Outer_Margin(DbRackClass.pos.Right, True)
                        .LeftOverlap = MyRckCls.Outer_Overlap(DbRackClass.pos.Left)
                        .RightOverlap = MyRckCls.Outer_Overlap(DbRackClass.pos.Right)
                        ' A zero object height limit falls back to the rack height, so the
                        ' interference checks always compare non-zero heights.
                        If MyRckCls.ObjHeight_Min = 0 Then
                            .MinObjHeight = MyRckCls.Height
                        Else
                            .MinObjHeight = MyRckCls.ObjHeight_Min
                        End If
                        If MyRckCls.ObjHeight_Max = 0 Then
                            .MaxObjHeight = MyRckCls.Height
                        Else
                            .MaxObjHeight = MyRckCls.ObjHeight_Max
                        End If

                        ' For racks whose default volume range starts with <SPERACK, the maximum
                        ' object height is the rack height plus the installed height of sub-tool
                        ' class 0900.
                        If MyRckCls.DefaultObjVolumeRange.StartsWith("<SPERACK") Then

                            Dim theST As DbSubToolClass = UofW.SubToolClasses.GetSingle("0900")

                            .MaxObjHeight = MyRckCls.Height + CDbl(theST.InstalledHeight)
                        End If
                    End With

                    pnlInstalledRack(startMat).Tag = MyRackdata
                    ' Slot 0 of the panel holds its cluster number; -1 means none yet, and
                    ' CreateRackClusters starts a new cluster at each -1.
                    pnlInstalledRack(startMat)(0) = -1
                    MyRackdata = Nothing

                    ' Racks used by the workflow or selected in the group editor are locked and
                    ' their mat numbers turn red; a press on them only shows their description.
                    If MyRacks(Rack).IsUsedByWorkflow Or Rack > 15 Or Editor_Groups.RackSelected(Rack) Then
                        pnlNote.Visible = True
                        pnlInstalledRack(startMat).Locked = True
                        pnlInstalledRack(startMat).AuthTask = 16 'Editor_Decks
                        AddHandler pnlInstalledRack(startMat).ButLockedCLick, AddressOf LockClicked
                        AddHandler pnlInstalledRack(startMat).ButLockedUp, AddressOf LockClickedUp

                        For Mat As Integer = startMat To endMat
                            Pos(Mat).ColorFillSolid = Color.Red
                        Next
                    Else
                        pnlInstalledRack(startMat).Locked = False
                        For Mat As Integer = startMat To endMat
                            Pos(Mat).ColorFillSolid = Color.Transparent
                        Next
                    End If
                End If
            Next Rack
        End If

        RackIDIndex = -1
        Deck.Visible = True

    End Sub

    Private Sub CreateRackClusters()
        'IF USING IN GROW TOOL ( BUT NOT USED AT PRESENT ) REMOVE ALL GROUP 0 (errant group )INFO ABOVE

        Dim clusterIndex As Integer = -1
        Dim startMat As Integer
        Dim endMat As Integer

        ' Groups start at index 1, so group 0 is never clustered. Each mat in a group whose slot 0
        ' is still -1 advances the counter, so numbering starts at 0.
        For GrpCntr As Integer = 1 To EditWorkFlow.DeckGroups.Count - 1
            If IsNothing(EditWorkFlow.DeckGroups(GrpCntr)) Then
                Continue For
            End If
            startMat = EditWorkFlow.DeckGroups(GrpCntr).StartRack
            endMat = EditWorkFlow.DeckGroups(GrpCntr).EndRack

            For Mat As Integer = startMat To endMat
                If CInt(pnlInstalledRack(Mat)(0)) = -1 Then
                    clusterIndex = clusterIndex + 1
                End If
                pnlInstalledRack(Mat)(0) = clusterIndex
            Next
        Next

        'find mats with same cluster. set clusterspan
        Dim currClusterIndex As Integer
        Dim clusterStart As Integer
        Dim clusterSpans As Integer
        clusterStart = 0
        clusterSpans = 0

        ' Second pass over mats 0 to 15: the run restarts whenever slot 0 changes, and slot 1 is
        ' written for every mat of the current run.
        For Mat As Integer = 0 To 15
            If Not currClusterIndex = CInt(pnlInstalledRack(Mat)(0)) Then
                currClusterIndex = CInt(pnlInstalledRack(Mat)(0))
                clusterStart = Mat
                clusterSpans = 0
            End If
            For Pos As Integer = clusterStart To Mat
                pnlInstalledRack(Pos)(1) = clusterSpans
            Next
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the available-rack controls from gRackClasses, of the classes whose name holds
    ''' textFilter (all when it is empty), restores saved favourites and shows the list. An error
    ''' while setting up one class skips only that class.
    ''' </summary>
    Private Sub LoadAvailableRacks(Optional ByVal textFilter As String = "")
        Dim DeckPos As Integer = 0
        Dim RackID As Integer = 0

        DisposeAvailableControls()
        pnlAvailableRack = Nothing
        ' Setting the array to Nothing first means ReDim Preserve keeps nothing, so each load
        ' starts with fresh all-Nothing arrays sized to the class list.
        ReDim Preserve pnlAvailableRack(gRackClasses.Count - 1)
        lblAvailableRack = Nothing
        ReDim Preserve lblAvailableRack(gRackClasses.Count - 1)
        pnlFavouriteRack = Nothing
        ReDim Preserve pnlFavouriteRack(gRackClasses.Count - 1)
        pnlFavouriteRack_Padding = Nothing
        ReDim Preserve pnlFavouriteRack_Padding(gRackClasses.Count - 1)

        list_FavouriteMarks = New List(Of pnl_SimplePanel)
        pnlAvailableWidth = MATWidth

        Backpanel_Avail.Text = "Loading available racks ...."
        Backpanel_Avail.Refresh()
        Backpanel_Avail.Update()

        Try
            Dim RackClassNameInfoDict As New Dictionary(Of Integer, String) ' see at the end of Try block
            ' Names are keyed by ClassID, then stored under CInt(ClassID). Class IDs must convert
            ' to integers, or the outer Catch ends the load before any rack is listed.
            Dim classNameDict As Object = UofW.RackClasses.GetAll.ToDictionary(Function(rc) rc.ClassID, Function(rc) rc.Name)
            For Each rackCls As DbRackClass In gRackClasses
                With rackCls
                    If classNameDict.ContainsKey(.ClassID) Then
                        RackClassNameInfoDict(CInt(.ClassID)) = classNameDict(.ClassID)
                    End If
                End With
            Next

            ' Only visible deck-zone classes need images. The set loads each file once even when
            ' several classes share it.
            Dim imagePathSet As New HashSet(Of String)
            For i As Integer = 0 To gRackClasses.Count - 1
                If gRackClasses(i).Zones.Contains("D") AndAlso _
                gRackClasses(i).IsVisible Then
                    Dim imgPath = Images.Rack_Image(gRackClasses(i), Images.Rack_View.Top)
                    If imgPath <> "" Then
                        imagePathSet.Add(imgPath)
                    End If
                End If
            Next

            Dim rackImages As New Dictionary(Of String, Image)
            For Each imgPath As String In imagePathSet
                ' imageCache outlives a reload, so searches reuse images already read. Missing
                ' files are skipped, and their racks are left out below.
                If imageCache.ContainsKey(imgPath) Then
                    rackImages(imgPath) = imageCache.Item(imgPath)
                ElseIf System.IO.File.Exists(imgPath) Then
                    rackImages(imgPath) = System.Drawing.Image.FromFile(imgPath)
                    imageCache.Item(imgPath) = rackImages(imgPath)
                End If
            Next

            '********************************************************************
            '*** add the pnldragpanels for the available racks to the control **
            Dim RackPos As Integer = 0
            ' RackPos advances exactly once per class, including skipped classes and classes whose
            ' setup threw, so slot i of every per-rack array matches gRackClasses(i).
            ' Rack_Data.Index, DoDrag's gRackClasses(RackIDIndex) and the favourites filterData
            ' all depend on that match. Skipped slots stay Nothing.
            For RackClassPos As Integer = 0 To gRackClasses.Count - 1

                If Not gRackClasses(RackClassPos).Zones.Contains("D") OrElse _
                   Not gRackClasses(RackClassPos).IsVisible OrElse _
                   gRackClasses(RackClassPos).Name.IndexOf(textFilter, StringComparison.OrdinalIgnoreCase) < 0 Then
                    RackPos = RackPos + 1
                    Continue For
                End If
                Try
                    pnlAvailableRack(RackPos) = New pnl_DragPanel
                    With pnlAvailableRack(RackPos)
                        Set_Transparent(pnlAvailableRack(RackPos))
                        .Dock = DockStyle.Fill
                        .DragType = pnl_DragPanel.eDragType.Both
                        .BackgroundImageLayout = ImageLayout.Stretch
                        .Width = gRackClasses(RackClassPos).MatSpan
                        .Height = Deck.Height

                        Dim imgPath = Images.Rack_Image(gRackClasses(RackClassPos), Images.Rack_View.Top)
                        If imgPath = "" Then
                            'just continue
                            .Dispose()
                            pnlAvailableRack(RackPos) = Nothing
                            RackPos = RackPos + 1
                            Continue For
                        End If

                        Dim rackImage As Image = Nothing
                        If rackImages.ContainsKey(imgPath) Then
                            rackImage = rackImages(imgPath)
                        Else
                            'also just continue
                            .Dispose()
                            pnlAvailableRack(RackPos) = Nothing
                            RackPos = RackPos + 1
                            Continue For
                        End If

                        .BackgroundImage = Images.SetBitmap(rackImage, rackColorTransparent)
                        Dim MyRackdata As New Rack_Info.Rack_Data

                        With MyRackdata
                            .ClassID = gRackClasses(RackClassPos).ClassID
                            .Index = RackPos
                            .Deck_pos = DeckPos
                            .Mat_Span = gRackClasses(RackClassPos).MatSpan
                            .LeftMargin = gRackClasses(RackClassPos).Outer_Margin(DbRackClass.pos.Left, True)
                            .RightMargin = gRackClasses(RackClassPos).Outer_Margin(DbRackClass.pos.Right, True)
                            .LeftOverlap = gRackClasses(RackClassPos).Outer_Overlap(DbRackClass.pos.Left)
                            .RightOverlap = gRackClasses(RackClassPos).Outer_Overlap(DbRackClass.pos.Right)
                            If gRackClasses(RackClassPos).ObjHeight_Min = 0 Then
                                .MinObjHeight = gRackClasses(RackClassPos).Height
                            Else
                                .MinObjHeight = gRackClasses(RackClassPos).ObjHeight_Min
                            End If
                            If gRackClasses(RackClassPos).ObjHeight_Max = 0 Then
                                .MaxObjHeight = gRackClasses(RackClassPos).Height
                            Else
                                .MaxObjHeight = gRackClasses(RackClassPos).ObjHeight_Max
                            End If

                            If gRackClasses(RackClassPos).DefaultObjVolumeRange.StartsWith("<SPERACK") Then

                                Dim theST As DbSubToolClass = UofW.SubToolClasses.GetSingle("0900")

                                .MaxObjHeight = gRackClasses(RackClassPos).Height + CDbl(theST.InstalledHeight)
                            End If
                        End With

                        pnlAvailableRack(RackPos).Tag = MyRackdata
                        MyRackdata = Nothing

                        .AuthTask = 16 'Editor_Decks
                        AddHandler .ButMouseDown, AddressOf Me.SetRestrictedMats
                        AddHandler .ButMouseUp, AddressOf Me.HideDetails
                        AddHandler .Drag_Y, AddressOf Me.DoDrag
                        AddHandler .MouseInside, AddressOf Me.GetInfo
                        AddHandler .Drag_Move_Y, AddressOf Me.DragMove
                        AddHandler .Drag_Drop_Y, AddressOf Me.DragandDrop
                        AddHandler .Drag_Move_X, AddressOf Me.ScrollRacks
                        .Name = "Avail Racks " & RackClassPos.ToString
                    End With

                    'avail label                    
                    lblAvailableRack(RackPos) = New Label
                    With lblAvailableRack(RackPos)
                        .Text = If(RackClassNameInfoDict.ContainsKey(CInt(gRackClasses(RackClassPos).ClassID)), RackClassNameInfoDict(CInt(gRackClasses(RackClassPos).ClassID)), "")
                        .Top = 0
                        .Left = 0
                        .Height = lblAvailableRack_Height
                        .Width = gRackClasses(RackClassPos).MatSpan
                        .Padding = New System.Windows.Forms.Padding(0)
                        .Margin = New System.Windows.Forms.Padding(0)
                        .Dock = DockStyle.Fill
                        .Font = eFont.Font("Arial Narrow", SysTools.sn(7), FontStyle.Regular)
                        .TextAlign = ContentAlignment.MiddleCenter
                        .ForeColor = Skin.LightWhite
                        .BackColor = Skin.DarkestGray
                        .BorderStyle = BorderStyle.None
                        .Tag = gRackClasses(RackClassPos).ClassID
                        AddHandler .MouseEnter, AddressOf Me.Label_GetInfoForClassID
                    End With

                    'favourite mark
                    pnlFavouriteRack(RackPos) = New pnl_SimplePanel
                    With pnlFavouriteRack(RackPos)
                        .Text = String.Empty
                        .BackgroundImageLayout = ImageLayout.Zoom
                        .Top = 0
                        .Left = 0
                        .Height = pnlFavouriteRack_Height
                        .Width = gRackClasses(RackClassPos).MatSpan
                        .Padding = New System.Windows.Forms.Padding(0)
                        .Margin = New System.Windows.Forms.Padding(0)
                        .Dock = DockStyle.Fill
                        .Font = eFont.Font("Arial", SysTools.sn(11), FontStyle.Bold)
                        .TextAlign = ContentAlignment.MiddleCenter
                        .ForeColor = Skin.LightWhite
                        .BackColor = Skin.DarkestGray
                        .BorderShow = False
                        'due to memory leak we are setting one object, shared by all these pnlFavouriteRack(RackPos) object
                        .BackgroundImage = favNoIconBitmap
                        .Tag = pnlAvailableRack(RackPos)    ' the pnlDraginfo associated with this favourite panel
                        AddHandler .MouseClick, AddressOf Me.ToggleFavouriteRack
                    End With
                    list_FavouriteMarks.Add(pnlFavouriteRack(RackPos))

                    'spacing between favourite mark and rack below
                    pnlFavouriteRack_Padding(RackPos) = New pnl_SimplePanel
                    With pnlFavouriteRack_Padding(RackPos)
                        .Text = String.Empty
                        .Top = 0
                        .Left = 0
                        .Height = pnlFavouriteRack_Padding_Height
                        .Width = gRackClasses(RackClassPos).MatSpan
                        .Padding = New System.Windows.Forms.Padding(0)
                        .Margin = New System.Windows.Forms.Padding(0)
                        .Dock = DockStyle.Fill
                        .Font = eFont.Font("Arial", SysTools.sn(11), FontStyle.Bold)
                        .TextAlign = ContentAlignment.MiddleCenter
                        .ForeColor = Skin.LightWhite
                        .BackColor = Skin.DarkestGray
                        .BorderShow = False
                        .Tag = pnlAvailableRack(RackPos)
                    End With

                    ' DeckPos is the running mat offset in class order; AddRackToDisplay later
                    ' overwrites Deck_pos with the column actually used after filtering.
                    DeckPos = DeckPos + gRackClasses(RackClassPos).MatSpan

                    If Write_To_Console Then
                        Console.WriteLine(gRackClasses(RackClassPos).ClassID)
                    End If

                Catch ex As Exception
                End Try

                RackPos = RackPos + 1

            Next

            ' restore the saved fav racks from the db
            For Each o As pnl_SimplePanel In list_FavouriteMarks
                ' they are pnl_simplepane
                If Not IsNothing(o.Tag) Then
                    Dim rackpanel As pnl_DragPanel = CType(o.Tag, pnl_DragPanel)
                    If Not IsNothing(rackpanel.Tag) Then
                        Dim RackData As Rack_Info.Rack_Data = CType(rackpanel.Tag, Rack_Info.Rack_Data)
                        Dim favIdx As Integer = pnl_DeckFilterPanel.favouritesIndex
                        Dim alreadyMarked As Boolean = favIdx >= 0 AndAlso favIdx < pnl_DeckFilterPanel.list_DeckFilters.Count - 1 AndAlso _
                            pnl_DeckFilterPanel.list_DeckFilters(favIdx).filterData(RackData.Index)(0) >= 1
                        If alreadyMarked Then
                            pnl_DeckFilterPanel.list_DeckFilters(favIdx).filterData(RackData.Index)(0) = 0
                        End If
                        If alreadyMarked OrElse savedFavRacks.ContainsKey(RackData.ClassID) Then
                            ' Toggling flips the mark, so a flag still set from an earlier load
                            ' is cleared first and the toggle sets it again with its mark shown.
                            ToggleFavouriteRack(o, EventArgs.Empty)
                        End If
                    End If
                End If
            Next

            ' Saved favourites are restored through ToggleFavouriteRack, which enables Accept
            ' Changes, so the button is disabled only after that loop. Moving this line earlier
            ' would mark every load as an unsaved change.
            but_Menu(0).Enabled = False ' revert accept change button back to normal
            DisplayAvailableRacks()
            ResetInfoBar()

            ' This counts controls, four per shown rack, not mats; ResetInfoBar compares it with
            ' 22.
            noOfmats = Deck_Avail.Controls.Count

        Catch ex As Exception
        End Try

    End Sub

    Private Sub DisposeAvailableControls()
        If pnlAvailableRack IsNot Nothing Then
            For Each p As pnl_DragPanel In pnlAvailableRack
                If p IsNot Nothing Then
                    If p.BackgroundImage IsNot Nothing Then p.BackgroundImage.Dispose()
                    p.Dispose()
                End If
            Next
        End If
        If lblAvailableRack IsNot Nothing Then
            For Each l As Label In lblAvailableRack
                If l IsNot Nothing Then l.Dispose()
            Next
        End If
        If pnlFavouriteRack IsNot Nothing Then
            For Each f As pnl_SimplePanel In pnlFavouriteRack
                If f IsNot Nothing Then
                    If f.BackgroundImage IsNot Nothing AndAlso f.BackgroundImage IsNot favNoIconBitmap Then f.BackgroundImage.Dispose()
                    f.Dispose()
                End If
            Next
        End If
        If pnlFavouriteRack_Padding IsNot Nothing Then
            For Each pd As pnl_SimplePanel In pnlFavouriteRack_Padding
                If pd IsNot Nothing Then pd.Dispose()
            Next
        End If
    End Sub

    Private Sub ScrollpanelText(ByVal text As String)
        Dim size As Integer = SysTools.FontSize_ToFit_Auto(scrollpanel, text, SysTools.sn(7), SysTools.sn(11), False)
        scrollpanel.Font = eFont.Font("Arial Narrow", size, FontStyle.Bold)
        scrollpanel.Text = text
    End Sub

    Private Function SetAccAreaUsed() As Boolean
        For Each Acc As DbAccessory In UofW.Accessories.GetAll
            ' Any accessory at positions 16 to 20 counts.
            If Acc.Position > 15 And Acc.Position < 21 Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' True only when an accessory sits at positions 16 to 20 and the rack has a left overlap.
    ''' </summary>
    Public Function IsAccessoryInterferenceForRack(rackData As Rack_Info.Rack_Data) As Boolean
        Dim maxmat As Integer = 0
        Dim MyRackData As New Rack_Info.Rack_Data
        Dim UseAcc As Boolean = SetAccAreaUsed()
        maxmat = MyRackData.Mat_Span - 1

        MyRackData = rackData
        If UseAcc Then
            If MyRackData.LeftOverlap > 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Works out, for every start mat 0 to 15, whether the pressed rack may start there, then
    ''' repaints the deck.
    ''' </summary>
    Private Sub SetRestrictedMats(sender As pnl_DragPanel, e As System.Windows.Forms.MouseEventArgs)
        Dim maxmat As Integer = 0
        Dim MyRackData As New Rack_Info.Rack_Data
        MyRackData = sender.Tag
        Dim pnl As New pnl_DragPanel
        Dim RackData2 As New Rack_Info.Rack_Data
        Dim RackData1 As New Rack_Info.Rack_Data

        RackData1 = sender.Tag

        ScrollpanelText(String.Format("{0} ({1})",
                                      UofW.RackClasses.GetSingle(RackData1.ClassID).Name,
                                      UofW.RackClasses.GetSingle(RackData1.ClassID).Description))

        Dim UseAcc As Boolean = SetAccAreaUsed()

        ResetMatRestrictions()
        Dim Restrict_LeftSide As Boolean = False

        Dim ctrl As Control
        Dim PossibleSlot_Used As Boolean = False
        Dim Possible_spaceUsed As Boolean = False
        Dim LeftOverlapUsed As Boolean = False

        Dim lastMat As Integer = -1
        Dim LeftRackPos As Integer = 0

        maxmat = MyRackData.Mat_Span - 1
        For RackPos As Integer = 0 To 15
            'see if rack has space or could go over mats already used by other racks
            PossibleSlot_Used = False
            Possible_spaceUsed = False
            LeftOverlapUsed = False
            lastMat = RackPos
            ' maxmat is span minus one. A span-3 rack has maxmat 2, so start 13 fits (ending on
            ' 15) but start 14 gets NoSpace.
            If RackPos + maxmat <= 15 Then
                lastMat = RackPos + maxmat
                For i As Integer = RackPos To lastMat
                    ctrl = Deck.GetControlFromPosition(i, 0)
                    ' Interference already set on this start mat by an earlier iteration's
                    ' right-neighbour check is not downgraded to NoSpace.
                    If Not restrictedMats(RackPos) = Restriction.Interference Then
                        ' In AvailableRacks mode any control in a column blocks it; in
                        ' SelectedRacks mode only visible ones do, since DoDrag hides the rack
                        ' being moved.
                        If MoveMode = eMoveMode.AvailableRacks Then
                            If Not ctrl Is Nothing Then
                                restrictedMats(RackPos) = Restriction.NoSpace
                                PossibleSlot_Used = True
                            End If
                        ElseIf MoveMode = eMoveMode.SelectedRacks Then
                            If Not ctrl Is Nothing Then
                                If CType(ctrl, pnl_DragPanel).Visible Then
                                    restrictedMats(RackPos) = Restriction.NoSpace
                                    PossibleSlot_Used = True
                                    Console.WriteLine(i.ToString)
                                Else
                                    Console.WriteLine(" ")
                                End If
                            End If
                        End If
                    End If
                Next
            Else
                restrictedMats(RackPos) = Restriction.NoSpace
            End If


            LeftRackPos = RackPos - 1
            ' With the accessory area in use, a rack with any left overlap may not start on mat 0.
            If RackPos = 0 And UseAcc Then
                If restrictedMats(RackPos) = Restriction.None Then
                    If MyRackData.LeftOverlap > 0 Then
                        restrictedMats(RackPos) = Restriction.Interference
                    End If
                End If
            End If

            ' are either mats clear of any possible overlap
            If LeftRackPos > -1 Then
                ' Left neighbour check: Interference when this rack's left overlap exceeds the
                ' neighbour's right margin while the neighbour's shortest objects are taller than
                ' this rack's tallest, or the mirror case with the roles swapped.
                If restrictedMats(RackPos) = Restriction.None Then
                    pnl = Deck.GetControlFromPosition(LeftRackPos, 0)
                    If Not IsNothing(pnl) AndAlso pnl IsNot sender AndAlso pnl.Visible Then
                        RackData2 = pnl.Tag
                        If MyRackData.LeftOverlap > RackData2.RightMargin And RackData2.MinObjHeight > MyRackData.MaxObjHeight Then
                            restrictedMats(RackPos) = Restriction.Interference
                        End If
                        If RackData2.RightOverlap > MyRackData.LeftMargin And MyRackData.MinObjHeight > RackData2.MaxObjHeight Then
                            restrictedMats(RackPos) = Restriction.Interference
                        End If
                    End If
                End If
            End If
            ' The right neighbour check mirrors the left one, but its result is stored on the
            ' rack's last mat, RackPos + maxmat, not on the start mat. Example: span 2 at start 5
            ' checks mat 7 and may mark mat 6.
            LeftRackPos = RackPos + maxmat + 1
            If LeftRackPos < 16 Then
                If restrictedMats(RackPos + maxmat) = Restriction.None Then
                    pnl = Deck.GetControlFromPosition(LeftRackPos, 0)
                    If Not IsNothing(pnl) AndAlso pnl IsNot sender AndAlso pnl.Visible Then
                        RackData2 = pnl.Tag
                        If MyRackData.RightOverlap > RackData2.LeftMargin And RackData2.MinObjHeight > MyRackData.MaxObjHeight Then
                            restrictedMats(RackPos + maxmat) = Restriction.Interference
                        End If
                        If RackData2.LeftOverlap > MyRackData.RightMargin And MyRackData.MinObjHeight > RackData2.MaxObjHeight Then
                            restrictedMats(RackPos + maxmat) = Restriction.Interference
                        End If

                    End If
                End If
            End If
            ' Stirrer racks may not start on mat 0 or on mats 10 to 15 (labelled 1 and 11 to 16).
            ' None or NoSpace there is raised to Interference, so those mats are also painted red.
            If UofW.RackClasses.GetSingle(RackData1.ClassID).IsType("STIRRER", -1, Nothing, -1, True) Then
                If restrictedMats(RackPos) = Restriction.None Or restrictedMats(RackPos) = Restriction.NoSpace Then
                    If RackPos = 0 Or RackPos >= 10 Then
                        restrictedMats(RackPos) = Restriction.Interference
                    End If
                End If
            End If

        Next

        Deck.Refresh()
    End Sub

    Private Sub ResetMatRestrictions()
        For Mats As Integer = 0 To 15
            restrictedMats(Mats) = Restriction.None
        Next
    End Sub

    Private Sub LockClicked(sender As pnl_DragPanel, e As System.Windows.Forms.MouseEventArgs)
        RackIDIndex = CType(sender.Tag, Rack_Info.Rack_Data).Index
        ScrollpanelText(UofW.RackClasses.GetSingle(CType(sender.Tag, Rack_Info.Rack_Data).ClassID).Description)
    End Sub

    Private Sub LockClickedUp(sender As pnl_DragPanel, e As System.Windows.Forms.MouseEventArgs)
        ScrollpanelText("")
    End Sub

    ''' <summary>
    ''' Mouse up clears the restriction colours and the info bar.
    ''' </summary>
    Private Sub HideDetails(sender As pnl_DragPanel, e As System.Windows.Forms.MouseEventArgs)
        ResetMatRestrictions()
        Deck.Refresh()
        ResetInfoBar()
    End Sub

    Private Sub GetInfo(sender As pnl_DragPanel, e As System.Windows.Forms.MouseEventArgs)
        Dim RackData As New Rack_Info.Rack_Data

        RackData = sender.Tag

        Dim newText As String = UofW.RackClasses.GetSingle(RackData.ClassID).Name & " (" & _
                                UofW.RackClasses.GetSingle(RackData.ClassID).Description & ")"
        ' The text is refitted only when it changes.
        If newText <> prevScrollText Then
            ScrollpanelText(newText)
            prevScrollText = newText
        End If
    End Sub

    Private Sub Label_GetInfoForClassID(ByVal sender As Label, ByVal e As System.EventArgs)
        Dim rackClassID As String = String.Empty
        If Not IsNothing(sender.Tag) Then
            rackClassID = sender.Tag
        End If
        Dim newText As String = UofW.RackClasses.GetSingle(rackClassID).Name & " (" & UofW.RackClasses.GetSingle(rackClassID).Description & ")"
        If newText <> prevScrollText Then
            ScrollpanelText(newText)
            prevScrollText = newText
        End If
    End Sub

    ''' <summary>
    ''' Starts a drag: shows frmDrag over the pressed rack with its image and Rack_Data, and sets
    ''' MoveMode and RackIDIndex for DragMove and DragandDrop. Panels outside Deck and Deck_Avail
    ''' are ignored.
    ''' </summary>
    Private Sub DoDrag(sender As pnl_DragPanel, e As System.Windows.Forms.MouseEventArgs)
        Dim RackAreaFrame As pnl_SimplePanel
        Dim RackAreaBackpanel As pnl_SimplePanel
        Dim TableDeck As TableLayoutPanel
        Dim objTubeHolder As pnl_DragPanel

        Dim MyRackData As New Rack_Info.Rack_Data
        MyRackData = sender.Tag


        If sender.Parent Is Deck Then
            RackAreaFrame = Deckframe
            RackAreaBackpanel = backpanel
            TableDeck = Deck
            objTubeHolder = sender
            RackBackImage = sender.BackgroundImage
            ' Hiding the source panel lets SetRestrictedMats, in SelectedRacks mode, skip it, so
            ' the rack's own mats count as free while it is moved.
            objTubeHolder.Hide()
            MoveMode = eMoveMode.SelectedRacks
            ' RackIDIndex is a deck mat here but a gRackClasses position in the branch below;
            ' DragandDrop reads it with the meaning MoveMode gives it.
            RackIDIndex = MyRackData.Deck_pos

            'FOR WFCLUSTERVIEW()
            clusterIndex = CInt(sender(0))
            clusterSpan = CInt(sender(1))
            ScrollpanelText(UofW.RackClasses.GetSingle(MyRackData.ClassID).Name & " (" & UofW.RackClasses.GetSingle(MyRackData.ClassID).Description & ")")
            TheSelectedRack = sender
            SetRestrictedMats(sender, e)

        ElseIf sender.Parent Is Deck_Avail Then
            RackAreaFrame = DeckFrame_Avail
            RackAreaBackpanel = Backpanel_Avail
            TableDeck = Deck_Avail
            objTubeHolder = sender

            RackIDIndex = MyRackData.Index
            ' Index is the class position set in LoadAvailableRacks, which is why it can index
            ' gRackClasses directly.
            Dim imgPath As String = Images.Rack_Image(gRackClasses(RackIDIndex), Images.Rack_View.Top)
            Using srcImage As Image = System.Drawing.Image.FromFile(imgPath)
                RackBackImage = Images.SetBitmap(srcImage, rackColorTransparent)
            End Using
            MoveMode = eMoveMode.AvailableRacks
            ScrollpanelText(UofW.RackClasses.GetSingle(MyRackData.ClassID).Name & " (" & UofW.RackClasses.GetSingle(MyRackData.ClassID).Description & ")")

        Else
            Exit Sub
        End If

        Dim dX As Single

        ' Each deck column adds one pixel for its single cell border. With MATWidth 40, a rack at
        ' Deck_pos 3 starts 123 pixels in, and a span of 2 gives a box 82 wide.
        dX = MyRackData.Deck_pos * MATWidth + MyRackData.Deck_pos
        Dim dW As Single
        dW = MyRackData.Mat_Span * MATWidth + 2
        frmDrag.Show()
        frmDrag.BringToFront()
        frmMATPos.Show()

        With frmDrag
            .Top = Me.Top + RackAreaFrame.Top + RackAreaBackpanel.Top + TableDeck.Top
            .Left = Me.Left + RackAreaFrame.Left + RackAreaBackpanel.Left + TableDeck.Left + dX
            .Width = dW
            .Height = Deck.Height
            .dragBox.Top = 0
            .dragBox.Left = 0

            .dragBox.Width = .Width
            .dragBox.Height = .Height

            .dragBox.Tag = MyRackData

            .dragBox.BackgroundImageLayout = ImageLayout.Stretch
            .dragBox.BackgroundImage = RackBackImage

            .dragBox.BringToFront()
            .dragBox.Visible = True
            DragX = .Left
            DragY = .Top


        End With
        frmDrag.Visible = True
        frmDrag.BringToFront()
        frmMATPos.Visible = True

        MyRackData = Nothing
    End Sub

    ''' <summary>
    ''' Follows the pointer and finds the deck mat under the drag box. A start is valid only when
    ''' the rack fits and no mat it would cover is blocked in restrictedMats.
    ''' </summary>
    Private Sub DragMove(sender As pnl_DragPanel, XVal As Integer, YVal As Integer)

        'CLEAN UP DRAG MOVE
        Dim clashPoint As Boolean = False
        Dim RackData As New Rack_Info.Rack_Data
        RackData = sender.Tag

        With frmDrag
            .Left = DragX + XVal
            .Top = DragY + YVal

            Dim position As Drawing.Point ' sender.tag.dragdata
            position = New Drawing.Point()
            position.X = .Left - dLeft
            position.Y = .Top - dTop

            Dim dragToPos As Drawing.Point
            dragToPos = New Drawing.Point()
            dragToPos.X = .Left - dLeft + 10
            dragToPos.Y = .Top - dTop

            Dim RNum As Integer = 0

            Dim Cmn_Clash As Boolean

            Dim rowY As Integer = 0

            Dim bounds As Drawing.Rectangle
            bounds = New Drawing.Rectangle()

            For Each r As Integer In Deck.GetRowHeights()
                Dim mat As Integer = 0
                Dim colX As Integer = 0
                For Each w As Integer In Deck.GetColumnWidths()

                    ' The hit point sits half a column right of the box's left edge, so the rack
                    ' snaps to the nearest column start. With 50-pixel columns, a box 120 pixels
                    ' in probes 145 and lands on mat index 2.
                    position.X = .Left - dLeft + w / 2
                    dragToPos.X = position.X
                    ' The second probe is at the box's lower edge, so a box held partly above the
                    ' deck still finds a column.
                    dragToPos.Y = position.Y + r

                    Cmn_Clash = False
                    bounds.X = colX
                    bounds.Y = rowY
                    bounds.Width = w
                    bounds.Height = r

                    If bounds.Contains(position) Or bounds.Contains(dragToPos) Then

                        clashPoint = True

                        ' The rack must end on mat 15 or earlier; a span of 3 starting at mat 14
                        ' would reach 16 and clashes.
                        If mat + RackData.Mat_Span - 1 > 15 Then
                            Cmn_Clash = True
                        Else
                            For m As Integer = 0 To RackData.Mat_Span - 1

                                ' restrictedMats is indexed by start mat. The first mat must be
                                ' None, but later mats only block on Interference, because NoSpace
                                ' there only says no rack can start on that mat, not that the mat
                                ' is covered. Interference written to a rack's last mat by the
                                ' neighbour checks in SetRestrictedMats is what stops another rack
                                ' from spanning that mat.
                                If m = 0 Then
                                    If MoveMode = eMoveMode.AvailableRacks Then
                                        If Not restrictedMats(mat + m) = Restriction.None Then
                                            Cmn_Clash = True
                                            Exit For
                                        End If
                                    ElseIf MoveMode = eMoveMode.SelectedRacks Then
                                        If Not restrictedMats(mat + m) = Restriction.None Then
                                            Cmn_Clash = True
                                            Exit For
                                        End If
                                    End If
                                Else
                                    If MoveMode = eMoveMode.AvailableRacks Then
                                        If restrictedMats(mat + m) = Restriction.Interference Then
                                            Cmn_Clash = True
                                            Exit For
                                        End If
                                    ElseIf MoveMode = eMoveMode.SelectedRacks Then
                                        If restrictedMats(mat + m) = Restriction.Interference Then
                                            Cmn_Clash = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        If Not Cmn_Clash Then

                            startMat = mat
                            endMat = startMat + RackData.Mat_Span - 1
                            ' The target outline moves only when the start mat changes, so
                            ' frmMATPos is not repositioned on every mouse move. CanLoad True is
                            ' what lets DragandDrop place the rack.
                            If startMat <> Prevstartcol Then
                                With frmMATPos
                                    .Top = Me.Top + Deckframe.Top + backpanel.Top + Deck.Top + bounds.Y
                                    .Left = Me.Left + Deckframe.Left + backpanel.Left + Deck.Left + bounds.X
                                    .Height = bounds.Height
                                    .Width = bounds.Width * RackData.Mat_Span
                                    .deckBox.Visible = True
                                    Prevstartcol = startMat
                                    Prevendcol = endMat
                                    CanLoad = True
                                    .Visible = True
                                End With
                            End If
                        Else
                            frmMATPos.deckBox.Visible = False
                            Prevstartcol = -1
                            Prevendcol = -1
                            CanLoad = False
                        End If
                    End If

                    ' Only the first column hit is used; the outer exit also ends the row loop,
                    ' which has a single row.
                    If clashPoint Then
                        Exit For
                    End If

                    colX = colX + w
                    mat = mat + 1
                Next
                If clashPoint Then
                    Exit For
                End If

                rowY = rowY + r
                RNum = RNum + 1
            Next

        End With

        RackData = Nothing

        If clashPoint = False Then
            frmMATPos.deckBox.Visible = False
            Prevstartcol = -1
            Prevendcol = -1
            CanLoad = False
        End If

        Me.Update()
    End Sub

    ''' <summary>
    ''' Ends a drag: moves or adds the rack at startMat when CanLoad is set, and always enables
    ''' Accept Changes, even when nothing moved.
    ''' </summary>
    Private Sub DragandDrop(sender As pnl_DragPanel, e As System.Windows.Forms.MouseEventArgs)
        frmDrag.dragBox.Visible = False
        frmDrag.Hide()
        frmMATPos.deckBox.Visible = False
        frmMATPos.Hide()
        Dim MyRackData As New Rack_Info.Rack_Data

        Dim dragRackData As New Rack_Info.Rack_Data
        ' The clones keep the new deck panel's Rack_Data separate from both the source panel and
        ' the drag box.
        MyRackData = CType(sender.Tag, Rack_Info.Rack_Data).Clone
        dragRackData = CType(frmDrag.dragBox.Tag, Rack_Info.Rack_Data).Clone

        If MoveMode = eMoveMode.SelectedRacks Then
            Dim Span As Integer
            Span = MyRackData.Mat_Span
            ' The source panel is removed first. When the new start mat equals the old one,
            ' pnlInstalledRack(startMat) is the same panel and is added again below. RackIDIndex
            ' holds the old Deck_pos set by DoDrag, and clearing the Tags marks those mats empty
            ' for Update_Racks and CreateRackList.
            Deck.Controls.Remove(pnlInstalledRack(MyRackData.Deck_pos))
            pnlInstalledRack(RackIDIndex).Tag = Nothing
            For i As Integer = RackIDIndex + 1 To RackIDIndex + Span - 1
                pnlInstalledRack(i).Tag = Nothing
            Next

        End If


        ' When CanLoad is False, a deck rack removed above is not put back, so dropping it where
        ' no target was highlighted takes it off the deck. A rack dragged from the available list
        ' changes nothing in that case.
        If CanLoad Then
            'GET REFERENCE MAT
            If IsNothing(pnlInstalledRack(startMat)) Then
                pnlInstalledRack(startMat) = New pnl_DragPanel
                With pnlInstalledRack(startMat)
                    Set_Transparent(pnlInstalledRack(startMat))
                    .Dock = DockStyle.Fill
                    .AuthTask = 16 'Editor_Decks
                    AddHandler .ButMouseDown, AddressOf SetRestrictedMats
                    AddHandler .ButMouseUp, AddressOf HideDetails
                    AddHandler .Drag, AddressOf DoDrag
                    AddHandler .Drag_Move, AddressOf DragMove
                    AddHandler .Drag_Drop, AddressOf DragandDrop
                    .Name = "SetRack " & startMat.ToString
                End With
            End If

            pnlInstalledRack(startMat).BackgroundImageLayout = ImageLayout.Stretch
            Deck.Controls.Add(pnlInstalledRack(startMat), startMat, 0)
            Deck.SetColumnSpan(pnlInstalledRack(startMat), endMat - startMat + 1)
            Dim NewRackData As Rack_Info.Rack_Data = dragRackData

            With NewRackData
                .ClassID = dragRackData.ClassID
                .Index = dragRackData.Index
                .Deck_pos = startMat
            End With

            pnlInstalledRack(startMat).Tag = NewRackData
            NewRackData = Nothing

            If MoveMode = eMoveMode.SelectedRacks Then
                ' A moved rack keeps the image taken from its old panel in DoDrag.
                pnlInstalledRack(startMat).BackgroundImage = RackBackImage
            Else
                ' RackIDIndex is the class position here, and the image is read from file rather
                ' than from imageCache.
                Dim imgPath As String = Images.Rack_Image(gRackClasses(RackIDIndex), Images.Rack_View.Top)
                Using srcImage As Image = System.Drawing.Image.FromFile(imgPath)
                    pnlInstalledRack(startMat).BackgroundImage = Images.SetBitmap(srcImage, rackColorTransparent)
                End Using
            End If

            pnlInstalledRack(startMat).Visible = True
            RackIDIndex = -1
        End If

        MyRackData = Nothing
        dragRackData = Nothing
        DragX = 0
        DragY = 0
        Prevstartcol = -1
        Prevendcol = -1
        CanLoad = False
        ResetInfoBar()
        but_Menu(0).Enabled = True ' to signify change and save this

    End Sub

    Private Sub update_pageMenu()
    End Sub


    ''' <summary>
    ''' Builds the deck, mat numbers, available strip, info bar, filter panel and note. The sizes
    ''' and dLeft/dTop set here are used by the drag code.
    ''' </summary>
    Private Sub DrawDeck()
        'Build the deck by adding TableLayoutPanels and disabling the default cell lines
        MATWidth = Heightfactor * 34
        Deckframe = New pnl_SimplePanel
        Dim ColWidth As Integer = MATWidth * 16

        Dim leftmarg As Integer = CInt(640 * horizontalScaling)

        With Deckframe
            .Parent = MyPageBase
            Set_SimplePanel_New(Deckframe)
            .ColorFillSolid = Color.Black
            .BorderShow = True
            .Corners.UpperLeft = SysTools.sn(5)
            .Corners.UpperRight = SysTools.sn(5)
            .Corners.LowerLeft = SysTools.sn(30)
            .Corners.LowerRight = SysTools.sn(36)
            .BorderWidth = SysTools.sn(5)
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.WhiteSmoke}, New Single() {0.0!, 1.0!})
            .TextAlign = ContentAlignment.BottomCenter
            .Font = eFont.Font("Calibri", 14, FontStyle.Bold)
            .TextMargin = New Padding(0, 0, 0, 10)
            .Visible = False
            .Name = "1"

            ' Only 16:9 and 3:2 set the frame's location and size; other values leave them at
            ' their defaults.
            Select Case AspectRatio
                Case "16:9"
                    .Location = New Point(leftmarg + CInt(28 * horizontalScaling), SysTools.sn(120))
                    .Width = (Me.Width * 0.86!) * horizontalScaling
                    ' 16:9 page heights outside the listed bands, such as 901 to 950 or above
                    ' 1050, keep the 0.365 default.
                    .Height = frmPageHeight * 0.365

                    Select Case frmPageHeight
                        Case 1001 To 1050
                            .Height = frmPageHeight * 0.35
                        Case 951 To 1000
                            .Height = frmPageHeight * 0.327
                        Case 851 To 900
                            .Height = frmPageHeight * 0.356
                        Case 791 To 850
                            .Height = frmPageHeight * 0.345
                        Case 751 To 790
                            If frmPageWidth >= 1200 Then
                                .Height = frmPageHeight * 0.357
                            Else
                                .Height = frmPageHeight * 0.322
                            End If
                        Case 1 To 750
                            .Height = frmPageHeight * 0.34
                    End Select
                Case "3:2"
                    .Location = New Point(leftmarg + CInt(28 * horizontalScaling), PageTop)
                    .Width = CInt(Me.Width * horizontalScaling)
                    .Height = CInt((frmPageHeight - PageTop) * 0.46)
            End Select

        End With

        backpanel = New pnl_SimplePanel
        With backpanel
            .Parent = Deckframe
            .Location = New Point(SysTools.sn(6), SysTools.sn(6))
            .Height = Deckframe.Height - .Top * 2 - SysTools.sn(14)
            ' The mat area is kept at 8:3, and MATWidth replaces the earlier Heightfactor value. A
            ' backpanel 300 high is 800 wide, so each of the 16 mats is 50.
            .Width = CInt(.Height * 2.666666)
            MATWidth = CInt(.Width / 16)

            .ColorFillSolid = Color.FromArgb(40, 40, 40)
            .BorderShow = True
            .Corners.All = SysTools.sn(2)
            .TextAlign = ContentAlignment.MiddleCenter
            .Font = eFont.Font("Calibri", SysTools.sn(16), FontStyle.Bold)
            .BringToFront()
            .Name = "2"
        End With

        Deck = New TableLayoutPanel
        With Deck
            .Parent = backpanel
            .Dock = DockStyle.Fill
            .RowCount = 1
            .ColumnCount = 16
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single
            For i As Integer = 0 To 15
                .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, MATWidth))
            Next
            .BackColor = Color.FromArgb(40, 40, 40)
            .BringToFront()
            .Visible = True
            AddHandler .CellPaint, AddressOf CellPainter

        End With
        Dim Width As Single
        For Each w As Integer In Deck.GetColumnWidths()
            Width = Width + w
        Next

        Deck.Width = Width
        backpanel.Width = Width + 2
        ' After the width is reset to the column total plus 2, the height goes back to 3/8 of it
        ' to keep the 8:3 shape.
        backpanel.Height = backpanel.Width * 0.375

        Deckframe.Height = backpanel.Top + backpanel.Height + backpanel.Top + SysTools.sn(14)
        Deckframe.Width = backpanel.Width + SysTools.sn(60)
        Deckframe.Left = frmPageLeft + leftmarg + SysTools.sn(10)
        ' Centres the deck in the frame.
        backpanel.Left = Deckframe.Width / 2 - Deck.Width / 2

        ' dLeft and dTop are the deck origin that DragMove subtracts from the drag box position.
        dLeft = frmPageLeft + Deckframe.Left + backpanel.Left + Deck.Left
        dTop = frmPageTop + Deckframe.Top + backpanel.Top + Deck.Top
        dRight = dLeft + Deck.Width
        dBottom = dTop + Deck.Height

        'position the deckmat numbers
        Dim DeckPos As New TableLayoutPanel

        With DeckPos
            .Parent = Deckframe
            .Dock = DockStyle.None
            .Left = backpanel.Left + Deck.Left
            .Top = backpanel.Top + backpanel.Height + SysTools.sn(1)
            .Width = Deck.Width
            .Height = Deckframe.Height - .Top - SysTools.sn(4)
            .RowCount = 1
            .ColumnCount = 16
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            For i As Integer = 0 To 15
                ' Each column is one pixel wider than a deck column, so the numbers stay under
                ' Deck's bordered columns.
                .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, MATWidth + 1))
            Next
            .BackColor = Color.Transparent
            .Visible = True
        End With

        For i As Integer = 0 To 15
            Pos(i) = New but_Button
            With Pos(i)
                Set_Transparent(Pos(i))
                .TextAlign = ContentAlignment.MiddleLeft
                .TextMargin = New System.Windows.Forms.Padding(SysTools.sn(1), 0, 0, 0)
                .Font = eFont.Font("Arial", SysTools.sn(8), FontStyle.Regular)
                .Text = (i + 1).ToString
                DeckPos.Controls.Add(Pos(i), i, 0)
                .Name = "3"
            End With
        Next i

        DeckFrame_Avail = New pnl_SimplePanel
        With DeckFrame_Avail
            .Parent = MyPageBase
            Set_SimplePanel_New(DeckFrame_Avail)
            .ColorFillSolid = Color.Black
            .BorderShow = True
            .Corners = New CornersProperty(5)
            .BorderWidth = SysTools.sn(2)

            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.WhiteSmoke}, New Single() {0.0!, 1.0!})
            .Location = New Point(Deckframe.Left + CInt(horizontalScaling * 2), Deckframe.Top + Deckframe.Height + SysTools.sn(15))
            ' Whole mats that fit beside the filter area; CInt rounds to nearest. With 1900
            ' available, leftmarg 640, a margin of 30 and MATWidth 50, 1230 / 50 = 24.6 gives 25
            ' mats and a frame 1250 wide.
            Dim rc As Integer = CInt((Skin.Background.FrameSize_Width - leftmarg - SysTools.sn(30)) / MATWidth)
            .Size = New Size(rc * MATWidth, Deck.Height + lblAvailableRack_Height + pnlFavouriteRack_Height + SysTools.sn(12))
            .TextAlign = ContentAlignment.BottomCenter
            .Font = eFont.Font("Calibri", SysTools.sn(16), FontStyle.Bold)
            .TextMargin = New Padding(0, 0, 0, 10)
            .Visible = True
            .Name = "4"
            AddHandler .MouseLeave, AddressOf Me.ResetInfoBar
        End With

        Backpanel_Avail = New pnl_SimplePanel
        With Backpanel_Avail
            .Parent = DeckFrame_Avail
            Backpanel_Avail.Top = backpanel.Top
            .Left = SysTools.sn(6)
            .Top = SysTools.sn(6)
            .Width = DeckFrame_Avail.Width - Backpanel_Avail.Left * 2
            .Height = DeckFrame_Avail.Height - SysTools.sn(12)
            .ColorFillSolid = Color.FromArgb(40, 40, 40)
            .BorderShow = True
            .Corners.All = SysTools.sn(2)
            .TextAlign = ContentAlignment.MiddleCenter
            .Font = eFont.Font("Calibri", SysTools.sn(16), FontStyle.Bold)
            .BringToFront()
            .Name = "5"
            .Text = "Loading available racks ...."
        End With

        Deck_Avail = New TableLayoutPanel
        With Deck_Avail
            .Parent = Backpanel_Avail
            .AutoSize = True
            ' Row 0 holds the name label, row 1 the favourite mark, row 2 the gap and row 3 the
            ' rack image; AddRackToDisplay fills the same rows.
            .RowCount = 4
            .Left = 0
            .Top = 0
            .RowStyles.Add(New RowStyle(SizeType.Absolute, lblAvailableRack_Height))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, pnlFavouriteRack_Height))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, pnlFavouriteRack_Padding_Height))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            .CellBorderStyle = TableLayoutPanelCellBorderStyle.None
            .BackColor = DeckFrame_Avail.ColorFillSolid
            .BringToFront()
            .Visible = True
        End With

        scrollpanel = New pnl_SimplePanel
        With scrollpanel
            .Parent = MyPageBase
            .Dock = DockStyle.None
            .Size = New Size(Backpanel_Avail.Width, verticalScaling * 25)
            .Margin = New Padding(0)
            .Padding = New Padding(0)
            .Top = DeckFrame_Avail.Top - .Height
            .Left = Deckframe.Left
            .TextAlign = ContentAlignment.MiddleCenter
            .ColorFillSolid = Color.Transparent
            .BorderWidth = 0
            .BorderShow = False
            .BorderFillBlend = New DaltaraControlClass(New System.Drawing.Color() {System.Drawing.Color.White, System.Drawing.Color.White},
                                                     New Single() {0.0!, 1.0!})
            .ForeColor = Skin.DarkestGray
            .Font = eFont.Font("Calibri", SysTools.sn(9), FontStyle.Bold)
            .BringToFront()
            .TextAlign = ContentAlignment.MiddleCenter
            .Text = ""
            .Visible = True
            .AuthTask = 0
            AddHandler .GestureMove, AddressOf Me.ScrollRacks
            .Name = "6"
        End With

        'Create a menu for the individual deck filters
        pnl_DeckFilterPanel = New DeckFilterPanel(CInt(28 * horizontalScaling), Deckframe.Top + CInt(4 * verticalScaling),
                                                  leftmarg - CInt(28 * horizontalScaling),
                                                  DeckFrame_Avail.Top + DeckFrame_Avail.Height - Deckframe.Top - CInt(6 * verticalScaling))

        For Each ctrl As but_SimpleButton In but_Menu
            If Not IsNothing(ctrl) Then pnl_DeckFilterPanel.list_DropDownDisables.Add(New DeckFilter.DropDownDisable(ctrl))
        Next

        pnl_DeckFilterPanel.list_DropDownDisables.Add(New DeckFilter.DropDownDisable(Deckframe))
        pnl_DeckFilterPanel.list_DropDownDisables.Add(New DeckFilter.DropDownDisable(DeckFrame_Avail))

        pnl_DeckFilterPanel.list_DropDownDisables.Add(New DeckFilter.DropDownDisable(but_back_new))
        pnl_DeckFilterPanel.list_DropDownDisables.Add(New DeckFilter.DropDownDisable(but_user_new))
        pnl_DeckFilterPanel.list_DropDownDisables.Add(New DeckFilter.DropDownDisable(BaseForm.but_user_new))
        pnl_DeckFilterPanel.list_DropDownDisables.Add(New DeckFilter.DropDownDisable(but_bat_new))
        pnl_DeckFilterPanel.list_DropDownDisables.Add(New DeckFilter.DropDownDisable(BaseForm.but_bat_new))
        pnl_DeckFilterPanel.list_DropDownDisables.Add(New DeckFilter.DropDownDisable(but_settings_new))
        pnl_DeckFilterPanel.list_DropDownDisables.Add(New DeckFilter.DropDownDisable(BaseForm.but_settings_new))


        MyPageBase.Controls.Add(pnl_DeckFilterPanel)
        pnl_DeckFilterPanel.AddFilterComponentsToForm()

        pnlMsg = New but_Button
        With pnlMsg
            .Parent = MyPageBase
            Set_Transparent(pnlMsg)
            .Font = eFont.Font("Arial Narrow", SysTools.sn(15), FontStyle.Regular)
            .Text = "Drag available racks into position on the deck"
            .Left = Deckframe.Left
            .Width = Deckframe.Width
            .Height = SysTools.sn(25)
            .TextAlign = ContentAlignment.BottomCenter
            .Top = Deckframe.Top - .Height
            .ForeColor = Skin.DarkestGray
            .BringToFront()
            .HelpIndex = "DragRacks"
        End With

        pnlNote = New pnl_SimplePanel
        With pnlNote
            .Parent = MyPageBase
            Set_SimplePanel_New(pnlNote)

            .Left = Deckframe.Left + Deckframe.Width + SysTools.sn(5)
            .Height = SysTools.sn(50)
            .Width = DeckFrame_Avail.Left + DeckFrame_Avail.Width - .Left - CInt(horizontalScaling * 2)
            ' The note is kept between 100 and 200 scaled pixels wide.
            If .Width < 100 * horizontalScaling Then
                .Width = CInt(100 * horizontalScaling)
            End If
            If .Width > 200 * horizontalScaling Then
                .Width = CInt(200 * horizontalScaling)
            End If
            .Top = Deckframe.Top + Deckframe.Height - .Height + CInt(verticalScaling * 5)
            .HL_Linepos = pnl_SimplePanel.Line_Pos.Bottom
            .HL_LineWidth = SysTools.sn(15)
            .HL_LineColor = Color.Red
            .HL_HLineGap = 0

            .BorderShow = False

            .ForeColor = Color.Black

            .TextAlign = ContentAlignment.TopCenter
            .Font = eFont.Font("Arial Narrow", SysTools.sn(9), FontStyle.Regular)
            .Text = "Used Rack" & vbCrLf & "Not Editable"
            .HelpIndex = "EditRacks"

        End With

    End Sub

    Private Sub CellPainter(sender As Object, e As System.Windows.Forms.TableLayoutCellPaintEventArgs)
        ' if needed you can add code to specifically paint targetted cells based on information from the cells
        If Not IsNothing(restrictedMats) Then
            ' Only Interference is painted; NoSpace mats keep the plain deck colour but still
            ' block a start in DragMove.
            If restrictedMats(e.Column) = Restriction.Interference Then
                e.Graphics.FillRectangle(Brushes.DarkRed, e.CellBounds)
            Else
                Using b As New SolidBrush(Color.FromArgb(40, 40, 40))
                    e.Graphics.FillRectangle(b, e.CellBounds)
                End Using
            End If
        End If
    End Sub


    ''' <summary>
    ''' Lets you scroll the available racks 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="XVal"></param>
    ''' <param name="YVal"></param>
    ''' <remarks></remarks>
    Private Sub ScrollRacks(sender As Object, XVal As Integer, YVal As Integer)
        ' Scrolling is ignored while the strip is disabled.
        If Not Deck_Avail.Enabled Then
            Exit Sub
        End If

        startscrollX = Deck_Avail.Left
        Dim newvalue As Integer
        ' Deck_Avail.Left stays between -(strip width - viewport width) and 0, and at 0 when the
        ' strip is narrower. Example: strip 2000, viewport 1200, Left -700, move -150: 850 is not
        ' below 800, so Left becomes -800.
        If startscrollX + XVal > 0 Then
            newvalue = 0
        Else
            If Math.Abs(startscrollX + XVal) < Deck_Avail.Width - Backpanel_Avail.Width Then
                newvalue = startscrollX + XVal
            Else
                newvalue = -1 * (Deck_Avail.Width - Backpanel_Avail.Width)
                If Deck_Avail.Width < Backpanel_Avail.Width Then
                    newvalue = 0
                End If
            End If
        End If
        If Not newvalue = Deck_Avail.Left Then
            Deck_Avail.Left = newvalue
        End If
        Deck_Avail.Update()
    End Sub

    Public Sub Back_Click(sender As but_IndentedRound, e As EventArgs) Implements iFormDisplay_New.Back_Click
        Dim OrigChange As Boolean = False
        Dim GroupChange As Boolean = False
        dialogMessage = ""

        If but_Menu(0).Enabled Then ' if true, means a change has been done to the deck, prompt a dialog about this

            FrmDialog.DisplayMessage("Changes have been made to the deck configuration" & vbCrLf & "Select 'OK' to save changes before exiting", _
                                 "Cancel|OK", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)

            FrmDialog.ShowDialog(Me)

            If dialogReply = DialogResult.OK Then
                dialogMessage = ""

                ' Only rack changes set CHANGED for the caller; favourites are saved without
                ' touching dialogMessage.
                OrigChange = Update_Racks()


                GroupChange = Update_Favourite_Racks()


                If OrigChange Then
                    dialogMessage = "CHANGED"
                End If
            End If

        End If
        Me.Hide()
        Me.Close()
        Me.Dispose()

    End Sub

    Private Sub iFormDisplay_New_PageMenu_Click_New(ByVal sender As but_SimpleButton, _
                                                    ByVal e As System.EventArgs) Implements iFormDisplay_New.PageMenu_Click_New

        Models.AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.MenuClicked.ToString, sender.Text)

        Select Case sender.Tag.ToString()
            ' These header actions need nothing from this page.
            Case "Current User", "Lock", "Unlock", "Log-In", "Change Password"

            Case "Accept Changes"

                Dim OrigChange As Boolean = False
                Dim GroupChange As Boolean = False
                dialogMessage = ""

                OrigChange = Update_Racks()
                GroupChange = Update_Favourite_Racks()

                If OrigChange Then
                    dialogMessage = "CHANGED"
                End If

                Me.Close()
                Me.Dispose()

            Case "Search"
                Models.AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.MenuClicked.ToString, sender.Text)

                Dim dialogHeading As String = "KEY Phrases: ['P3' List Racks with Plate Size of 3]                     "
                KB_Alpha.Display(Me, Nothing, False, dialogHeading & "Search For: ", "", KB_Enter.AlphaEntry, "Enter", New Size(), 100, False, False, ScrollBars.None, 14, 3)
                KB_Alpha.ShowDialog(Me)
                BringHideHeaderFormToFrontIfLocked() ' speically when keyboard "minimise", need to call 
                If SoftwareLocked(True) Then
                    Exit Sub
                End If
                ' An empty reply leaves the list as it is; otherwise the text becomes the filter
                ' for a full rebuild.
                If dialogMessage <> "" Then
                    Dim classID As String = dialogMessage ' userinput message from alpha_kb textbox, but is class id here
                    ReloadHorizontalRackList(dialogMessage)
                End If
            Case "Clear Search"
                ReloadHorizontalRackList("")
        End Select

    End Sub

    ''' <summary>
    ''' Writes favourite marks to the database: unmarked racks that were saved are deleted, and
    ''' newly marked ones are added.
    ''' </summary>
    Private Function Update_Favourite_Racks() As Boolean

        ' the next time logon, restore the previously selected favourite racks

        Dim filterData As List(Of List(Of Integer))
        filterData = CType(pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).filterData, List(Of List(Of Integer)))

        ' setting the fav rack, see if need to set any changes in class
        For Each o As pnl_SimplePanel In list_FavouriteMarks
            ' they are pnl_simplepane
            If Not IsNothing(o.Tag) Then
                Dim rackpanel As pnl_DragPanel = CType(o.Tag, pnl_DragPanel)
                If Not IsNothing(rackpanel.Tag) Then
                    Dim RackData As Rack_Info.Rack_Data = CType(rackpanel.Tag, Rack_Info.Rack_Data)
                    ' filterData is indexed by the rack's class position; element 0 is 1 for a
                    ' favourite and 0 otherwise.
                    If filterData(RackData.Index)(0) = 0 Then
                        ' not checked
                        If savedFavRacks.ContainsKey(RackData.ClassID) Then ' delete this saved rack
                            UofW.FavRackClasses.Delete(UofW.FavRackClasses.GetSingle(RackData.ClassID))
                        End If
                    Else
                        ' checked
                        If savedFavRacks.ContainsKey(RackData.ClassID) Then
                            ' already in db, just next iteration 
                            Continue For
                        Else
                            ' New favourites are stored with an empty username.
                            UofW.FavRackClasses.Add(DbFavRackClass.Create(RackData.ClassID, String.Empty))
                        End If
                    End If
                End If
            End If
        Next
        ' One SaveChanges commits all deletions and additions. The comparison above is against
        ' savedFavRacks as read in Loadform.
        UofW.FavRackClasses.SaveChanges()
    End Function

    ''' <summary>
    ''' Writes the edited layout into gWFRacks and returns True when any mat changed. Only a rack's
    ''' start mat carries Rack_Data, so mats covered by a span are written as empty (ClassID 0000).
    ''' </summary>
    Private Function Update_Racks() As Boolean

        Dim RackDesc(16) As String
        Dim RackClass As String = ""
        Dim NewRackClass As String = ""
        Dim Reaction As Boolean = False
        Dim MyRackData As New Rack_Info.Rack_Data
        Try
            For RackID As Integer = 0 To 15
                If Not IsNothing(pnlInstalledRack(RackID).Tag) Then
                    MyRackData = CType(pnlInstalledRack(RackID).Tag, Rack_Info.Rack_Data)
                    RackClass = MyRackData.ClassID
                    Dim WFRack As DbRack = gWFRacks(RackID)
                    With WFRack
                        If Not .ClassID = RackClass Then ' this make sure the database update is from the actual thing
                            'there is anchange, so prepare deckgroup, and commands update
                            Dim OldClassDesc As String = ""
                            Dim NewClassDesc As String = ""
                            If Not gWFRacks(RackID).ClassID = "0000" Then
                                OldClassDesc = gWFRacks(RackID).RackClass.Name
                            Else
                                OldClassDesc = "Empty Rack"
                            End If
                            If Not RackClass = "0000" Then
                                NewClassDesc = UofW.RackClasses.GetSingle(RackClass).Name
                            Else
                                NewClassDesc = "Rack Removed"
                            End If
                            ' Audit entries number mats from 1, matching the labels under the
                            ' deck.
                            AuditTrailsModel.ReportAction("Edit Record", "Workflow", EnumAuditEventLabel.RackReplaced.ToString, NewClassDesc, RackID + 1)

                            .Position = RackID
                            .ClassID = RackClass
                            .IsInstalled = True
                            .IsUsedByWorkflow = False
                            .ObjHeight = -1 ' no default class object height set because no default tube set, so set to -1 to set this later
                            ' WFRack.RackClass is read on the next two lines, so they stay after
                            ' SetRackClass.
                            Scanner.SetRackClass(RackClass, WFRack)
                            WFRack.MaxTubeVolume = WFRack.RackClass.MinVolume
                            WFRack.DefaultObjectHeight = WFRack.RackClass.ObjHeight_Min


                            Reaction = True
                        End If

                    End With
                Else
                    If Not gWFRacks(RackID).ClassID = "0000" Then
                        AuditTrailsModel.ReportAction("Edit Record", "Workflow", EnumAuditEventLabel.RackRemoved.ToString, gWFRacks(RackID).RackClass.Name, RackID + 1)

                        ' A removed rack gets Position -1, the empty ClassID 0000 and no rack
                        ' class.
                        gWFRacks(RackID).Position = -1
                        gWFRacks(RackID).ClassID = "0000"
                        gWFRacks(RackID).IsInstalled = False
                        gWFRacks(RackID).IsUsedByWorkflow = False
                        gWFRacks(RackID).RackClass = Nothing

                        Reaction = True
                    End If
                End If

            Next
            MyRackData = Nothing
            Return Reaction

        Catch ex As Exception
            ' Mats written before an error stay changed in gWFRacks, and Reaction still reports
            ' them.
            DebugHelper.WriteDebugError(ex)
        Finally
            MyRackData = Nothing
        End Try
        Return Reaction

    End Function

    ''' <summary>
    ''' Builds 16 comma-separated entries: the ClassID on a rack's start mat, # on the mats it
    ''' covers and null on empty mats. A span-2 rack on mat 0 gives &lt;id&gt;,#,null,... with null
    ''' on the remaining mats.
    ''' </summary>
    Private Function CreateRackList() As String

        Dim RackDesc(16) As String
        Dim StartPos As Integer = 0
        Dim MatSpan As Integer = 0
        Dim RackClass As String = ""
        Dim FinalRackList As String = ""
        Dim MyRackData As New Rack_Info.Rack_Data
        Try

            For i As Integer = 0 To 15
                RackDesc(i) = "null"
            Next

            For RackID As Integer = 0 To 15
                If Not IsNothing(pnlInstalledRack(RackID).Tag) Then ' there is a rack installed
                    StartPos = -1
                    MatSpan = -1
                    RackClass = ""
                    MyRackData = CType(pnlInstalledRack(RackID).Tag, Rack_Info.Rack_Data)
                    StartPos = RackID
                    MatSpan = MyRackData.Mat_Span
                    RackClass = MyRackData.ClassID
                    RackDesc(StartPos) = RackClass
                    For j As Integer = StartPos + 1 To StartPos + MatSpan - 1
                        RackDesc(j) = "#"
                    Next

                End If
            Next
            'create comma separated list/string of consecutive items in Ackdesc()  
            FinalRackList = RackDesc(0)

            For i As Integer = 1 To 15
                FinalRackList = FinalRackList & "," & RackDesc(i)
            Next
            MyRackData = Nothing
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        Finally
            MyRackData = Nothing
        End Try
        Return FinalRackList
    End Function

    Private Function getmaxRacks() As Integer
        ' Inclusive count: racks 3 to 5 give 3.
        Return DeckGroupCopy.EndRack - DeckGroupCopy.StartRack + 1
    End Function

    Private Sub ResetInfoBar()
        ' With four controls per rack, more than 22 means six or more racks are shown, and only
        ' then does the scroll hint appear.
        If noOfmats > 22 Then
            ScrollpanelText("<<< Scroll Available Racks >>>")
        Else
            scrollpanel.Text = ""
        End If
    End Sub

    Private Sub CreateRackCopy(StartRack As Integer, Optional EndRack As Integer = 0)
        ' An EndRack of 0 copies StartRack alone.
        If EndRack = 0 Then
            EndRack = StartRack
        End If
        For Rack As Integer = StartRack To EndRack
            gWFRacks(Rack) = gWFRacks(Rack).Clone
        Next
    End Sub

    Private Function GetSpan() As Integer
        Dim Span As Integer
        ' Sums MatSpan over the group's racks, inclusive at both ends; every rack in the range
        ' needs a RackClass.
        For Rack As Integer = DeckGroupCopy.GroupStartRack To DeckGroupCopy.GroupEndRack
            Span = Span + gWFRacks(Rack).RackClass.MatSpan
        Next
        Return Span
    End Function

    ''' <summary>
    ''' Dispose of cached images to prevent memory leaks
    ''' </summary>
    Private Sub DisposeCachedImages()
        Try
            ' Dispose from image cache
            If imageCache IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, Image) In imageCache
                    If kvp.Value IsNot Nothing Then
                        ' These are the same image instances the loader passed to
                        ' Images.SetBitmap, so each is released once here.
                        kvp.Value.Dispose()
                    End If
                Next
                imageCache.Clear()
                imageCache = Nothing
            End If

            ' Dispose of shared favorite icon resource
            If favNoIconBitmap IsNot Nothing Then
                ' This bitmap is shared by every unmarked favourite panel, so it is disposed once
                ' here, not per panel.
                favNoIconBitmap.Dispose()
                favNoIconBitmap = Nothing
            End If
        Catch ex As Exception
            ' Ignore disposal errors
            Console.WriteLine(String.Format("Error disposing cached images: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Dispose of all images and controls used by the Deck Configure form
    ''' </summary>
    Private Sub DisposeFormResources()
        Try
            ' Dispose of cached images first
            DisposeCachedImages()
            ' Dispose of image controls before nulling the references
            If pnlAvailableRack IsNot Nothing Then
                For i As Integer = 0 To pnlAvailableRack.Length - 1
                    If pnlAvailableRack(i) IsNot Nothing Then
                        pnlAvailableRack(i).Dispose()
                        pnlAvailableRack(i) = Nothing
                    End If
                Next
                pnlAvailableRack = Nothing
            End If

            If lblAvailableRack IsNot Nothing Then
                For i As Integer = 0 To lblAvailableRack.Length - 1
                    If lblAvailableRack(i) IsNot Nothing Then
                        lblAvailableRack(i).Dispose()
                        lblAvailableRack(i) = Nothing
                    End If
                Next
                lblAvailableRack = Nothing
            End If

            If pnlFavouriteRack IsNot Nothing Then
                For i As Integer = 0 To pnlFavouriteRack.Length - 1
                    If pnlFavouriteRack(i) IsNot Nothing Then
                        pnlFavouriteRack(i).Dispose()
                        pnlFavouriteRack(i) = Nothing
                    End If
                Next
                pnlFavouriteRack = Nothing
            End If

            If pnlFavouriteRack_Padding IsNot Nothing Then
                For i As Integer = 0 To pnlFavouriteRack_Padding.Length - 1
                    If pnlFavouriteRack_Padding(i) IsNot Nothing Then
                        pnlFavouriteRack_Padding(i).Dispose()
                        pnlFavouriteRack_Padding(i) = Nothing
                    End If
                Next
                pnlFavouriteRack_Padding = Nothing
            End If

            ' Dispose of positioning buttons
            If Pos IsNot Nothing Then
                For i As Integer = 0 To Pos.Length - 1
                    If Pos(i) IsNot Nothing Then
                        Pos(i).Dispose()
                        Pos(i) = Nothing
                    End If
                Next
                Pos = Nothing
            End If

            ' Dispose of installed rack panels
            If pnlInstalledRack IsNot Nothing Then
                For i As Integer = 0 To pnlInstalledRack.Length - 1
                    If pnlInstalledRack(i) IsNot Nothing Then
                        pnlInstalledRack(i).Dispose()
                        pnlInstalledRack(i) = Nothing
                    End If
                Next
                pnlInstalledRack = Nothing
            End If

            ' Dispose of favourite marks list
            If list_FavouriteMarks IsNot Nothing Then
                For Each favPanel As pnl_SimplePanel In list_FavouriteMarks
                    If favPanel IsNot Nothing Then
                        favPanel.Dispose()
                    End If
                Next
                list_FavouriteMarks.Clear()
                list_FavouriteMarks = Nothing
            End If

            ' Dispose of saved favourite racks dictionary
            If savedFavRacks IsNot Nothing Then
                savedFavRacks.Clear()
                savedFavRacks = Nothing
            End If

            ' Dispose of the filter panel
            If pnl_DeckFilterPanel IsNot Nothing Then
                pnl_DeckFilterPanel.Dispose()
                pnl_DeckFilterPanel = Nothing
            End If

            ' Dispose main deck components
            If Deckframe IsNot Nothing Then
                Deckframe.Dispose()
                Deckframe = Nothing
            End If

            If DeckFrame_Avail IsNot Nothing Then
                DeckFrame_Avail.Dispose()
                DeckFrame_Avail = Nothing
            End If

            ' Dispose of the deck table layout panels
            If Deck IsNot Nothing Then
                Deck.Dispose()
                Deck = Nothing
            End If

            If Deck_Avail IsNot Nothing Then
                Deck_Avail.Dispose()
                Deck_Avail = Nothing
            End If

            ' Dispose of background panels
            If backpanel IsNot Nothing Then
                backpanel.Dispose()
                backpanel = Nothing
            End If

            If Backpanel_Avail IsNot Nothing Then
                Backpanel_Avail.Dispose()
                Backpanel_Avail = Nothing
            End If

            ' Dispose of scroll panel and note panel
            If scrollpanel IsNot Nothing Then
                scrollpanel.Dispose()
                scrollpanel = Nothing
            End If

            If pnlNote IsNot Nothing Then
                pnlNote.Dispose()
                pnlNote = Nothing
            End If

            If pnlMsg IsNot Nothing Then
                pnlMsg.Dispose()
                pnlMsg = Nothing
            End If

            ' Dispose of function buttons
            If ButFunc IsNot Nothing Then
                For i As Integer = 0 To ButFunc.Length - 1
                    If ButFunc(i) IsNot Nothing Then
                        ButFunc(i).Dispose()
                        ButFunc(i) = Nothing
                    End If
                Next
                ButFunc = Nothing
            End If

            ' Dispose of menu buttons
            If but_Menu IsNot Nothing Then
                For i As Integer = 0 To but_Menu.Length - 1
                    If but_Menu(i) IsNot Nothing Then
                        but_Menu(i).Dispose()
                        but_Menu(i) = Nothing
                    End If
                Next
                but_Menu = Nothing
            End If

            If pnl_Menu IsNot Nothing Then
                pnl_Menu.Dispose()
                pnl_Menu = Nothing
            End If

            ' Dispose of arrow buttons
            If ScrollLeftArrow IsNot Nothing Then
                ScrollLeftArrow.Dispose()
                ScrollLeftArrow = Nothing
            End If

            If ScrollRightArrow IsNot Nothing Then
                ScrollRightArrow.Dispose()
                ScrollRightArrow = Nothing
            End If

            If filterTextPanel IsNot Nothing Then
                filterTextPanel.Dispose()
                filterTextPanel = Nothing
            End If

            ' Dispose of header components
            If pnlHeader_new IsNot Nothing Then
                pnlHeader_new.Dispose()
                pnlHeader_new = Nothing
            End If

            If Logo_new IsNot Nothing Then
                Logo_new.Dispose()
                Logo_new = Nothing
            End If

            If but_back_new IsNot Nothing Then
                but_back_new.Dispose()
                but_back_new = Nothing
            End If

            If but_help_new IsNot Nothing Then
                but_help_new.Dispose()
                but_help_new = Nothing
            End If

            If but_user_new IsNot Nothing Then
                but_user_new.Dispose()
                but_user_new = Nothing
            End If

            If but_bat_new IsNot Nothing Then
                but_bat_new.Dispose()
                but_bat_new = Nothing
            End If

            If but_settings_new IsNot Nothing Then
                but_settings_new.Dispose()
                but_settings_new = Nothing
            End If

            ' Dispose of other UI components
            If butOption IsNot Nothing Then
                butOption.Dispose()
                butOption = Nothing
            End If

            If myline IsNot Nothing Then
                myline.Dispose()
                myline = Nothing
            End If

            ' Dispose of selected rack panel
            If TheSelectedRack IsNot Nothing Then
                TheSelectedRack.Dispose()
                TheSelectedRack = Nothing
            End If

            ' Dispose of bitmap images
            If RackBackImage IsNot Nothing Then
                RackBackImage.Dispose()
                RackBackImage = Nothing
            End If

            ' Dispose of page panel
            If pnlPage IsNot Nothing Then
                pnlPage.Dispose()
                pnlPage = Nothing
            End If

            ' Clear references to parent forms
            OwnerForm = Nothing
            MyPageBase = Nothing

        Catch ex As Exception
            ' Ignore disposal errors - object may already be disposed
            Console.WriteLine(String.Format("Error disposing form resources: {0}", ex.Message))
        End Try
    End Sub

    Private Sub Deck_View_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Runs after the form is disposed and releases the cached images and the dynamically built
        ' controls.
        DisposeFormResources()
    End Sub

    Private Sub Deck_Configure_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Cache is already disposed in Deck_View_Disposed
        ' No additional resources to dispose here currently
    End Sub

    ''' <summary>
    ''' Loadform leaves both frames hidden; they are shown once the form loads.
    ''' </summary>
    Private Sub Deck_Configure_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.Show()
        Deckframe.Refresh()
        Deckframe.Show()
        DeckFrame_Avail.Refresh()
        DeckFrame_Avail.Visible = True
    End Sub

    Private Sub Deck_Builder_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then SysTools.SetPos(Me)
        ' Load runs already when Loadform first makes the form visible, before Loadform hides the
        ' frames again; they are shown with the page. Shown then behind the page it is opened
        ' from (a dialog itself), the form was disabled with the windows behind that dialog
        ' (Mono), so as a dialog it takes input again.
        If Me.Visible AndAlso Not IsNothing(Deckframe) AndAlso Not IsNothing(DeckFrame_Avail) Then
            Deckframe.Show()
            DeckFrame_Avail.Visible = True
            If Me.Modal Then Me.Enabled = True
        End If
    End Sub

    Private Sub ScrollMouse(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        Dim newvalue As Integer
        newvalue = e.Delta
        ' startscrollX is the Left saved by the last ScrollRacks call; e.Delta is added to it as
        ' an offset.
        If Math.Abs(startscrollX + newvalue) < Deck_Avail.Width - Backpanel_Avail.Width Then
            ScrollRacks(sender, newvalue, 0)
        Else
            ScrollRacks(sender, -1 * (Deck_Avail.Width - Backpanel_Avail.Width), 0)
        End If
    End Sub

    'Display the available Racks
    Friend Sub DisplayAvailableRacks()
        Dim Left As Integer = 0
        Backpanel_Avail.Text = "Filtering available racks ...."
        ' The strip is hidden with layout suspended while its columns are rebuilt; Finally
        ' restores both even on the early Exit Sub.
        Deck_Avail.Visible = False : Deck_Avail.SuspendLayout()
        Try

            Deck_Avail.Controls.Clear()
            Deck_Avail.ColumnStyles.Clear()
            Deck_Avail.Left = 0
            If IsNothing(pnlAvailableRack) Then Exit Sub
            ' A fail-count list means filters are set up; then only racks failing none of them are
            ' shown.
            If Not IsNothing(pnl_DeckFilterPanel.FiltersFailCount) Then
                ProcessFilteredRacks(Left)
            Else
                ProcessAllRacks(Left)
            End If

            Deck_Avail.Width = Left
        Finally
            Deck_Avail.ResumeLayout(True) : Deck_Avail.Visible = True
            Backpanel_Avail.Text = ""
        End Try
    End Sub

    Private Sub ProcessFilteredRacks(ByRef RackStartpos As Integer)
        Dim Rackpos As Rack_Info.Rack_Data
        For i As Integer = 0 To pnlAvailableRack.Count - 1
            If IsNothing(pnlAvailableRack(i)) Then
                Continue For
            End If

            ' FiltersFailCount is indexed by the class position held in Rack_Data.Index.
            Rackpos = pnlAvailableRack(i).Tag

            ' Display allowed racks
            If pnl_DeckFilterPanel.FiltersFailCount(Rackpos.Index) = 0 Then
                AddRackToDisplay(i, Rackpos, RackStartpos)
            End If
        Next
    End Sub

    Private Sub ProcessAllRacks(ByRef RackStartpos As Integer)
        For i As Integer = 0 To pnlAvailableRack.Count - 1
            If IsNothing(pnlAvailableRack(i)) Then
                Continue For
            End If

            Dim Rackpos As Rack_Info.Rack_Data = pnlAvailableRack(i).Tag
            AddRackToDisplay(i, Rackpos, RackStartpos)
        Next
    End Sub

    ''' <summary>
    ''' Appends one rack at column RackStartpos. Each mat column is as wide as a deck mat, so the
    ''' strip matches deck scale. Deck_pos records the start column for DoDrag, and RackStartpos
    ''' advances by the span.
    ''' </summary>
    Private Sub AddRackToDisplay(ByVal i As Integer, r As Rack_Info.Rack_Data, ByRef RackStartpos As Integer)

        ' Add column styles for the rack's span
        For m As Integer = 1 To r.Mat_Span
            Dim c As New ColumnStyle(SizeType.Absolute, pnlAvailableWidth)
            Deck_Avail.ColumnStyles.Add(c)
        Next
        Deck_Avail.Controls.Add(lblAvailableRack(i), RackStartpos, 0)
        Deck_Avail.SetColumnSpan(lblAvailableRack(i), r.Mat_Span)
        Deck_Avail.Controls.Add(pnlFavouriteRack(i), RackStartpos, 1)
        Deck_Avail.SetColumnSpan(pnlFavouriteRack(i), r.Mat_Span)
        Deck_Avail.Controls.Add(pnlFavouriteRack_Padding(i), RackStartpos, 2)
        Deck_Avail.SetColumnSpan(pnlFavouriteRack_Padding(i), r.Mat_Span)

        Deck_Avail.Controls.Add(pnlAvailableRack(i), RackStartpos, 3)
        Deck_Avail.SetColumnSpan(pnlAvailableRack(i), r.Mat_Span)
        ' Increment deck position
        r.Deck_pos = RackStartpos
        RackStartpos = RackStartpos + r.Mat_Span
    End Sub

    ''' <summary>
    ''' If marked as favourite, then the panel is marked with a star
    ''' </summary>
    ''' <param name="sender">pnlFavouriteRack(i)</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ToggleFavouriteRack(sender As pnl_SimplePanel, e As EventArgs)
        ' sender.tag is the correspning panel that this pnlFavouriteRack(i) represent
        If Not IsNothing(sender.Tag.Tag) Then
            Dim MyRackData As Rack_Info.Rack_Data = CType(sender.Tag.Tag, Rack_Info.Rack_Data)

            ' Runs only when favouritesIndex lies between 0 and Count - 2 of the filter list.
            If pnl_DeckFilterPanel.favouritesIndex >= 0 And pnl_DeckFilterPanel.favouritesIndex < pnl_DeckFilterPanel.list_DeckFilters.Count - 1 Then
                ' check the position of the Deckfilterpanel's favourite icon index
                If pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).filterData(MyRackData.Index)(0) = 0 Then
                    ' turn 'On" the favourite setting
                    pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).filterData(MyRackData.Index)(0) = 1
                    sender.Text = String.Empty
                    sender.ForeColor = Skin.List.HLColor
                    sender.BackgroundImage = Images.SetBitmap(My.Resources.fav_yes_icon_5, 1, 1)
                    ' Masks are rebuilt after every change to filterData, so the favourites filter
                    ' matches the marks.
                    pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).MakeMasks("1")
                Else
                    ' turn the favourite seting off
                    pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).filterData(MyRackData.Index)(0) = 0
                    sender.Text = String.Empty
                    sender.ForeColor = Skin.LightWhite
                    'due to memory leak we are setting one object, shared by all these pnlFavouriteRack(RackPos) object
                    sender.BackgroundImage = favNoIconBitmap
                    pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).MakeMasks("1")
                    ' Only turning a mark off can remove a rack from an active favourites list, so
                    ' only then is filtering rerun.
                    If pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).State = DeckFilter.FilterState.Active Then
                        pnl_DeckFilterPanel.UpdateFiltering(pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex),
                                                            DeckFilter.FilterChange.Masks_Changed, True)
                    End If
                End If
                but_Menu(0).Enabled = True
            End If
        End If
    End Sub

    Public Sub ClickedResetFavourites(sender As Object, e As EventArgs)
        dialogMessage = ""

        FrmDialog.DisplayMessage("This will reset all racks marked as a *Favourite*." & vbCrLf & vbCrLf & _
                                 "Select 'OK' to proceed.", "Cancel|OK", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
        FrmDialog.ShowDialog(Me)
        If dialogReply = DialogResult.OK Then
            ResetFavourites()
            dialogMessage = "Resetting Favourites"
        Else
            dialogMessage = "Cancelling reset"
        End If
        dialogMessage = ""
    End Sub

    Public Sub ResetFavourites()
        Dim MyRackData As Rack_Info.Rack_Data

        If Not IsNothing(list_FavouriteMarks) Then
            If pnl_DeckFilterPanel.favouritesIndex >= 0 And pnl_DeckFilterPanel.favouritesIndex < pnl_DeckFilterPanel.list_DeckFilters.Count - 1 Then
                If pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).State = DeckFilter.FilterState.Active Then
                    For Each Tgl As DeckFilter.but_FilterToggleButton In pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).list_ToggleOff
                        Tgl.Toggle(Tgl, New DeckFilter.ToggleEvent(True))
                    Next
                End If

                For Each o As pnl_SimplePanel In list_FavouriteMarks
                    If Not IsNothing(o.Tag.Tag) Then
                        MyRackData = CType(o.Tag.Tag, Rack_Info.Rack_Data)
                        ' Any value of 1 or more counts as marked; only marked racks are cleared
                        ' and enable Accept Changes.
                        If pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).filterData(MyRackData.Index)(0) >= 1 Then
                            pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).filterData(MyRackData.Index)(0) = 0
                            o.Text = String.Empty
                            o.ForeColor = Skin.LightWhite
                            'due to memory leak we are setting one object, shared by all these pnlFavouriteRack(RackPos) object
                            o.BackgroundImage = favNoIconBitmap
                            but_Menu(0).Enabled = True
                        End If
                    End If
                Next
                ' Masks are rebuilt once, after all marks are cleared.
                pnl_DeckFilterPanel.list_DeckFilters(pnl_DeckFilterPanel.favouritesIndex).MakeMasks("1")
            End If
        End If
    End Sub

End Class
