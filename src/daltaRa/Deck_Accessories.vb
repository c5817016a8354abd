Imports daltaRa.Common
Imports daltaRa.Commands
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Sampler

Partial Public Class Deck_Accessories
    Inherits Form
    Implements Interfaces_VB.iFormDisplay_New
    Private MenuArray(2) As String
    Public but_Menu(2) As but_SimpleButton

    Private pnl_Menu As pnl_SimplePanel
    Public Deckframe As pnl_SimplePanel
    Public titles As pnl_SimplePanel
    Public titles_Accessory As pnl_SimplePanel
    Public titles_Position As pnl_SimplePanel
    Public titles_Comms As pnl_SimplePanel

    Public AccDeckHolder As TableLayoutPanel
    Public AccLabelHolder As TableLayoutPanel
    ''' <summary>
    ''' Seven holders are used, indices 0 to 6.
    ''' </summary>
    Public AccHolder(6) As pnl_SimplePanel
    Public wash As pnl_SimplePanel

    Private ScrollPanel As pnl_SimplePanel                                          'panel where controls/pendants are dispolayed
    Private Deck As TableLayoutPanel                                                'The Deck object used to place chamber containers
    Private DeckSelect As TableLayoutPanel                                          'Deck used as a selct block for selecting set number of mats

    Private pnlBut As pnl_SimplePanel
    Private AccID_But(6) As but_SimpleButton

    Private ScanAccID_But(6) As but_SimpleButton
    Private AvailAccID_But(6) As but_SimpleButton

    Private DataSource As Data_Display
    Private MATWidth As Integer
    Private noOfmats As Integer
    Private AccLabel(6) As pnl_SimplePanel
    Private Accessory() As pnl_DragPanel                   'IDs for each mat used for storing of (Mat number, used state,maybe other more complex params)
    Private Description As pnl_SimplePanel                                          'The panel where mat,adapter container and comments can be displayed
    Private MoveAcc As pnl_DragPanel                                                       'mat being moved
    Private ActiveHolder As pnl_DragPanel
    Private ActiveAccOrigin As Acc_origin 'Installed/Available                            'current selected acc loc and id
    Private ActiveMatOriginPos As Integer = -1
    Private ActiveStartMat As Integer = -1
    Private ActiveMats As Integer = -1 'no of mats taken by a tube rack (or acc in a acc container
    Private LastActiveAcc As Acc_origin = Acc_origin.Avail                                                                  'Last acc loc and id
    Private LastActiveStartMat As Integer = -1
    Private LastActiveMatWidth As Integer = -1
    Private LastActiveAccID As String = ""

    Private MatsUsed As Mat_status = Mat_status.Empty                                      'Used mats
    Private accBackpanel As pnl_SimplePanel
    Private accDeck As TableLayoutPanel
    Private startMoveX As Integer
    Private moveMode As Move_Mode

    Private startScrollY As Integer = 0
    Private ButList As List(Of but_ListButton)

    Private butFunc(2) As but_SimpleButton                                                                'Deck name display button
    Private but_Func(2) As ButtonProperties
    Private spacer As Integer = sn(6)
    Private rep As daltaRa.Database.DbSettingRepository = Nothing
    Private pnlWarning As pnl_SimplePanel
    Private butAgree As but_SimpleButton
    Private accessoriesInterfaceForm As Accessories.AccessoryInterface
    Private pnlHeader As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
    Public lblVarsHeader As New Label
    Public pnlVarsEditor As pnl_SimplePanel
    Public pnlVarsScrollHolder As New pnl_SimplePanel
    Public pnlVarsScroll As New pnl_SimplePanel
    Public pnlVarsEdit As New pnl_SimplePanel
    Public VarsUpArrow As New but_IndentedRound
    Public VarsDwnArrow As New but_IndentedRound

    Public butVars As New List(Of but_ListButton)

    Public pnlVars As New List(Of pnl_PullDownMenu)
    Public TaskVariables As List(Of Tasks.Common.wfTaskVariable)

    Private pnl_BottomMenu As daltaRa.pnl_SimplePanel
    Private Property AvailableAcc As Object()

    Private ActiveAccClassID As String
    Private FuncButtons(2) As ButtonProperties
    Private pnlSettingsEditor As pnl_SimplePanel
    Private backPanel As pnl_SimplePanel
    Private scrollholder As pnl_SimplePanel
    Private pnlListscroll As pnl_SimplePanel
    Private pnlListFunc As pnl_SimplePanel

    Private ListUpArrow As but_IndentedRound
    Private ListDownArrow As but_IndentedRound

    Private m_numberOfButtons As Integer = 0
    Private m_numberOfVisibleButs As Integer = 6      'no of buttons to display
    Private ListTopBut As Integer = 0
    Private butHeight As Integer = sbheight + sn(8)
    ''' <summary>
    ''' These values index FuncButtons and butFunc, which have three entries (0 to 2). A new value
    ''' needs larger arrays.
    ''' </summary>
    Private Enum eButFunc
        TabAccessoriesArea
        TabDeckArea
        Update
    End Enum

    Private Enum eMenuButs
        TabAccessoriesArea
        TabDeckArea
        Update
    End Enum

    Private Class AccData
        Public AccClassID As String
        Public ActiveAccOrigin As Acc_origin
        Public ActiveMatOriginPos As Integer
        Public ActiveMats As Integer
        Public InstallZones As List(Of String)
    End Class

    Private Enum Label_Pos                                                                  'Label position (above or below acc)
        WFAcc
        AvailAcc
        Bottom
    End Enum

    Private Enum Acc_origin                                                               'Ending Acc/mat location
        Avail
        Installed
    End Enum

    Private Enum Move_Mode                                                                'mat movement mode
        None
        Start
        Drag
    End Enum

    Private Enum Mat_status
        Used                                                                        'Select mode allocation
        Empty
        NotSelected                                                                        'Start move allocation
    End Enum

    Private Sub Deck_Acc_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Active_Form = Me
    End Sub

    Private Sub Deck_Res_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetPos(Me)
        ' The form is shown before fading in, then brought in front of other forms.
        Me.Show()
        fade_in(Me, 3)
        Me.BringToFront()
    End Sub


    Public Sub LoadForm()
        Dim c As Integer
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Me.Visible = False
        Header_New.SetSize_New(Me, False, True, True, True)
        SystemSettings.TaskGroup_Max = -1
        Visible = False
        ' The form starts hidden and fully transparent so that fade_in in the Load handler begins
        ' from nothing.
        Opacity = 0
        DrawHeader_New()
        c = sn(CInt(0.9 * DotsPer_CM_Y))   'text box and label space
        SetHeaderText("Accessories Deck//Accessories In Accessories Area")
        AccDisplay.DrawAccDeck(Me)
        Deckframe.Visible = True
        Deckframe.Show()
        accessoriesInterfaceForm = New Accessories.AccessoryInterface(Deckframe)

        ' A Form can sit inside another control only when TopLevel is False. It is then shown as a
        ' child rather than as a separate window.
        accessoriesInterfaceForm.TopLevel = False
        accessoriesInterfaceForm.Show()

        DisplayFunctionButs()
        MenuArray(0) = "1,Scan,Scan,Blue," & CInt(EnumPermission.ConfigureAccessories).ToString
        MenuArray(1) = "1,Accept,Accept,Blue," & CInt(EnumPermission.ConfigureAccessories).ToString
        Page_Menus_New.DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)
        Deckframe.Top = PageTop_New + spacer
        ' The holders of the accessories area's positions 16 to 22, named "holder,class" for those
        ' installed; a scan fills them again.
        For i As Integer = 0 To AccHolder.Count - 1
            AccHolder(i) = New pnl_SimplePanel
            Set_SimplePanel_New(AccHolder(i))
            With AccHolder(i)
                .Parent = Deckframe
                .Visible = False
                .Font = eFont.Font("Calibri", sn(14), FontStyle.Regular)
                .TextAlign = ContentAlignment.MiddleLeft
                .SetBounds(sn(40), sn(60) + i * sn(40), Deckframe.Width - sn(80), sn(36))
                Dim installed As DbAccessory = SysData.UofW.Accessories.GetAll.FirstOrDefault(Function(a) a.Position = i + 16)
                .Name = If(installed Is Nothing, "", i & "," & installed.ClassID)
            End With
        Next
        RunCommands.ConnectToDaltara(False, False, False, True, True, True)
    End Sub

    Private Sub DrawHeader_New()
        Header_New.DrawPageHeader_New_3(Me, pnlHeader, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
    End Sub

    Private Sub SetHeaderText(ByVal Header As String)
        Header_New.HeaderText(pnlHeader, Header)
    End Sub

    Private Sub SaveInstalledAcc()
        Dim db As Database.DbAccessoryRepository = SysData.UofW.Accessories   'save the deck layout
        ' The whole stored list is cleared first, so the saved set of accessories is replaced
        ' rather than merged. Each row is deleted through the data context, which has the
        ' listed accessories loaded: one added again under its ID is then no duplicate key.
        If IsNothing(db) = False Then db.DeleteAll_X()

        ' The stored position is the holder index plus 16, so the seven holders 0 to 6 are saved
        ' as positions 16 to 22. Holders with an empty Name are skipped, and the slots after them
        ' keep their own index-based position.
        For i As Integer = 0 To AccHolder.Count - 1
            If AccHolder(i).Name > String.Empty Then
                ' Only field 1 of the comma-separated holder Name is stored as the accessory ID. It
                ' takes its class's comms type ("A": on the accessory bus) and, being in the area,
                ' is available: ResetAccessoryComms then finds it on the bus.
                Dim classID As String = GetSplit(1, AccHolder(i).Name, ",", False)
                Dim accessory As DbAccessory = DbAccessory.Create(classID, i + 16, If(SysData.UofW.AccessoryClass.GetSingle(classID, False)?.CommsType, ""))
                accessory.IsAvailable = True
                db.Add(accessory)
            End If
        Next
        db.SaveChanges()
        ' The bus is reached through the instrument: each saved accessory's comms (its ports and
        ' address) are found anew. With none saved there is nothing to find.
        If daltaRaSampler.Instance.IsConnected AndAlso db.GetAll().Any() Then
            Header_New.SubHeaderText(pnlHeader, "Finding the accessories on the accessory bus")
            Me.Refresh()
            Accessories.AccessoryBase.ResetAccessoryComms()
        End If
    End Sub

    ' DisplayFunctionButs function sets up all pageitems
    Private Sub DisplayFunctionButs()
        Dim xspacer, X As Integer
        pnl_BottomMenu = New pnl_SimplePanel
        With pnl_BottomMenu
            .Parent = Me
            Set_SimplePanel_New(pnl_BottomMenu)
            .Visible = True
            .Height = sbheight * 0.9 + sn(10)
            ' The menu sits sn(20) above the bottom of the background frame.
            .Top = Skin_1.Skin.Background.FramePos_bottom - .Height - sn(20)
            ' Deckframe must already exist, so this runs only after AccDisplay.DrawAccDeck.
            .Width = Deckframe.Width

            ' The menu is centred on the page. With a 1278 px page and a 1000 px menu, Left is 639
            ' - 500 = 139.
            .Left = SystemSettings.frmPageWidth / 2 - .Width / 2
        End With

        On Error GoTo 0

        ' The tag strings here match the Case labels in ButFunc_Click and PageMenu_Click_New.
        FuncButtons(eButFunc.TabAccessoriesArea) = New ButtonProperties(25, True, "Accessories Area", "AccessoriesArea", ButtonProperties.eHLStyle.List, EnumPermission.Engineer)
        FuncButtons(eButFunc.TabDeckArea) = New ButtonProperties(25, True, "Deck Area", "DeckArea", ButtonProperties.eHLStyle.List, EnumPermission.Engineer)
        FuncButtons(eButFunc.Update) = New ButtonProperties(25, True, "Update Accessory", "Update", ButtonProperties.eHLStyle.Normal, EnumPermission.Engineer)

        xspacer = 0
        X = SystemSettings.frmPageWidth * 0.83F

        ' The first strip holds buttons 0 to 1 and the second holds button 2 alone. The second
        ' strip starts at 58.3% of page width with X at 83%, so a 1278 px page gives about 745 and
        ' 1061.
        FunctionButtons.CreateMenuStrip_new(pnl_BottomMenu, FuncButtons, butFunc, MeasureType.Percentage, 0, 1, 0, 0, 0, 0, False)
        FunctionButtons.CreateMenuStrip_new(pnl_BottomMenu, FuncButtons, butFunc, MeasureType.Percentage, 2, 2, SystemSettings.frmPageWidth * 0.583F, 0, X, xspacer, False)

        ' Only indices 0 and 1 get the click handler, so this wires the two tab buttons. The
        ' Update button gets a mouse-up handler below instead and never reaches ButFunc_Click.
        For c As Integer = 0 To eButFunc.Update - 1
            AddHandler butFunc(c).ButCLick, AddressOf ButFunc_Click
        Next
        AddHandler butFunc(eButFunc.Update).ButMouseUp, AddressOf UpdateAccessories_Click
        ' The starting highlight matches the Accessories Area header set in LoadForm.
        butFunc(eButFunc.TabAccessoriesArea).HLState = True
        butFunc(eButFunc.TabDeckArea).HLState = False
    End Sub

    Private Sub UpdateAccessories_Click(sender As but_SimpleButton, e As MouseEventArgs)
        accessoriesInterfaceForm.UpdateAccessories()
    End Sub

    ''' <summary>
    ''' Only the tab buttons are wired here. A tag that matches neither case is ignored.
    ''' </summary>
    Sub ButFunc_Click(ByVal sender As but_SimpleButton, e As EventArgs)
        Select Case sender.Tag.ToString
            Case "AccessoriesArea"
                butFunc(eButFunc.TabAccessoriesArea).HLState = True
                butFunc(eButFunc.TabDeckArea).HLState = False
                SetHeaderText(String.Format("Accessories Deck//Accessories In Accessories Area"))
                accessoriesInterfaceForm.TabButtonClicked(sender.Tag.ToString())
                ' The button is repainted so its new highlight state shows at once.
                sender.Refresh()
            Case "DeckArea"
                butFunc(eButFunc.TabAccessoriesArea).HLState = False
                butFunc(eButFunc.TabDeckArea).HLState = True
                SetHeaderText(String.Format("Accessories Deck//Accessories In Deck Area"))
                accessoriesInterfaceForm.TabButtonClicked(sender.Tag.ToString())
                sender.Refresh()
        End Select
    End Sub

    Private Sub Perform_Update()

    End Sub

    Private Sub Perform_Setup()                                         'setup of accessories

    End Sub

    Private Sub Perform_Scan()
        Dim pw As Boolean = False
        Dim scanWarning As String = "Remove all rack and Adapter Plates from the deck before continuing"
        ' In demo mode the scan is refused before any connection, initialisation or axis movement.
        If Mode.IsDemo Then
            DispMsg("This function is not allowed in Offline Mode", "OK", Me)
            Exit Sub
        End If

        Try
            Header_New.SubHeaderText(pnlHeader, "Checking Rack Removal")

            FrmDialog.DisplayMessage(scanWarning, "Cancel|Continue", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)

            FrmDialog.ShowDialog(Me)
            ' A Cancel reply ends the scan before the instrument is connected or moved.
            If dialogReply = DialogResult.Cancel Then Exit Sub
            Header_New.HeaderButtons_Enabled(True, but_back_new, but_help_new, but_user_new, but_settings_new, but_bat_new)
            Me.Refresh()
            RunCommands.ConnectToDaltara(True, False, False, True, True, True)
            ' Nothing below runs unless the instrument is connected and the rack deck adapter axes
            ' initialise.
            If daltaRaSampler.Instance.IsConnected = False Then Exit Sub
            If RunCommands.DoInit(Nothing, daltaRaSampler.AxisInit.RackDeckAdapter, False, True, False, False) = False Then Exit Sub

            If IsNothing(GlobalForms.dscan) Then
                GlobalForms.dscan = New Deck_Scan
            End If
            ' The current process mode is kept so it can be put back after the scan runs in
            ' the run's mode (RUNONLINE), the only one in which the scan moves the instrument.
            Dim pm As EnumProcessMode = CommandBase.ProcessMode

            CommandBase.ProcessMode = EnumProcessMode.RUNONLINE

            GlobalForms.dscan.Loadform(Me, RegType.Racks, Nothing, Deck_Scan.Checking.CheckForNone, True, Nothing, False)
            GlobalForms.dscan.ShowDialog(Me)
            ' The scan form is released after each use, so the check above creates a new one for
            ' the next scan.
            GlobalForms.dscan = Nothing

            ' A stopped rack check locks the system and restores the process mode before leaving,
            ' without scanning for accessories.
            If dialogMessage = "STOPPED" Then
                LockCommands.Instance.LockSystem()
                CommandBase.ProcessMode = pm
                Exit Sub
            End If

            Header_New.SubHeaderText(pnlHeader, "Scanning Accessories")
            ' The scan's accessories replace the listed ones; their display commands come here.
            accessoriesInterfaceForm.Hide()
            For Each holder As pnl_SimplePanel In AccHolder
                holder.Name = ""
                holder.Visible = False
            Next
            AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
            Try
                ScanAccessoriesCommands.Instance.StartAccessoryScan(20.0F, 145.0F, 50.0F)
            Finally
                RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
                CommandBase.ProcessMode = pm
            End Try
            If dialogMessage.StartsWith("SCAN.ABORTED") Then Exit Sub
        Catch ex As Exception
            PresentationLayer.Debug.DebugHelper.WriteDebugError(ex)
        Finally
            ' Finally also runs on each Exit Sub inside the Try, so the header buttons are
            ' re-enabled on every path out of the scan.
            Header_New.HeaderButtons_Enabled(True, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
        End Try

    End Sub
    ''' <summary>
    ''' The scan's graphic commands, on this form's thread: an accessory it found
    ''' (ptlUpdateAccessoryDisplay: holder index, class) fills its holder; the rest go to the
    ''' interpreter.
    ''' </summary>
    Private Sub OnGraphicCommand(ByVal sender As Object, ByVal args As wfGraphicEventArgs)
        If InvokeRequired Then
            Invoke(New wfGraphicEventDelegate(AddressOf DoGraphicCommand), New Object() {args})
        Else
            DoGraphicCommand(args)
        End If
    End Sub

    Private Sub DoGraphicCommand(ByVal args As wfGraphicEventArgs)
        If args.GraphicMessageID <> EnumGraphicCommandID.ptlUpdateAccessoryDisplay Then
            Graphics_Interpreter.Active_Form = Me
            Graphics_Interpreter.Graphic_Handler(args)
            Exit Sub
        End If
        Dim index As Integer = CInt(GetSplit(0, args.GetArgs, ","))
        If index < 0 Or index >= AccHolder.Count Then Exit Sub
        Dim rackClass As DbRackClass = SysData.UofW.RackClasses.GetSingle(GetSplit(1, args.GetArgs, ","))
        With AccHolder(index)
            .Name = args.GetArgs
            .Text = String.Format("Area position {0}   {1} ({2})", index + 1, If(rackClass Is Nothing, "", rackClass.Name), GetSplit(1, args.GetArgs, ","))
            .Visible = True
            .BringToFront()
            .Refresh()
        End With
    End Sub

    Private Sub ConfirmEdit_Click(sender As but_ListButton, e As EventArgs)
        sender.HLState = True
        Dim item As String = sender.Text
        Dim msg As String = ""
        Dim Question As String = ""
        Dim tstr As String = msg
        KB_Alpha.Display(Me, Nothing, True, item, msg, KB_Enter.Confirm, "Enter", Nothing, 0, False, False, ScrollBars.None, 14, 3)
        KB_Alpha.ShowDialog(Me)
        sender.HLState = False
        ' An empty entry or an unchanged one writes nothing. Here msg is empty, so any non-empty
        ' entry is saved.
        If dialogMessage <> "" And dialogMessage <> msg Then
            sender.AuxText = dialogMessage
            Dim setting As DbSetting = rep.GetSingle(sender.Tag.ToString)
            setting.Value = dialogMessage
            rep.SaveChanges()
            setting = Nothing
        End If
    End Sub

    Private Sub AlphaEdit_Click(sender As but_ListButton, e As EventArgs)
        sender.HLState = True
        Dim item As String = sender.Text
        Dim msg As String = sender.AuxText
        Dim Question As String = ""
        Dim Title As String = ""
        Dim tstr As String = msg
        KB_Alpha.Display(Me, Nothing, True, item, msg, KB_Enter.AlphaEntry, "Enter", Nothing, 0, False, False, ScrollBars.None, 14, 3)
        KB_Alpha.ShowDialog(Me)
        sender.HLState = False
        ' The setting is written only when the entry is non-empty and differs from the text shown
        ' on the button.
        If dialogMessage <> "" And dialogMessage <> msg Then
            sender.AuxText = dialogMessage
            Dim setting As DbSetting = rep.GetSingle(sender.Tag.ToString)
            setting.Value = dialogMessage
            rep.SaveChanges()
            setting = Nothing
        End If

    End Sub

    Private Sub Deck_Acc_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        ' Position is reapplied every time the form becomes visible, not only on first load.
        If Me.Visible Then SetPos(Me)
    End Sub
    Public Sub Back_Click(ByVal sender As daltaRa.but_IndentedRound, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        ' The audit entry is written first, since it reads sender.Text before the form is closed
        ' and disposed.
        AuditTrailsModel.ReportAction("Close Record", "Accessories Configuration", EnumAuditEventLabel.CloseRecord.ToString, sender.Text)
        Me.Hide()
        Close()
        Dispose()
    End Sub
    Public Sub PageMenu_Click_New(sender As daltaRa.but_SimpleButton, e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New

        Select Case sender.Tag.ToString
            Case "Scan"
                Perform_Scan()
            Case "Accept"
                ' The installed accessories are saved while the holder panels still exist, before
                ' the form is disposed.
                SaveInstalledAcc()
                Me.Hide()
                Close()
                Dispose()
            Case "AccessoriesArea"
                butFunc(eButFunc.TabAccessoriesArea).HLState = True
                butFunc(eButFunc.TabDeckArea).HLState = False
                accessoriesInterfaceForm.TabButtonClicked(sender.Tag.ToString())
            Case "DeckArea"
                butFunc(eButFunc.TabAccessoriesArea).HLState = False
                butFunc(eButFunc.TabDeckArea).HLState = True
                accessoriesInterfaceForm.TabButtonClicked(sender.Tag.ToString())
            ' This has the same effect as the Update button's mouse-up handler.
            Case "Update"
                accessoriesInterfaceForm.UpdateAccessories()
        End Select
    End Sub
End Class
