''' <summary>
''' Holds settings shared across the program: edit-group and task indices, page geometry and menu
''' layout, and general display and audit flags. CalcSreenDimensions reads MaxSize,
''' ScreenSizePercent and AspectRatio and writes frmPageWidth and frmPageHeight. SetAspectRatio sets
''' AspectRatio from the primary screen and, for 3:2 or 16:9, also sets PageMenu_Pos, so it has to
''' run before CalcSreenDimensions for the sizing to follow the screen.
''' </summary>
Module vbSettings

#Region "Settings To Check"

#Region "Prime Settings"


#End Region


    Public EditTaskGroup As Integer = 0
    Public TaskGroup_Max As Integer = -1
    Public ActiveEditGroup As Integer = -1
    Public ActiveEditTask As Integer = -1
    Public Prev_ActiveEditGroup As Integer = -1

#Region "Screen Settings"
    Public ScreenSizePercent As Single = 100
    Public frmPageHeight As Integer = 0
    Public frmPageLeft As Integer = 0
    Public frmPageWidth As Integer = 0
    Public frmPageTop As Integer = 0
    Public AspectRatio As String = "3:2"

    ''' <summary>
    ''' Ratios are compared exactly as doubles, so 1920x1080 gives "16:9", but 1366x768 gives
    ''' "1366:768" and leaves PageMenu_Pos unchanged.
    ''' </summary>
    Private Sub SetAspectRatio()
        Dim screenBounds As Rectangle = Screen.PrimaryScreen.Bounds
        Dim ResolutionX As Integer = screenBounds.Width
        Dim ResolutionY As Integer = screenBounds.Height
        ' The / operator always divides in floating point here, so 1920 / 1080 gives about 1.7778,
        ' which is the same Double that 16 / 9 produces.
        Dim Ratio As Double = ResolutionX / ResolutionY
        If Ratio = 3 / 2 Then
            AspectRatio = "3:2"
            PageMenu_Pos = "Top"
        ElseIf Ratio = 16 / 9 Then
            AspectRatio = "16:9"

            PageMenu_Pos = "Left"
        Else
            ' The string is not reduced, and it is split on ":" again in CalcSreenDimensions.
            AspectRatio = ResolutionX & ":" & ResolutionY
        End If
    End Sub

    ''' <summary>
    ''' With MaxSize, the page takes the whole primary screen. Otherwise ScreenSizePercent limits
    ''' only the height, and the loop picks the widest width whose height (width times aspectnum2)
    ''' fits.
    ''' </summary>
    Public Sub CalcSreenDimensions()
        Dim screenBounds As Rectangle = Screen.PrimaryScreen.Bounds
        If Not MaxSize Then
            Dim tWidth As Integer = screenBounds.Width
            ' Assigning the product to an Integer rounds it, so a height of 1080 at 90 percent
            ' gives 972.
            Dim tHeight As Integer = screenBounds.Height * (ScreenSizePercent / 100)
            ' aspectnum2 becomes the second field divided by the first, so "3:2" gives about 0.667
            ' and "16:9" gives 0.5625.
            Dim aspectnum1 As Integer = CInt(SysTools.GetSplit(0, AspectRatio, ":", False))
            Dim aspectnum2 As Single = CInt(SysTools.GetSplit(1, AspectRatio, ":", False)) / aspectnum1
            ' With aspectnum2 = 2/3 on a 1920x1080 screen at 100%, width 1621 would need 1081
            ' rows, so the page becomes 1620x1080.
            For i As Single = tWidth + 1 To 1 Step -1
                ' CInt rounds to the nearest integer, with ties going to the even number. The loop
                ' starts one pixel above the screen width, so the first candidate can be wider
                ' than the screen.
                If CInt(i * aspectnum2) <= tHeight Then
                    frmPageWidth = i
                    ' The Single product is rounded again when it is stored in the Integer field.
                    frmPageHeight = i * aspectnum2
                    Exit Sub
                End If
            Next
        Else
            ' In this branch, ScreenSizePercent and AspectRatio have no effect.
            frmPageWidth = screenBounds.Width
            frmPageHeight = screenBounds.Height
        End If
    End Sub
    ''' <summary>
    ''' Returns the executable's folder with a trailing backslash: a\b\app.exe gives a\b\.
    ''' </summary>
    Private Function GetRootPath() As String
        ' Only backslashes are treated as separators, so a path that uses forward slashes comes
        ' back as one element.
        Dim fullname() As String = Split(Application.ExecutablePath, "\")
        Dim ubnd As Integer = UBound(fullname)
        Dim folderPath As String = ""
        ' The loop stops one element short, which drops the executable's file name.
        For i As Integer = 0 To ubnd - 1

            folderPath = folderPath & fullname(i) & "\"
        Next
        Return folderPath
    End Function
#End Region

#Region "MetaData Values"
#Region "Page Menu Autogen"

    Public PageMenu_top As Integer
    Public PageMenu_width As Integer = 0
    Public PageMenu_height As Integer = SysTools.sn(40)
    Public PageMenuBut_width As Integer
    Public PageMenuBut_height As Integer
    ''' <summary>
    ''' SetAspectRatio overwrites this only for 3:2 or 16:9 screens. Any other ratio keeps "Left".
    ''' </summary>
    Public PageMenu_Pos As String = "Left"
    Public menuGutter As Integer = SysTools.sn(10)
    Public headerTop As Integer = SysTools.sn(5)
    Public headerHeight As Integer = SysTools.sn(30)


#End Region
#Region "Screen Sizes"
#Region "Task Editor"
    Public TaskBorder As Integer
    Public TaskSpacing As Integer
    Public TaskHeight As Integer
    Public TasKButHeight As Integer
    Public InterTaskSpacing As Integer
#End Region
#End Region
#End Region

#End Region

#Region "General Settings"


    Public KeyboardSoundOn As Boolean = False
    Public showOnGraphics As Boolean = False

    Public GUIView As Integer = 1
    Public pagefactor As Single = 1.0
    Public scalefactor As Single = 1.0
    Public MaxSize As Boolean = False
    Public TransitionEffects As Integer = 10
    Public CrawlKB As Integer = 50
    Public WFlowEditColor As Color = System.Drawing.Color.CornflowerBlue
    Public Heightfactor As Single
    Public ReportSignature As String = "REPORT_RS45SGE"
    Public AuditMode As Boolean = True
    Public encryptData As Boolean = False
    Public ShowTopMost As Boolean = False
#End Region


#Region "Prime Page Setting"
    Public PageTop As Integer
    Public PageTop_New As Integer
    Public PageRight As Integer
    Public PageLeft As Integer


#End Region




End Module
