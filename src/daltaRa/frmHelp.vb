' Shows context help in a panel that slides in over the page. A help ID from a page, task list or
' variables editor is split into a record ID and a topic, looked up in the help database or in a
' file in the help folder, and shown in a rich-text control or a web browser, chosen by whether
' the content starts with an RTF or an HTML header. LoadForm must run first, because it builds the
' frame, the viewport panel, the zoom strip and the arrow buttons that the loaders, the history
' and the scrolling all use. Scrolling moves the rich-text control up and down inside a fixed
' viewport panel, and Dialog_ContentsResized keeps its height matched to its content. For the
' About record, a worker thread reads firmware and serial data while a timer polls for it and then
' hands a redraw to the UI thread.
Imports System.IO
Imports daltaRa.Common
Imports daltaRa.Database
Imports daltaRa.Data.HelpData
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Sampler

Public Class frmHelp
    ''' <summary>
    ''' Used both as a help database key and as a help file name, and as the text shown for any
    ''' value that could not be read.
    ''' </summary>
    Public Const HELP_NOT_AVAILABLE As String = "Not Available"
    ''' <summary>
    ''' Database key of the About record. Its text holds the &lt;SoftwareVersion&gt;,
    ''' &lt;FirmwareVersionMain&gt;, &lt;FirmwareVersionSub&gt;, &lt;SerialNo&gt; and &lt;year&gt;
    ''' tags that are filled in at display time.
    ''' </summary>
    Public Const HELP_ABOUT As String = "About"

    Private ActiveHelpFile As String

    Private HelpFrame As pnl_SimplePanel
    Private HelpScroller As pnl_SimplePanel
    Private HelpScrollerHolder As pnl_SimplePanel
    Private UpArrow As but_IndentedRound
    Private dwnArrow As but_IndentedRound
    Private BackArrow As but_IndentedRound
    Private FwdArrow As but_IndentedRound
    Private mRtfDialog As RTFForm

    Private mWebBrowser As WebBrowser

    Private ZoomHolder As pnl_SimplePanel
    Private pnlBut_Zoom As pnl_SimplePanel
    Private but_func(1) As String
    Private ButFunc(1) As but_SimpleButton
    Private but_Zoom(2) As String
    Private ButZoom(2) As but_SimpleButton

    Private DisplayType As Declarations.enumHelpType
    ''' <summary>
    ''' Start position of the form, set by DisplayHelp_Normal or DisplayHelp_Task and applied in
    ''' frmHelp_Load. HideMe and ShowMe also reset the top to FormTop before sliding.
    ''' </summary>
    Private FormTop As Integer
    Private FormLeft As Integer
    Private loading As Boolean = False
    ''' <summary>
    ''' True in task, vars and task display types. ShowMe and HideMe then slide HelpFrame inside a
    ''' fixed form instead of sliding the form itself.
    ''' </summary>
    Private NonEdgeEntry As Boolean = False
    Private ButExit As but_SimpleButton
    Private ButPrint As but_SimpleButton
    Private DontShow As but_Button
    Private AppearDirection As Declarations.eEntryMode
    Private HelpTopLeft As Single = sn(50)
    Private HelpPgWidth As Integer = sn(420)
    Private HelpPgHeight As Single = sn(520)
    Private HelpHeader As String
    Private HelpID As String
    Private TopLine As Single

    Private historyID As String
    ''' <summary>
    ''' Visited help names, 201 slots. HistoryIndex is the last reachable entry and SelHistory is
    ''' the entry on screen. Both start at -1, which means empty.
    ''' </summary>
    Private History(200) As String
    Private HistoryIndex As Integer = -1
    Private SelHistory As Integer = -1

    Private ButDown As Boolean = False
    Private Startscroll As Single
    Private startTop As Single
    Private Moving As Boolean

    Private CtrlParent As Object

    Private CurrentHelpName As String
    Private filePath As String
    ''' <summary>
    ''' Requested zoom for the rich-text control. It starts from the user's saved value in LoadForm
    ''' and changes by 0.1 per zoom click.
    ''' </summary>
    Private ZoomSetting As Single = 1.0


    Private SaveHelpZoom As Boolean

    Private serialNumber As String = String.Empty
    Private firmwareVersion As String = String.Empty
    Private softwareVersion As String = String.Empty

    ''' <summary>
    ''' Set by the firmware worker thread when it finishes, whether or not the read succeeded. The
    ''' timer thread polls this flag in pollForFirmwareAndSerial.
    ''' </summary>
    Private haveFirmwareData As Boolean = False
    ''' <summary>
    ''' stateTimer and firmwareThread exist only while the About page is fetching data. EndBut_Click
    ''' stops both before the form closes.
    ''' </summary>
    Private stateTimer As Threading.Timer
    Private firmwareThread As Threading.Thread = Nothing

    ''' <summary>
    ''' Runs when the form is disposed. It drops the references to the child controls and detaches
    ''' the resize handler from the rich-text control. Value-type fields set to Nothing just return
    ''' to 0 or False.
    ''' </summary>
    Public Sub frmHelp_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        HelpFrame = Nothing
        HelpScroller = Nothing
        UpArrow = Nothing
        dwnArrow = Nothing
        BackArrow = Nothing
        FwdArrow = Nothing

        If Not IsNothing(mRtfDialog) Then
            RemoveHandler mRtfDialog.ContentsResized, AddressOf Dialog_ContentsResized
        End If
        mRtfDialog = Nothing

        ZoomHolder = Nothing
        pnlBut_Zoom = Nothing
        but_func = Nothing
        ButFunc = Nothing
        but_Zoom = Nothing
        ButZoom = Nothing
        DisplayType = Nothing
        FormTop = Nothing
        FormLeft = Nothing
        NonEdgeEntry = Nothing
        ButExit = Nothing
        DontShow = Nothing
        AppearDirection = Nothing
        HelpTopLeft = Nothing
        HelpPgWidth = Nothing
        HelpPgHeight = Nothing
        HelpHeader = Nothing
        HelpID = Nothing
        TopLine = Nothing
        History = Nothing
        HistoryIndex = Nothing
        SelHistory = Nothing

        ButDown = Nothing
        Startscroll = Nothing
        startTop = Nothing
        Moving = Nothing
        CtrlParent = Nothing
        CurrentHelpName = Nothing
        ZoomSetting = Nothing
    End Sub

    ''' <summary>
    ''' Clears the global flag that LoadForm sets, so the rest of the program sees the help panel as
    ''' closed.
    ''' </summary>
    Private Sub frmHelp_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        HelpInfo_Active = False
    End Sub

    ''' <summary>
    ''' Detaches the resize handler before closing, so a late layout pass cannot reach a control
    ''' that is being torn down.
    ''' </summary>
    Private Sub frmHelp_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not IsNothing(mRtfDialog) Then
            RemoveHandler mRtfDialog.ContentsResized, AddressOf Dialog_ContentsResized
        End If

    End Sub

    ''' <summary>
    ''' Dont remove, This fixes bug in borland flicker
    ''' </summary>
    Private Sub frmHelp_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'show the entry without making visible, removes flicker
        Me.Left = FormLeft
        ' FormLeft and FormTop place the form off the page edge (DisplayHelp_Normal) or hide the
        ' frame beside the partner panel (DisplayHelp_Task). ShowMe then slides it into view.
        Me.Top = FormTop
        TopMost = True
        ' Slides the panel in. loading stays True from LoadForm until the slide-in finishes.
        ShowMe(False)
        loading = False
    End Sub

    ''' <summary>
    ''' Check and show help for Protocol Command/Task/Var
    ''' </summary>
    ''' <param name="helpName"></param>
    ''' <param name="historyForward"></param>
    ''' <remarks></remarks>
    Public Sub ShowHelp_FromFile(Optional helpName As String = "", Optional historyForward As Boolean = False)
        ' Loads a help topic from a file in the help folder by name. The back/forward arrows and
        ' the links in the text reach topics this way.
        Dim topic As String

        ' The HelpID field set by CheckHelpIndex may still carry a "|" topic suffix, which is
        ' split off here.
        If HelpID.Contains("|") Then
            HelpID = GetSplit(0, HelpID, "|")
            topic = GetSplit(1, HelpID, "|")
        Else
            topic = HelpID
        End If

        ' An empty name reopens the current topic, or the "Menu" file on the first call.
        If helpName = "" Then
            If CurrentHelpName <> "" Then
                helpName = CurrentHelpName
            Else
                helpName = "Menu"
            End If
        End If

        CurrentHelpName = helpName
        filePath = GetHelpFilePath(helpName)

        ActiveHelpFile = filePath
        ' Only forward navigation adds an entry. Back and forward clicks pass False, so the
        ' history array is left as it is.
        If historyForward Then SetHistoryForward(helpName)
        SetHistoryArrows()

        ' Every help file name ends in ".rtf" (see GetHelpFilePath), so the first line decides the
        ' loader. A file that starts with neither header loads nothing, and the previous page
        ' stays on screen.
        Using sr As StreamReader = New StreamReader(filePath)
            Dim firstLine As String = sr.ReadLine()
            ' LoadHTMLHelp reads the file from the filePath field set just above, so that
            ' assignment must come first.
            If firstLine.StartsWith("<HTML>") Then
                LoadHTMLHelp(helpName, topic)
            ElseIf firstLine.StartsWith("{\rtf1\") Then
                LoadRTFHelp(helpName, topic)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Main entry point for Db help contents. Call from page,
    ''' 
    ''' </summary>
    ''' <param name="helpID">ID of help record to show</param>
    ''' <param name="historyForward">TRUE adds target ID to history stack</param>
    ''' <remarks></remarks>
    Public Sub ShowHelp_FromDB(Optional helpID As String = "", Optional historyForward As Boolean = False)
        ' Main database lookup path. It normalises helpID into a record ID and a topic, falls back
        ' to the Not Available record, and picks the RTF or HTML loader from the record's header.
        ' Example: "Main|Pumps|P1" splits into [Main, Pumps, P1], giving helpID "P1" and topic
        ' "Pumps". "Flow-F2" gives helpID "F2" and topic "Flow".
        Dim topic As String = ""
        Dim helpRecord As DbHelp

        ' These two IDs clear the HelpID field and show no new content.
        If helpID = "EditRacks" Or helpID = "DragRacks" Then
            Me.HelpID = ""
        Else
            'If then Else (Not case) appears to be faster than SELECT CASE for string values
            'For strings the framework does a full string compare for each CASE value. 
            'For values of type Integer, SELECT CASE seems to perform better than ordered

            If IsNothing(helpID) OrElse helpID = String.Empty Then
                helpID = HELP_NOT_AVAILABLE 'No Help Index specified
            ElseIf helpID.Contains("|") Then '8 is <Type> then 9 is ID
                ' A trailing colon before a pipe is dropped, so "Wash:|X" splits as "Wash|X".
                If helpID.Contains(":|") Then helpID = helpID.Replace(":|", "|")
                If helpID.Contains("µSPEed Tool Wash Settings") Then
                    If helpID.Contains("(Pre Aspirate)") Then helpID = helpID.Replace(" (Pre Aspirate)", "")
                    If helpID.Contains("(Pre Park)") Then helpID = helpID.Replace(" (Pre Park)", "")
                End If
                Dim helplist() As String = helpID.Split("|"c)
                ' The Main/Header check runs first and replaces helpID with a piece that has no
                ' pipe, so the "|Vars"/"|TaskList" check below cannot match the same value a
                ' second time. Example: "Grp|V1|Vars" gives helpID "V1" and topic "Vars".
                If helpID.Contains("Main|") Or helpID.Contains("Header|") Then
                    helpID = helplist(helplist.Count - 1)
                    topic = helplist(helplist.Count - 2)
                End If
                If helpID.Contains("|Vars") Or helpID.Contains("|TaskList") Then
                    helpID = helplist(helplist.Count - 2)
                    topic = helplist(helplist.Count - 1)
                End If
            ElseIf helpID.Contains("-") Then '8 is <Enum type> then 9 is ID
                ' A dash form takes its last two pieces. Example: "A-B-C" gives helpID "C" and
                ' topic "B".
                Dim helpProps() As String = helpID.Split("-"c)
                helpID = helpProps(helpProps.Count - 1)
                topic = helpProps(helpProps.Count - 2)
            End If

            If topic = "" Then topic = helpID

            'Verify what we have next (helpID) is valid.
            If HelpData.UofW.Help.Contains(helpID) = False Then
                'If protocol defined by User, use Name as help ID, else use ID to help ID.
                'Bad FI software possibly.  Do not just show an error and not assist user.
                topic = helpID
                ' The unmatched ID is kept as the topic, so the Not Available text can name the
                ' subject it could not find.
                helpID = HELP_NOT_AVAILABLE
            End If

            'If requested helpName doesn't exist use what we have.
            If helpID = "" Or helpID = HELP_NOT_AVAILABLE Then
                ' If a topic is already on screen, its name replaces Not Available, so a bad ID
                ' re-shows the current page instead of an error.
                If CurrentHelpName <> "" Then helpID = CurrentHelpName
            End If

            CurrentHelpName = helpID
            ' ActiveHelpFile gets the filePath left by the last file or RTF load. This path does
            ' not recompute it.
            helpRecord = HelpData.UofW.Help.GetSingle(helpID)

            ActiveHelpFile = filePath
            If historyForward Then SetHistoryForward(helpID)
            SetHistoryArrows()

            ' The record bytes are decoded as ASCII. Non-ASCII bytes become "?", which LoadRTFHelp
            ' maps back to "µ".
            If (Not IsNothing(helpRecord)) AndAlso (helpRecord.HelpData.Count > 0) Then
                Dim helpData As String = System.Text.Encoding.ASCII.GetString(helpRecord.HelpData)
                If helpData.StartsWith("{\rtf1\") Then
                    LoadRTFHelp(helpID, topic, helpData)
                ElseIf helpData.StartsWith("<HTML>") Then
                    LoadHTMLHelp(helpID, topic, helpData)
                End If
            Else
                ' With no record, the Not Available record's text is shown. Also reached when the
                ' record holds no data. The empty string makes LoadRTFHelp load "Not Available.rtf"
                ' from the help folder instead of DB text.
                If IsNothing(helpRecord) Then helpRecord = Data.HelpData.UofW.Help.GetSingle(HELP_NOT_AVAILABLE)
                Dim helpData As String = System.Text.Encoding.ASCII.GetString(helpRecord.HelpData)
                LoadRTFHelp(HELP_NOT_AVAILABLE, topic, helpData)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the firmware read on the caller's thread, which can block for several serial attempts.
    ''' The result is "main:sub|serial", and a timed-out read leaves the version part as it was.
    ''' </summary>
    Public Function GetFirmwareVersionAndSerialNumber() As String
        GetFirmwareData()
        Return firmwareVersion & "|" & serialNumber
    End Function

    ''' <summary>
    ''' Runs on the worker thread started for the About page. It tries up to four failed serial
    ''' reads, then stores the results in the fields that UpdateFirmwareAndSerialDisplay reads.
    ''' </summary>
    Private Sub GetFirmwareData()
        Dim intReturn As Int32

        intReturn = daltaRaSampler.Instance.Connect(False, True, False)

        Dim firmwareMainNotReady As Boolean = True
        Dim firmwareSubNotReady As Boolean = True
        Dim loadFwData As String = String.Empty
        Dim subRomFwData As String = String.Empty

        Dim counter As Integer = 0
        Dim firmwareTimeout As Boolean = False

        ' Both readings are requested again on every pass. A "not ready" flag, once cleared, stays
        ' cleared. Each failed reading adds 1 to counter, so two passes where both fail (counter
        ' 2, then 4) end in a timeout.
        Do
            loadFwData = daltaRaSampler.Instance.GetFirmwareInfo(1)

            ' Port-closed, empty, exception, not-connected and fail-count replies all count as
            ' failures, and the value is blanked so it is never stored.
            If (loadFwData = "Serial Port Closed" OrElse loadFwData = "" OrElse loadFwData.Contains("[EXCEPTION]") OrElse loadFwData.Contains("Open but not connected")) OrElse
              loadFwData.Contains("Fail Count:") Then
                counter += 1
                loadFwData = String.Empty
            Else
                firmwareMainNotReady = False
            End If

            subRomFwData = daltaRaSampler.Instance.GetFirmwareInfo(2)

            If (subRomFwData = "Serial Port Closed" OrElse subRomFwData = "" OrElse subRomFwData.Contains("[EXCEPTION]") OrElse subRomFwData.Contains("Open but not connected")) OrElse
                subRomFwData.Contains("Fail Count:") Then
                counter += 1
                subRomFwData = String.Empty
            Else
                firmwareSubNotReady = False
            End If

            If Not firmwareMainNotReady AndAlso
                   Not firmwareSubNotReady Then
                Exit Do
            End If

            If counter > 3 Then
                firmwareTimeout = True
                Exit Do
            End If

            ' Short pause between passes, so the device is not polled in a tight loop.
            Threading.Thread.Sleep(10)

        Loop

        ' The serial number is read only after both firmware readings succeed. On timeout,
        ' firmwareVersion keeps its previous value, which starts empty.
        If firmwareTimeout = False Then
            serialNumber = daltaRaSampler.Instance.GetInstrumentSerialNumber()
            firmwareVersion = loadFwData & ":" & subRomFwData
        End If

        If serialNumber = String.Empty Then serialNumber = HELP_NOT_AVAILABLE

        ' Set even after a timeout, so the polling timer always stops and the page always leaves
        ' its "Retrieving..." state.
        haveFirmwareData = True
    End Sub

    ''' <summary>
    ''' Replaces the first occurrence of tagName in the rich-text control with selectedText.
    ''' Precondition: the tag must be in the text. Find returns -1 otherwise, and SelectionStart
    ''' does not accept -1.
    ''' </summary>
    Private Sub SetDialogSelectedTextFor(tagName As String, selectedText As String)
        Dim indexOfTag As Integer = mRtfDialog.Find(tagName)
        With mRtfDialog
            .SelectionStart = indexOfTag
            .SelectionLength = tagName.Length
            .SelectedText = selectedText
        End With
    End Sub

    ''' <summary>
    ''' Runs on the UI thread once the firmware data is ready. The tags were already overwritten
    ''' with "Retrieving...", so the control is rebuilt and the About record reloaded fresh to get
    ''' the tags back before filling in the real values.
    ''' </summary>
    Private Sub UpdateFirmwareAndSerialDisplay()
        Dim aboutHelp As DbHelp
        Dim helpData As String
        Dim firmwareMain As String
        Dim firmwareSub As String

        ' The old control is unhooked before disposal, so its scroll, link and resize events
        ' cannot reach this form after it is gone.
        If mRtfDialog.Text.Length > 0 Then
            RemoveHandler mRtfDialog.ScrollValue, AddressOf Changescroll
            RemoveHandler mRtfDialog.LinkClicked, AddressOf LinkClicked
            RemoveHandler mRtfDialog.ContentsResized, AddressOf Dialog_ContentsResized
            SafeDispose(mRtfDialog)
        End If

        ' Same setup as in LoadRTFHelp, except the top is inset by the viewport's corner radius.
        mRtfDialog = New RTFForm
        With mRtfDialog
            .Parent = HelpScroller
            .BorderStyle = BorderStyle.None
            .BackColor = Color.LightYellow
            .ForeColor = Color.FromArgb(10, 10, 40)
            .Dock = DockStyle.None
            .Top = HelpScroller.Corners.All
            .Left = 0
            .Width = HelpScroller.Width - .Left
            .Height = HelpScroller.Height - (.Top * 2)
            .Multiline = True
            .ScrollBars = RichTextBoxScrollBars.Vertical
            .ReadOnly = True
            .Visible = True
            .SelectionProtected = True
            .BackColor = Color.WhiteSmoke
            .ForeColor = Color.Black
            .BringToFront()
            AddHandler .ScrollValue, AddressOf Changescroll
            AddHandler .LinkClicked, AddressOf LinkClicked
            AddHandler .ContentsResized, AddressOf Dialog_ContentsResized
        End With
        mRtfDialog.ZoomFactor = 1.0

        mRtfDialog.Height = HelpScroller.Height
        mRtfDialog.SettingUp = True

        mRtfDialog.Clear()

        ' Assumes the About record exists. A missing record would fail on its HelpData.
        aboutHelp = Data.HelpData.UofW.Help.GetSingle(HELP_ABOUT)
        helpData = System.Text.Encoding.ASCII.GetString(aboutHelp.HelpData)
        mRtfDialog.Rtf = helpData
        aboutHelp = Nothing

        ' A serial number containing "-2147" is shown as Not Available.
        Dim valid As Boolean = Not serialNumber.Contains("-2147")
        If valid = False Then serialNumber = HELP_NOT_AVAILABLE

        firmwareMain = HELP_NOT_AVAILABLE
        firmwareSub = HELP_NOT_AVAILABLE
        ' firmwareVersion is "main:sub" from GetFirmwareData. Example: "1.20:3.05" gives main
        ' "1.20" and sub "3.05". An empty value after a timeout has no colon, so both stay Not
        ' Available.
        Dim fwVersions As Boolean = firmwareVersion.Contains(":")

        If fwVersions = True Then
            firmwareMain = firmwareVersion.Split(":"c)(0)
            firmwareSub = firmwareVersion.Split(":"c)(1)

            Dim fwReturn As Boolean = firmwareMain = String.Empty
            If fwReturn = True Then firmwareMain = "Not Avaliable"

            fwReturn = firmwareSub = String.Empty
            If fwReturn = True Then firmwareSub = "Not Avaliable"
        End If

        ' All tags are replaced before InsertTextLink, because link parsing works on the final
        ' text.
        SetDialogSelectedTextFor("<SoftwareVersion>", softwareVersion)
        SetDialogSelectedTextFor("<FirmwareVersionMain>", firmwareMain)
        SetDialogSelectedTextFor("<FirmwareVersionSub>", firmwareSub)
        SetDialogSelectedTextFor("<SerialNo>", serialNumber)
        SetDialogSelectedTextFor("<year>", Convert.ToString(Date.Now.Year))

        InsertTextLink()
        mRtfDialog.Visible = True
        DialogZoom()
        mRtfDialog.Top = 0
        SetArrows()
        mRtfDialog.SettingUp = False
        SetZoombuts()
        mRtfDialog.Refresh()
    End Sub

    Private Sub pollForFirmwareAndSerial(ByVal state As [Object])
        ' Called by the timer every 125 ms on a pool thread. Until the worker sets the flag, it
        ' returns at once.
        If haveFirmwareData = False Then Return

        ' The timer is disposed before the display work so it stops firing. BeginInvoke queues the
        ' redraw on the UI thread, because the rich-text control must not be touched from the pool
        ' thread.
        SafeDispose(stateTimer)
        Dim data As String = CType(state, String)

        If InvokeRequired Then
            Dim d As New MethodInvoker(AddressOf UpdateFirmwareAndSerialDisplay)
            BeginInvoke(d)
        Else
            UpdateFirmwareAndSerialDisplay()
        End If
    End Sub

    ''' <summary>
    ''' Replaces the content with a new rich-text control inside HelpScroller. Non-empty helpData is
    ''' used as RTF text; an empty one loads the ".rtf" file named after HelpID. Special cases:
    ''' About starts the firmware fetch, and Not Available fills in the missing topic's name.
    ''' </summary>
    Private Sub LoadRTFHelp(HelpID As String, topic As String, Optional helpData As String = "")

        ' filePath is set even when helpData is supplied. Later calls such as LoadHTMLHelp from
        ' ShowHelp_FromFile read this field.
        filePath = GetHelpFilePath(HelpID)

        ' Only one viewer is used at a time. The browser is hidden and released, so SetArrows,
        ' DialogZoom and SetZoombuts act on the RTF control again.
        If Not IsNothing(mWebBrowser) Then
            mWebBrowser.Hide()
            mWebBrowser = Nothing
        End If
        mRtfDialog = New RTFForm
        With mRtfDialog
            .Parent = HelpScroller
            .BorderStyle = BorderStyle.None
            .Dock = DockStyle.None
            .Top = 0
            .Left = 0
            .Width = HelpScroller.Width - (.Left * 2)
            .Height = HelpScroller.Height - (.Top * 2)
            .Multiline = True
            .ScrollBars = RichTextBoxScrollBars.Vertical
            .ReadOnly = True
            .Visible = True
            .SelectionProtected = True
            .BackColor = Color.White
            .ForeColor = Color.Black
            .BringToFront()
            AddHandler .ScrollValue, AddressOf Changescroll
            AddHandler .LinkClicked, AddressOf LinkClicked
            AddHandler .ContentsResized, AddressOf Dialog_ContentsResized
        End With
        Try
            mRtfDialog.ZoomFactor = 1.0
            mRtfDialog.SettingUp = True     'disable wordwrap to prevent calling DialogZoom twice, 
            Try
                mRtfDialog.Clear()
                ' Database text wins over the file. An empty string means no record data, so the
                ' file is loaded instead.
                If helpData <> String.Empty Then
                    mRtfDialog.Rtf = helpData
                    mRtfDialog.Rtf = mRtfDialog.Rtf.Replace("?", "µ")  'Does not exist in rich text, must be replaced
                Else
                    ' LoadFile throws if the file is missing. The exception is logged by the inner
                    ' Catch, and the page stays blank.
                    mRtfDialog.LoadFile(filePath, RichTextBoxStreamType.RichText)
                End If

                ' Version is filled in at once, while the three device values show "Retrieving..."
                ' until the background read completes.
                If HelpID = HELP_ABOUT Then
                    Dim executingAssembly = Reflection.Assembly.GetExecutingAssembly()
                    softwareVersion = AppGlobals.GetSoftwareVersion(executingAssembly, AppGlobals.softwareVersionCustomString, True)
                    SetDialogSelectedTextFor("<SoftwareVersion>", softwareVersion)

                    SetDialogSelectedTextFor("<FirmwareVersionMain>", "Retrieving...")
                    SetDialogSelectedTextFor("<FirmwareVersionSub>", "Retrieving...")
                    SetDialogSelectedTextFor("<SerialNo>", "Retrieving...")
                    ' Due time 0 starts polling at once, then every 125 ms until
                    ' pollForFirmwareAndSerial sees the data is ready.
                    stateTimer = New Threading.Timer(AddressOf pollForFirmwareAndSerial, Nothing, 0, 125)
                    ' The worker fills the firmware fields. The timer above only watches
                    ' haveFirmwareData, so the two can start in either order.
                    firmwareThread = CommonMethods.CreateThread(AddressOf GetFirmwareData, "GetFirmwareData", True, Threading.ThreadPriority.Normal, True)
                    firmwareThread.Start()
                ElseIf HelpID = HELP_NOT_AVAILABLE Then
                    ' The Not Available text names the missing subject through a <<CATEGORY>> tag.
                    If mRtfDialog.Rtf.Contains("<<CATEGORY>>") Then
                        Dim newTopic As String
                        If topic = String.Empty Then
                            newTopic = "The Selected Topic"
                        Else
                            newTopic = topic
                        End If
                        ' With no topic, the error header and the "not available" sentence are cut
                        ' out of the RTF, and the tag becomes "Help Not Found".
                        If topic = "" Then
                            topic = "Help Not Found"
                            mRtfDialog.Rtf = mRtfDialog.Rtf.Replace("\fs22 Help Error: \par", "")
                            mRtfDialog.Rtf = mRtfDialog.Rtf.Replace("\b0\fs20 Information on the above subject is not available. \par", "")
                        End If
                        mRtfDialog.Rtf = mRtfDialog.Rtf.Replace("<<CATEGORY>>", topic)
                    End If
                End If
                ' Turns [[...]] markers into links once all text replacements are done.
                InsertTextLink()
            Catch ex As Exception
                DebugHelper.WriteDebugError(ex)
            End Try
            ' DialogZoom applies the saved zoom after loading, because the load is done at
            ' ZoomFactor 1.0.
            mRtfDialog.Visible = True
            DialogZoom()
            mRtfDialog.Refresh()
            SetArrows()

            ' Up and down arrows are hidden here. Dialog_ContentsResized shows them again when the
            ' content grows taller than the viewport.
            UpArrow.Visible = False
            dwnArrow.Visible = False
            FwdArrow.Visible = False
            BackArrow.Visible = False
            mRtfDialog.SettingUp = False
            SetZoombuts()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub LoadHTMLHelp(helpId As String, topic As String, Optional helpData As String = "")
        ' The RTF control is hidden and dropped, so the scroll and zoom methods see no RTF control
        ' and disable their buttons.
        If Not IsNothing(mRtfDialog) Then
            mRtfDialog.Hide()
            mRtfDialog = Nothing
        End If
        mWebBrowser = New WebBrowser
        With mWebBrowser
            .Parent = HelpScroller
            .BackColor = Color.LightGreen
            .ForeColor = Color.FromArgb(10, 10, 40)
            .Dock = DockStyle.None
            .Top = 0
            .Left = 0
            .Width = HelpScroller.Width - .Left
            .Height = HelpScroller.Height - (.Top * 2)
            .Visible = True
            .BackColor = Color.WhiteSmoke
            .ForeColor = Color.Black
            .BringToFront()
        End With
        Try
            ' Database text is shown directly. Otherwise the file at filePath, set by the caller
            ' before this call, is read whole.
            If helpData <> String.Empty Then
                mWebBrowser.DocumentText = helpData
            Else
                Using sr As StreamReader = New StreamReader(filePath)
                    mWebBrowser.DocumentText = sr.ReadToEnd()
                End Using
            End If
            mWebBrowser.Visible = True
            ' DialogZoom, SetArrows and SetZoombuts find no RTF control here, so they only disable
            ' the zoom and scroll buttons.
            DialogZoom()
            mWebBrowser.Top = 0
            mWebBrowser.Refresh()
            SetArrows()
            SetZoombuts()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the path in the help folder for a topic name, always with ".rtf", even for HTML
    ''' content. Example: "Menu" gives HelpFolder\Menu.rtf. On an exception it logs the error and
    ''' returns an empty string.
    ''' </summary>
    Private Function GetHelpFilePath(fileName As String) As String
        Try
            Return Path.Combine(daltaRaSpecialFolders.HelpFolder, fileName & ".rtf")
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the name if its ".rtf" file exists in the help folder, and Not Available otherwise.
    ''' </summary>
    Private Function GetHelpFileName(fileName As String) As String
        If Microsoft.VisualBasic.FileIO.FileSystem.FileExists(GetHelpFilePath(fileName)) Then
            Return fileName
        End If

        Return HELP_NOT_AVAILABLE
    End Function

    ''' <summary>
    ''' Entry point that opens the help panel for an index. Order matters: CheckHelpIndex sets
    ''' HelpID for the audit entry, the Display methods build every control the loaders use, and
    ''' only then does ShowHelp_FromDB load content.
    ''' </summary>
    Public Sub LoadForm(HelpIndex As String, Optional ByVal DispType As Declarations.enumHelpType = enumHelpType.Normal)

        ' Double buffering and user painting cut flicker while the panel slides in.
        loading = True
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        'Set the Help ID index to look up in DB or file.
        CheckHelpIndex(HelpIndex, DispType)

        'Log time this form is opened to DB
        AuditTrailsModel.ReportAction("Close Record", HelpID, EnumAuditEventLabel.ViewHelp.ToString(), HelpID)

        ' The lime-green back color is made fully transparent, so only the rounded frame panels
        ' are drawn and the page shows through around their corners.
        SetSize_New(Me, False, True, True, False)
        Me.BackColor = Color.LimeGreen
        Me.TransparencyKey = Me.BackColor
        Me.Visible = False
        DisplayType = DispType
        ' SetHelpWidth sets the panel width to the configured percentage of the page width.
        gHelpSize = 2
        SetHelpWidth(gHelpSize)
        ZoomSetting = 1.0

        ' A logged-in user's saved size and zoom replace the defaults set just above.
        If ActiveSession.User.Username <> "" Then
            gHelpSize = ActiveSession.User.HelpSize
            ZoomSetting = ActiveSession.User.HelpZoom
        End If

        AppearDirection = Declarations.eEntryMode.FromRight
        ' Layout is built only while no rich-text control exists, that is, on the first load of
        ' this form.
        If IsNothing(mRtfDialog) Then
            ' Normal and page help slide in from the right edge of the page. The other types sit
            ' beside their editor panel and are sized to the space left of it.
            If (DisplayType = Declarations.enumHelpType.Normal) Or (DisplayType = Declarations.enumHelpType.Page) Then
                AppearDirection = Declarations.eEntryMode.FromRight
                DisplayHelp_Normal()
                HelpFrame.ColorFillSolid = Skin.Help.FrameColor
                HelpScrollerHolder.ColorFillSolid = Color.White
                HelpScroller.ColorFillSolid = Skin.Help.HelpPageBackColor
                Me.Opacity = 1.0
            ElseIf DisplayType = Declarations.enumHelpType.TaskList Then
                Dim TaskEditor As pnl_SimplePanel = we.pnlTaskEditor
                AppearDirection = Declarations.eEntryMode.FromRight
                DisplayHelp_Task(TaskEditor, GlobalForms.we.pnlTaskEditor.Left - Skin.Background.FramePos_left - sn(10))
                HelpFrame.ColorFillSolid = TaskEditor.ColorFillSolid
                HelpScrollerHolder.ColorFillSolid = Skin.Help.HelpPageBackColor
                HelpScroller.ColorFillSolid = Skin.Help.HelpPageBackColor
            ElseIf DisplayType = Declarations.enumHelpType.Vars Then
                Dim TaskEditor As pnl_SimplePanel = we.pnlVarsEditor
                AppearDirection = Declarations.eEntryMode.FromRight
                DisplayHelp_Task(TaskEditor, GlobalForms.we.pnlVarsEditor.Left - Skin.Background.FramePos_left - sn(10))
                HelpFrame.ColorFillSolid = TaskEditor.ColorFillSolid
                HelpScrollerHolder.ColorFillSolid = Skin.Help.HelpPageBackColor
                HelpScroller.ColorFillSolid = Skin.Help.HelpPageBackColor
            ElseIf DisplayType = Declarations.enumHelpType.Task Then
                Dim TaskEditor As pnl_SimplePanel = we.pnlVarsEditor
                AppearDirection = Declarations.eEntryMode.FromRight
                DisplayHelp_Task(TaskEditor, GlobalForms.we.pnlVarsEditor.Left - Skin.Background.FramePos_left - sn(10))
                HelpFrame.ColorFillSolid = TaskEditor.ColorFillSolid
                HelpFrame.BorderShow = True
                HelpScrollerHolder.ColorFillSolid = Skin.Help.HelpPageBackColor
                HelpScroller.ColorFillSolid = Skin.Help.HelpPageBackColor
            End If
        End If

        ' The original index is passed on, so ShowHelp_FromDB does its own parsing. True adds the
        ' first history entry, making SelHistory 0 and disabling the back arrow.
        ShowHelp_FromDB(HelpIndex, True)
        Help_ButMode = False
        HelpInfo_Active = True

    End Sub

    ''' <summary>
    ''' Sets the HelpID field from an index string, counting pipes to choose the piece. Examples:
    ''' "Pump|Normal" has one pipe, so HelpID is "Pump". "Cat|Type|ID" has two pipes, so HelpID is
    ''' "ID". "Name &lt;int&gt;" becomes "Name".
    ''' </summary>
    Public Sub CheckHelpIndex(ByRef helpIndex As String, dispType As enumHelpType)
        If (Not IsNothing(helpIndex)) AndAlso helpIndex.Contains("|") Then
            Dim pipes As Integer = 0

            For i As Integer = 0 To helpIndex.Length - 1
                If helpIndex(i) = "|" Then pipes += 1
            Next

            ' With one pipe, the second piece is tried as a display type. If it does not parse and
            ' the first piece is not a known record, the second piece is used as the ID instead.
            If pipes = 1 Then '8 is <Enum type> then 9 is ID 
                HelpID = GetSplit(0, helpIndex, "|")

                Try
                    Dim enumString As String = GetSplit(1, helpIndex, "|")
                    ' dispType is passed by value, so a parsed type does not reach the caller.
                    dispType = CType([Enum].Parse(GetType(enumHelpType), enumString), enumHelpType)
                Catch ex As Exception
                    Dim helpItem As DbHelp = HelpData.UofW.Help.GetSingle(HelpID)
                    If IsNothing(helpItem) Then
                        HelpID = GetSplit(1, helpIndex, "|")
                    End If
                End Try
            ElseIf pipes = 2 Then '8 is <TaskCategory> then 9 is <Type> then 10 is ID 

                ' With three or more pipes, index pipes is the last element. Example: "A|B|C|D"
                ' has 3 pipes, so HelpID is "D".
                HelpID = GetSplit(2, helpIndex, "|")
            Else
                Dim helpValues() As String = helpIndex.Split("|"c)
                HelpID = helpValues(pipes)
            End If
        Else
            If Not IsNothing(helpIndex) Then
                ' "Type-ID" gives "ID". The index is used whole when it has neither a pipe nor a
                ' dash.
                If helpIndex.Contains("-") Then '8 is <Enum type> then 9 is ID
                    HelpID = GetSplit(1, helpIndex, "-")
                Else
                    HelpID = helpIndex
                End If
            End If
        End If

        If Not IsNothing(helpIndex) Then
            ' A trailing "<...>" part is cut off and the rest trimmed. Example: "Speed <mm/s>"
            ' becomes "Speed".
            If HelpID.Contains("<") And HelpID.Contains(">") Then HelpID = HelpID.Split("<"c)(0).Trim
        End If

    End Sub
    Public Function GetHelpID() As String
        Return HelpID
    End Function
    ''' <summary>
    ''' Turns each [[text]] marker in the rich-text control into a link, up to 199 markers. Find
    ''' moves past each converted marker, so a fixed loop count bounds the work even if a marker is
    ''' never consumed.
    ''' </summary>
    Public Sub InsertTextLink()
        Dim tmp As Integer
        For tmp = 1 To 199
            Dim FirstLinkPos As Integer = mRtfDialog.Find("[[")
            Dim SecondLinkPos As Integer
            ' Find returns -1 when no "[[" is left, which ends the loop. A marker at position 0
            ' also ends it.
            If FirstLinkPos > 0 And FirstLinkPos <> Len(Me.Text) Then
                SecondLinkPos = mRtfDialog.Find("]]")
            Else
                Exit For
            End If

            With mRtfDialog
                .SelectionStart = FirstLinkPos
                ' Selects from "[[" through "]]". The +2 covers the closing brackets.
                .SelectionLength = SecondLinkPos - FirstLinkPos + 2
            End With

            Dim strLink As String
            strLink = mRtfDialog.SelectedText
            strLink = Replace(strLink, "[[", "")
            strLink = Replace(strLink, "]]", "")

            If FirstLinkPos > 0 And SecondLinkPos > 0 Then
                If InStr(strLink, "#") > 0 Then
                    Dim NewLinkList() As String = Split(strLink, "#")
                    ' "[[a#b]]" gives InsertLink(a, b, ...). "[[a#b#c]]" gives InsertLink(c, a,
                    ' ...). With no "#", the text itself is passed with the marker position.
                    If NewLinkList.Count = 3 Then
                        mRtfDialog.InsertLink(NewLinkList(2), NewLinkList(0), FirstLinkPos, "HELP")
                    Else
                        mRtfDialog.InsertLink(NewLinkList(0), NewLinkList(1), FirstLinkPos, "HELP")
                    End If
                Else
                    mRtfDialog.InsertLink(strLink, FirstLinkPos.ToString, "HELP")
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Puts a new entry after the one on screen and makes it the last reachable entry, which
    ''' discards any forward entries. Example: entries A,B,C with B on screen; opening D gives
    ''' A,B,D, and C is no longer reachable.
    ''' </summary>
    Private Sub SetHistoryForward(HelpIndex As String)
        HistoryIndex = SelHistory + 1
        History(HistoryIndex) = HelpIndex
        SelHistory = HistoryIndex
    End Sub

    ''' <summary>
    ''' Rounds the two corners that face into the page, radius 20 before scaling. Example: from the
    ''' right, the left corners are rounded and the right ones are square. Other entry modes leave
    ''' the corners as constructed.
    ''' </summary>
    Private Function getcorners() As CornersProperty
        getcorners = New CornersProperty
        Dim Radius As Integer = 20
        With getcorners
            Select Case AppearDirection
                Case eEntryMode.FromLeft
                    .LowerLeft = sn(0)
                    .LowerRight = sn(Radius)
                    .UpperLeft = sn(0)
                    .UpperRight = sn(Radius)
                Case eEntryMode.FromRight
                    .LowerLeft = sn(Radius)
                    .LowerRight = sn(0)
                    .UpperLeft = sn(Radius)
                    .UpperRight = sn(0)
            End Select
        End With
    End Function

    ''' <summary>
    ''' Sizes the panel to the page frame height and the configured width, and parks it just off the
    ''' chosen page edge for ShowMe to slide in. The frame is created once; later calls only rebuild
    ''' the shared controls.
    ''' </summary>
    Public Sub DisplayHelp_Normal()
        Dim yBase As Integer
        Dim CornerValue As Integer
        HelpTopLeft = Skin.Background.FramePos_top + 1
        NonEdgeEntry = False
        Me.Height = (Skin.Background.FrameSize_Height) - 2
        Me.Width = HelpPgWidth
        Me.Top = HelpTopLeft

        If IsNothing(HelpFrame) Then
            HelpFrame = New pnl_SimplePanel
            With HelpFrame
                .Parent = Me
                Set_SimplePanel_New(HelpFrame)

                .BackColor = Color.Transparent
                .BorderWidth = sn(1)
                .BorderShow = True

                .ColorFillSolid = Color.Red
                .BorderFillBlend = New DaltaraControlClass({Color.RoyalBlue, Color.DarkBlue}, {0.0F, 1.0F})
                .BorderFillBlend = New DaltaraControlClass({Color.Black, Color.Black}, {0.0F, 1.0F})

                .Corners = getcorners()


                .Text = "" 'because the corners are wrong, must remove the text
                .ForeColor = Color.Black

                Select Case AppearDirection
                    Case eEntryMode.FromLeft
                        FormTop = HelpTopLeft
                        FormLeft = 0 - Me.Width
                    Case eEntryMode.FromRight
                        FormTop = HelpTopLeft
                        ' Placed at the right edge of the page, so the whole form starts
                        ' off-screen to the right.
                        FormLeft = frmPageWidth
                End Select
                Me.Left = FormLeft
                .Width = Me.Width
                .Height = Me.Height
                .Top = 0
                .Left = 0

            End With
            DisplayCommonForm(True)
        Else
            DisplayCommonForm(False)
        End If
    End Sub

    ''' <summary>
    ''' Docks the form to the left of a partner editor panel, matching its height and colors. The
    ''' frame starts at Left = Me.Width, just outside the form's right edge, so ShowMe slides the
    ''' frame across a fixed form. Example: partner Left 600 and width 500 give form Left 100.
    ''' </summary>
    Public Sub DisplayHelp_Task(partner As pnl_SimplePanel, width As Integer)
        Dim yBase As Integer
        Dim CornerValue As Integer
        HelpTopLeft = sn(50)
        NonEdgeEntry = True
        If IsNothing(HelpFrame) Then
            HelpFrame = New pnl_SimplePanel
            With HelpFrame
                .Parent = Me
                Set_SimplePanel_New(HelpFrame)
                .BackColor = Color.Transparent
                .BorderWidth = sn(3)
                .BorderShow = True

                .ColorFillSolid = partner.ColorFillSolid
                .BorderFillBlend = partner.BorderFillBlend
                .Corners = getcorners()


                .Text = "" 'because the corners are wrong, must remove the text

                FormTop = partner.Top + partner.Corners.All
                Me.Top = FormTop
                Me.Width = width
                FormLeft = partner.Left - Me.Width
                Me.Left = FormLeft
                Me.Height = partner.Height - (partner.Corners.All * 2)

                ' The frame is 2 wider than the form and starts 1 above it, so its border is
                ' clipped at the form edges.
                .Top = -1
                .Left = Me.Width
                .Height = Me.Height
                .Width = Me.Width + 2
            End With
            DisplayCommonForm(True)
        Else
            DisplayCommonForm(False)
        End If
    End Sub

    ''' <summary>
    ''' Builds the controls shared by all display types. ContLoad True creates the right-hand zoom
    ''' strip and the viewport panels. Each call creates new scroll and history arrow buttons, while
    ''' the zoom strip and exit button are made only once.
    ''' </summary>
    Private Sub DisplayCommonForm(ContLoad As Boolean)
        Dim k As Integer

        If ContLoad = True Then
            ZoomHolder = New pnl_SimplePanel
            With ZoomHolder
                .Parent = HelpFrame
                Set_SimplePanel_New(ZoomHolder)
                .BorderShow = False
                .Width = sn(40)
                ' ZoomHolder is a 40-wide strip on the right edge of the frame, below the 39-high
                ' header band.
                .Left = (HelpFrame.Width) - .Width
                .Top = sn(39)
                .Height = HelpFrame.Height - .Top - sn(25)
                .ColorFillSolid = Color.Transparent
                .Enabled = True
            End With

            HelpScrollerHolder = New pnl_SimplePanel
            With HelpScrollerHolder
                .Parent = HelpFrame
                Set_SimplePanel_New(HelpScrollerHolder)
                .ColorFillSolid = Skin.Help.PanelColor
                .BorderShow = True
                ' The viewport panel is rounded except at the upper right, where it meets the zoom
                ' strip.
                .Corners.All = Skin.Help.PanelCornerRadius
                .Corners.UpperRight = 0
                .Top = sn(40)
                .Left = sn(20)
                .Width = HelpFrame.Width - .Left - sn(40)
                .Height = HelpFrame.Height - .Top - sn(25)
            End With

            HelpScroller = New pnl_SimplePanel
            With HelpScroller
                .Parent = HelpScrollerHolder
                Set_SimplePanel_New(HelpScroller)
                .ColorFillSolid = Skin.Help.PanelColor
                .BorderShow = True
                .Corners.All = 0
                ' HelpScroller is inset on every side by a third of the holder's corner radius.
                ' Example: radius 30 gives an inset of 10, so content stays clear of the rounded
                ' corners.
                .Top = HelpScrollerHolder.Corners.UpperLeft / 3
                .Left = .Top
                .Width = HelpScrollerHolder.Width - (.Left * 2)
                .Height = HelpScrollerHolder.Height - (.Top * 2)
            End With
        End If

        'help page scrolling control
        UpArrow = New but_IndentedRound
        With UpArrow
            .Parent = ZoomHolder
            Set_ArrowButton_New(UpArrow, ButtonDirection.Up)
            .Height = sn(35)
            .CanLock = False
            .Width = sn(35)
            ' The up arrow is centered in the zoom strip, and the down arrow sits 20 below it.
            .Left = (ZoomHolder.Width / 2) - (.Width / 2)
            .Top = (ZoomHolder.Height / 2) - (.Height / 2)
            .Enabled = False
            ' The up arrow runs DwnArrow_Click, which moves the text toward its start. The down
            ' arrow runs UpArrow_Click, which moves it toward the end.
            AddHandler .ButCLick, AddressOf DwnArrow_Click
        End With

        dwnArrow = New but_IndentedRound
        With dwnArrow
            .Parent = ZoomHolder
            Set_ArrowButton_New(dwnArrow, ButtonDirection.Down)
            .CanLock = False
            .Height = sn(35)
            .Width = sn(35)
            .Left = (ZoomHolder.Width / 2) - (.Width / 2)
            .Top = (UpArrow.Top + UpArrow.Height) + sn(20)
            .Enabled = False
            AddHandler .ButCLick, AddressOf UpArrow_Click
        End With

        'help zoom control
        Dim TextCont As String
        Dim Margin As Int16

        ' Zoom Holder
        If pnlBut_Zoom Is Nothing Then
            pnlBut_Zoom = New pnl_SimplePanel
            With pnlBut_Zoom
                .Parent = ZoomHolder
                Set_SimplePanel_New(pnlBut_Zoom)

                .ColorFillSolid = Color.Transparent
                .BorderShow = False

                .TextMargin = New Padding(0)
                .TextAlign = System.Drawing.ContentAlignment.TopCenter

                .Height = sn(150)
                .Width = sn(36)

                Dim fontName As String = "Arial Narrow"
                ' Picks the largest font size at which "Zoom" fits the 36-wide panel.
                .Font = eFont.Font(fontName, FontSize_ToFit(pnlBut_Zoom, pnlBut_Zoom.TextMargin, "Zoom", 4, 30, -1, -1), FontStyle.Regular)

                .Top = 0
                .Left = 0

                .Text = "Zoom"
                .Enabled = True
            End With

            '-----Function scroll control
            but_Zoom(0) = "33,1,+,N"
            ' ButZoom_click selects its action by button text, so "+", "1:1" and "_" in these
            ' specs must match the cases there.
            but_Zoom(1) = "34,0,1:1,N"
            but_Zoom(2) = "33,0,_,N"

            CreateVerticalFunctionStrip_New(pnlBut_Zoom, but_Zoom, ButZoom, Declarations.MeasureType.Percentage, 0, 2, 0, 0, 0, 0)

            With ButZoom(0)
                .Font = eFont.Font("Arial", sn(20), FontStyle.Regular)
                .TextAlign = System.Drawing.ContentAlignment.BottomCenter
                .Corners.UpperLeft = 0
                .Corners.LowerLeft = 0
                .TextMargin = New Padding(0, sn(5), 0, 0)
            End With
            With ButZoom(1)
                .Font = eFont.Font("Arial", sn(12), FontStyle.Regular)
                .TextAlign = System.Drawing.ContentAlignment.TopCenter
                .TextMargin = New Padding(0, sn(10), 0, 0)
            End With
            With ButZoom(2)
                .Font = eFont.Font("Arial", sn(20), FontStyle.Regular)
                .TextAlign = System.Drawing.ContentAlignment.TopCenter
                .Corners.UpperLeft = 0
                .Corners.LowerLeft = 0
                .TextMargin = New Padding(0, 0, 0, sn(10))
            End With

            'special zoom functions
            For k = 0 To 2
                AddHandler Me.ButZoom(k).ButCLick, AddressOf ButZoom_click
                With ButZoom(k)
                    ' Tags 1 to 3 follow the button order: plus, reset, minus.
                    .Tag = k + 1
                    .AuthTask = daltaRa.Common.EnumPermission.None
                    .Style = but_SimpleButton.eStyle.Task
                    .ScrollPause = 200
                    .ScrollAccelRate = 20
                    .ForeColor = Color.White
                    .BorderWidth = sn(1)
                    .BorderShow = True
                    .FillType = but_SimpleButton.eFillType.Solid
                    .ColorFillSolid = Color.WhiteSmoke
                    .ForeColor = Color.Black
                    .DisabledTextCol = Skin.DisabledColor
                    .DisBorderFillBlend = Skin.Panels.PanelBorderBlendDark
                    .BorderFillBlend = Skin.Panels.PanelBorderBlendDark
                End With
            Next

        End If

        'Back navigation
        BackArrow = New but_IndentedRound
        With BackArrow
            .Parent = HelpFrame
            Set_ArrowButton_New(BackArrow, ButtonDirection.Left)
            .ScrollPause = 500
            .Width = sn(30)
            .Height = sn(30)
            .Left = sn(20)
            ' Arrows are centered in the band above the viewport panel. Example: holder Top 40
            ' puts their centers at 20.
            .Top = (HelpScrollerHolder.Top / 2) - (.Height / 2)
            .Enabled = False
            .CanLock = False
            AddHandler .ButCLick, AddressOf BackArrow_Click
        End With

        'Forward navigation
        FwdArrow = New but_IndentedRound
        With FwdArrow
            .Parent = HelpFrame

            Set_ArrowButton_New(FwdArrow, ButtonDirection.Right)
            .ScrollPause = 500
            .Width = sn(30)
            .Height = sn(30)
            .Left = BackArrow.Left + BackArrow.Width + sn(20)
            .CanLock = False
            .Enabled = False
            .Top = BackArrow.Top
            AddHandler .ButCLick, AddressOf FwdArrow_Click
        End With

        ' Normal help puts the exit button at the frame's right edge. Editor-side types place it
        ' at the viewport's right edge and add a Print button beside it.
        If DisplayType = Declarations.enumHelpType.Normal Then
            'Close Button
            If ButExit Is Nothing Then
                ButExit = New but_SimpleButton
                With ButExit
                    .Parent = HelpFrame
                    .Tag = 0
                    .Height = sn(24)
                    Set_SimpleButton_New(ButExit, Color.Red)
                    .BorderWidth = sn(1)
                    .Width = sn(24)
                    .Left = HelpFrame.Width - .Width - sn(5)
                    .Top = (HelpScrollerHolder.Top / 2) - (.Height / 2)
                    .ColorFillSolid = Color.Red
                    .Text = "X"
                    .CanLock = False
                    .ForeColor = Color.White
                    .Font = eFont.Font("System", 20, FontStyle.Bold)
                    .TextAlign = ContentAlignment.MiddleCenter
                    .TextMargin = New Padding(2, 5, 0, 0)
                    AddHandler Me.ButExit.ButCLick, AddressOf EndBut_Click
                End With
            End If
        Else
            'Close Button
            If ButExit Is Nothing Then
                ButExit = New but_SimpleButton
                With ButExit
                    .Parent = HelpFrame
                    .Tag = 0
                    .Height = sn(24)
                    Set_SimpleButton_New(ButExit, Color.Red)
                    .BorderWidth = sn(1)
                    .Width = sn(24)
                    .Left = HelpScrollerHolder.Left + HelpScrollerHolder.Width - .Width - sn(5)
                    .Top = (HelpScrollerHolder.Top / 2) - (.Height / 2)
                    .ColorFillSolid = Color.Red
                    .Text = "X"
                    .CanLock = False
                    .ForeColor = Color.White
                    .Font = eFont.Font("System", 20, FontStyle.Regular)
                    .TextAlign = ContentAlignment.MiddleCenter
                    .TextMargin = New Padding(2, 5, 0, 0)
                    AddHandler Me.ButExit.ButCLick, AddressOf EndBut_Click
                End With
            End If
            'PrintButton
            ButPrint = New but_SimpleButton
            With ButPrint
                .Parent = HelpFrame
                .Tag = 0
                .Height = sn(24)
                Set_FunctionButton_New(ButPrint, -1)
                .BorderWidth = sn(1)
                .Width = sn(80)
                ' The first Top value is replaced at once by the centered one two lines down.
                .Left = ButExit.Left - .Width - sn(30)
                .Top = sn(4)
                .Top = (HelpScrollerHolder.Top / 2) - (.Height / 2)
                .ColorFillSolid = Color.White
                .Text = "Print"
                .CanLock = False
                .ForeColor = Color.Black
                .Font = eFont.Font("System", 14, FontStyle.Regular)
                .TextAlign = ContentAlignment.MiddleCenter
                .TextMargin = New Padding(2, 5, 0, 0)
                AddHandler Me.ButPrint.ButCLick, AddressOf ButPrint_Click
            End With
        End If
    End Sub
    Private Sub SetArrows()
        ' Scrolling works by moving the whole control up inside HelpScroller, so Top is 0 at the
        ' start and negative further down. An HTML page has no RTF control: both stay disabled.
        If IsNothing(mRtfDialog) OrElse mRtfDialog.Top >= 0 Then
            UpArrow.Enabled = False
        Else
            UpArrow.Enabled = True
        End If

        ' Down is enabled while more content lies below the viewport. Example: control height 1000
        ' and viewport 400 allow 600 of scroll, so Top -500 enables it and Top -600 disables it.
        If Not IsNothing(mRtfDialog) AndAlso Math.Abs(mRtfDialog.Top) < ((mRtfDialog.Height - HelpScroller.Height)) Then
            dwnArrow.Enabled = True
        Else
            dwnArrow.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Fired by the rich-text control's ScrollValue event, so the arrow buttons track scrolling
    ''' done inside the control.
    ''' </summary>
    Private Sub Changescroll(ByVal sender As Object, ByVal topvalue As Single)
        SetArrows()
    End Sub

    ''' <summary>
    ''' Steps from the control's current ZoomFactor, not from ZoomSetting, so the result follows any
    ''' clamping done in Dialog_ContentsResized. Example: 1.0 and "+" give 1.1.
    ''' </summary>
    Private Sub ButZoom_click(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs)
        Dim ZoomValue As Single = mRtfDialog.ZoomFactor

        Select Case sender.Text

            Case "+"
                ZoomSetting = ZoomValue + 0.1F
            Case "="
                ZoomSetting = 1
            Case "1:1"
                ZoomSetting = 1
            Case "_"
                ZoomSetting = ZoomValue - 0.1F
        End Select

        DialogZoom()
        SetZoombuts()
    End Sub

    ''' <summary>
    ''' Applies ZoomSetting, then pulls the control up if zooming left the viewport past its end.
    ''' Example: height 800, viewport 400, Top -600: 600+400 is more than 800, so Top becomes -400.
    ''' </summary>
    Private Sub DialogZoom()
        If ZoomSetting = 0 Then ZoomSetting = 1 'Prevent possible load error
        ' An HTML page has no RTF control to zoom.
        If IsNothing(mRtfDialog) Then Exit Sub

        'ensure that zoom does not allow paste below bottom of screen
        mRtfDialog.ZoomFactor = ZoomSetting
        If Math.Abs(mRtfDialog.Top) + HelpScroller.Height > mRtfDialog.Height Then
            mRtfDialog.Top = -1 * (mRtfDialog.Height - HelpScroller.Height)
        End If
    End Sub

    Private Sub SetZoombuts()
        ' Limits are 0.7 and 2.0, matching the clamp in Dialog_ContentsResized. Three "_" clicks
        ' from 1.0 reach 0.7 and disable the minus button. An HTML page, with no RTF control,
        ' disables all three.
        If IsNothing(mRtfDialog) OrElse mRtfDialog.ZoomFactor = 1.0 Then
            ButZoom(1).Enabled = False
            ButZoom(1).HLState = False
            ButZoom(1).Refresh()
        Else
            ButZoom(1).Enabled = True
            ButZoom(1).Refresh()
        End If

        If IsNothing(mRtfDialog) OrElse mRtfDialog.ZoomFactor <= 0.7 Then
            ButZoom(2).Enabled = False
            ButZoom(2).HLState = False
            ButZoom(2).Refresh()
        Else
            ButZoom(2).Enabled = True
            ButZoom(2).Refresh()
        End If

        If IsNothing(mRtfDialog) OrElse mRtfDialog.ZoomFactor >= 2.0 Then
            ButZoom(0).Enabled = False
            ButZoom(0).HLState = False
            ButZoom(0).Refresh()
        Else
            ButZoom(0).Enabled = True
            ButZoom(0).Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Handles the down arrow: moves the text up by a quarter of the viewport, never past the end.
    ''' Example: viewport 400 gives a step of 100; height 1000 allows 600 of scroll, so Top -550
    ''' becomes -650 and is clamped to -600.
    ''' </summary>
    Private Sub UpArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Math.Abs(mRtfDialog.Top) < (mRtfDialog.Height - HelpScroller.Height) Then
            mRtfDialog.Top = mRtfDialog.Top - CInt(HelpScroller.Height * 0.25)
            If Math.Abs(mRtfDialog.Top) > (mRtfDialog.Height - HelpScroller.Height) Then
                mRtfDialog.Top = -1 * (mRtfDialog.Height - HelpScroller.Height)
            End If
        End If
        SetArrows()
    End Sub

    ''' <summary>
    ''' Handles the up arrow: moves the text down by a quarter of the viewport, clamped so Top never
    ''' goes above 0.
    ''' </summary>
    Private Sub DwnArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If mRtfDialog.Top < 0 Then
            mRtfDialog.Top = mRtfDialog.Top + CInt(HelpScroller.Height * 0.25)
            If mRtfDialog.Top > 0 Then
                mRtfDialog.Top = 0
            End If
        End If
        SetArrows()
    End Sub

    ''' <summary>
    ''' Back and forward move SelHistory along the array without changing it, and reload the entry
    ''' through the file path with history changes off. The arrow states keep SelHistory within
    ''' 0..HistoryIndex.
    ''' </summary>
    Private Sub BackArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        SelHistory = SelHistory - 1
        historyID = Trim(History(SelHistory))
        ShowHelp_FromFile(historyID, False)
    End Sub

    Private Sub FwdArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        SelHistory = SelHistory + 1
        historyID = History(SelHistory)
        ShowHelp_FromFile(historyID, False)
    End Sub

    Private Sub SetHelpWidth(value As Integer)
        Dim percent As Integer = daltaRa.Data.SysData.UofW.Settings.GetSingle("Help_Width_%Page").IntegerValue
        ' Width is a percentage of the page taken from the settings table. Example: 40 with a page
        ' width of 1200 gives 480. The Double result is rounded when stored in the Integer field.
        HelpPgWidth = frmPageWidth * (percent / 100)
    End Sub

    ''' <summary>
    ''' Maps a one-letter code, after Unify, to an entry mode. "B" maps to FromTop like "T", and an
    ''' unknown code falls back to FromRight.
    ''' </summary>
    Private Function GetDirection(Direction As String) As Declarations.eEntryMode
        Select Case Unify(Direction)
            Case "L"
                Return Declarations.eEntryMode.FromLeft
            Case "R"
                Return Declarations.eEntryMode.FromRight
            Case "T"
                Return Declarations.eEntryMode.FromTop
            Case "B"
                Return Declarations.eEntryMode.FromTop
        End Select
        Return Declarations.eEntryMode.FromRight
    End Function

    ''' <summary>
    ''' Resolves a size for L/W/T/H from three forms: "" gives the default for that letter, "n%"
    ''' gives a share of the form, and a plain number is used as it is. Example: "25%" for "H" with
    ''' a form height of 800 gives 200. Anything else returns Nothing, which is 0 as a Single.
    ''' </summary>
    Private Function GetDimensions(dimension As String, whichDim As String) As Single
        If dimension = "" Then
            Select Case whichDim
                Case "L"
                    Return PageLeft + sn(1)
                Case "W"
                    Return (Me.Width - PageLeft) - HelpTopLeft
                Case "T"
                    Return sn(50)
                Case "H"
                    Return Me.Height - sn(50) - sn(50)
            End Select
        ElseIf InStr(dimension, "%") > 0 Then
            dimension = Replace(dimension, "%", "")
            Select Case whichDim
                Case "L", "W"
                    Return Me.Width * (CInt(dimension) / 100)
                Case "T", "H"
                    Return Me.Height * (CInt(dimension) / 100)
            End Select
        ElseIf AppGlobals.IsNumeric(dimension) Then
            Return CSng(dimension)
        End If

        Return Nothing
    End Function

    Private Function GetTextHeight(text As String, f As Font, c As Control) As Single
        Dim g As Graphics
        Dim TextSize As New System.Drawing.SizeF

        g = c.CreateGraphics
        Dim F2 As Font

        F2 = eFont.Font("Calibri", 16, FontStyle.Bold)
        ' Measures with a fixed Calibri 16 bold font, wrapping at the control's width, and returns
        ' only the height.
        TextSize = g.MeasureString(text, F2, c.Width)
        Return TextSize.Height
    End Function

    Private Sub SetHistoryArrows()
        ' Back is off at the first entry and forward is off at the last reachable entry.
        If SelHistory = 0 Then
            BackArrow.Enabled = False
        Else
            BackArrow.Enabled = True
        End If

        If SelHistory = HistoryIndex Then
            FwdArrow.Enabled = False
        Else
            FwdArrow.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the "Menu" help file as the index page, without adding to the history.
    ''' </summary>
    Private Sub Index_Click(sender As Object, e As EventArgs)
        ShowHelp_FromFile("Menu")
    End Sub

    ''' <summary>
    ''' Prints the rich-text content over as many pages as it needs. The printer chosen in the
    ''' dialog is used because the dialog shares this document's PrinterSettings. Cancelling prints
    ''' nothing, and the document is disposed either way.
    ''' </summary>
    Private Sub ButPrint_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim copyCount As Integer

        Try
            'print routine
            With New Drawing.Printing.PrintDocument
                PrintDialog1.PrinterSettings = .PrinterSettings
                ' Each page draws the help text from the first character the last page left out.
                Dim charFrom As Integer = 0
                AddHandler .PrintPage, Sub(s As Object, pe As Drawing.Printing.PrintPageEventArgs)
                                           charFrom = mRtfDialog.Print(charFrom, mRtfDialog.TextLength, pe)
                                           pe.HasMorePages = charFrom < mRtfDialog.TextLength
                                       End Sub

                ' Example: 5000 characters with 2200 per page print on pages ending at 2200, 4400
                ' and 5000. HasMorePages turns False on the third page.
                If Not PrintDialog1.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                    .DocumentName = HelpID
                    .Print()
                End If
                .Dispose()
            End With

        Catch ex As Exception
            ' The exception text is passed as the message box caption.
            MessageBox.Show("An error occurred while printing", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Before closing, the firmware worker gets up to 300 ms to finish and is aborted after that.
    ''' The timer is disposed, so neither can touch the form once it is gone.
    ''' </summary>
    Private Sub EndBut_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Not IsNothing(firmwareThread) Then
                firmwareThread.Join(300)
                If firmwareThread.IsAlive Then firmwareThread.Abort()
                firmwareThread = Nothing
            End If
        Catch ex As Exception
            firmwareThread = Nothing
        End Try

        SafeDispose(Me.stateTimer)

        CloseHelpInfo()
    End Sub

    ''' <summary>
    ''' Logs the close, slides the panel out and clears the global help flags before closing the
    ''' form.
    ''' </summary>
    Public Sub CloseHelpInfo()
        'Log time this form is closed to DB
        AuditTrailsModel.ReportAction("Close Record", CurrentHelpName, EnumAuditEventLabel.CloseHelp.ToString(), CurrentHelpName)
        HideMe()
        Help_ButMode = False
        HelpInfo_Active = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Slides the panel back off the page in steps of a tenth of its width, then hides and closes
    ''' it. Example: width 480, Left 720, page width 1200 moves by 48 through 768, 816 ... 1200,
    ''' then sets 1200 exactly.
    ''' </summary>
    Public Sub HideMe()
        Dim Formpos As Object
        Dim StartCalc As Integer
        Dim EndCalc As Integer
        Dim Amount As Integer
        Dim Pos As Integer

        ' In editor-side modes the frame slides inside the form; otherwise the form itself moves.
        If NonEdgeEntry = True Then
            Formpos = HelpFrame
            Formpos.Top = 0
        Else
            Formpos = Me
            Formpos.Top = FormTop
        End If

        Select Case AppearDirection
            Case eEntryMode.FromLeft
                CrawlKB = Formpos.width / 10
                StartCalc = 0
                EndCalc = 0 - Formpos.Width
                Amount = -1 * CrawlKB
            Case eEntryMode.FromRight
                CrawlKB = Formpos.width / 10
                StartCalc = Formpos.left
                EndCalc = frmPageWidth
                Amount = 1 * CrawlKB
        End Select

        ' A zero step skips the loop, because a For loop with Step 0 never advances. The final
        ' assignment below still places the panel at its end position.
        If CrawlKB Then
            For Pos = (StartCalc + Amount) To EndCalc Step Amount
                Select Case AppearDirection
                    Case eEntryMode.FromTop, eEntryMode.FromBottom
                        Formpos.Top = Pos
                    Case eEntryMode.FromLeft, eEntryMode.FromRight
                        Formpos.Left = Pos
                End Select
                Me.Refresh()
            Next Pos
        End If
        Select Case AppearDirection
            Case eEntryMode.FromTop, eEntryMode.FromBottom
                Formpos.Top = EndCalc
            Case eEntryMode.FromLeft, eEntryMode.FromRight
                Formpos.Left = EndCalc
        End Select
        Me.Visible = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Slides the panel into view in steps of a tenth of its width. Example from the right: Left
    ''' 1200, width 480 gives a step of -48 and an end of 719; positions 1200, 1152 ... 720 are
    ''' drawn, then Left is set to 719.
    ''' </summary>
    Public Sub ShowMe(Optional cont As Boolean = False)
        Dim Formpos As Object
        Dim StartCalc As Integer
        Dim EndCalc As Integer
        Dim Amount As Integer
        Dim Pos As Integer
        Dim YBase As Integer = sn(0)
        CrawlKB = 10

        If NonEdgeEntry = True Then
            Formpos = HelpFrame
            Formpos.Top = 0
        Else
            Formpos = Me
            Formpos.Top = FormTop
        End If

        CrawlKB = Formpos.width / 10

        Select Case AppearDirection
            Case eEntryMode.FromLeft
                StartCalc = 0 - Formpos.Left
                EndCalc = Formpos.left + Formpos.width + YBase
                Amount = 1 * CrawlKB
                Formpos.Left = StartCalc
            Case eEntryMode.FromRight
                StartCalc = Formpos.Left
                ' The extra -1 ends the slide one pixel further in than the panel's width.
                EndCalc = Formpos.left - Formpos.Width - YBase - 1
                Amount = -1 * CrawlKB
                Formpos.Left = StartCalc
        End Select
        ' The form is shown at its off-screen start, so the slide begins without a flash at the
        ' final position.
        MyBase.Show()

        Me.Refresh()

        If CrawlKB Then
            For Pos = StartCalc To EndCalc Step Amount
                Select Case AppearDirection
                    Case eEntryMode.FromTop, eEntryMode.FromBottom
                        Formpos.Top = Pos
                    Case eEntryMode.FromLeft, eEntryMode.FromRight
                        Formpos.Left = Pos
                End Select
                Formpos.refresh()
            Next Pos
        End If

        Select Case AppearDirection
            Case eEntryMode.FromTop, eEntryMode.FromBottom
                Formpos.Top = EndCalc
            Case eEntryMode.FromLeft, eEntryMode.FromRight
                Formpos.Left = EndCalc
        End Select

    End Sub
    ''' <summary>
    ''' Handles a click on a link in the help text. "x#WEB:" opens x in the browser and "x#EMAIL:"
    ''' starts a mail to x. Any other "a#b" tries b as a web page. A link with no "#" opens that
    ''' help topic. Failures show a message telling the user to open the address by hand.
    ''' </summary>
    Private Sub LinkClicked(ByVal sender As Object, ByVal e As LinkClickedEventArgs)
        Dim LinkJump As String = String.Empty

        If InStr(e.LinkText, "#") > 0 Then
            Dim ParseLink() As String = Split(e.LinkText, "#")
            ' Matching ignores case and the spaces around the second piece.
            If ParseLink(1).Trim.ToUpper() = "WEB:" Then
                Dim success = daltaRa.Connectivity.Web.OpenWebPage(ParseLink(0))
                If Not success Then
                    Dim msg As String = String.Format("Could not open link in browser{0}Please open your web browser and enter:{0}    {1}{0}{0}", Environment.NewLine, ParseLink(0))
                    DispMsg(msg, "OK", Me)
                End If

                Exit Sub
            ElseIf ParseLink(1).Trim.ToUpper() = "EMAIL:" Then
                Dim success = daltaRa.Connectivity.Emailer.OpenEmail(ParseLink(0), "daltaRa Support", "")
                If Not success Then
                    DispMsg("Could not access your email system" & vbCrLf & "Please send the email manually.", "OK", Me)
                End If
                Exit Sub
            ElseIf Mid(Trim(ParseLink(1)), 1, 5) = "Send:" Then
                'start send
            Else
                ' If opening b as a web page throws, b is used as a help topic name instead.
                Try
                    Dim success = daltaRa.Connectivity.Web.OpenWebPage(ParseLink(1))
                    If Not success Then
                        Dim msg As String = String.Format("Could not open link in browser{0}Please open your web browser and enter:{0}    {1}{0}{0}", Environment.NewLine, ParseLink(1))
                        DispMsg(msg, "OK", Me)
                    End If
                    Exit Sub
                Catch ex As Exception
                    LinkJump = ParseLink(1)
                End Try
            End If


        Else
            LinkJump = e.LinkText

        End If

        ' Topic jumps are added to the history, so the back arrow returns to the page that held
        ' the link.
        ShowHelp_FromFile(LinkJump, True)

    End Sub

    ''' <summary>
    ''' Fired when the content size changes, for example on a load or a zoom. It clamps the zoom to
    ''' 0.7..2.0 and grows the control to the content height plus 10, but never below the viewport,
    ''' so scrolling by Top covers all the text. Example: content 900, viewport 400 gives height
    ''' 910, and the arrows are shown.
    ''' </summary>
    Private Sub Dialog_ContentsResized(ByVal sender As Object, ByVal e As ContentsResizedEventArgs)
        If mRtfDialog.ZoomFactor <= 0.7 Then
            mRtfDialog.ZoomFactor = 0.7
        ElseIf mRtfDialog.ZoomFactor >= 2.0 Then
            mRtfDialog.ZoomFactor = 2.0
        End If

        ' The height only grows here. A control already taller than its content keeps its height.
        If mRtfDialog.Height < e.NewRectangle.Height + 10 Then
            If e.NewRectangle.Height + 10 > HelpScroller.Height Then
                mRtfDialog.Height = e.NewRectangle.Height + 10
            Else
                mRtfDialog.Height = HelpScroller.Height
            End If
        End If
        If mRtfDialog.Height > HelpScroller.Height Then
            UpArrow.Visible = True
            dwnArrow.Visible = True
        Else
            UpArrow.Visible = False
            dwnArrow.Visible = False
        End If

        ' Width follows the viewport, so wrapped text matches the visible area.
        mRtfDialog.Width = HelpScroller.Width - mRtfDialog.Left

        SetZoombuts()
    End Sub

End Class
