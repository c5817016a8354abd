Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Windows.Forms
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Commands
Imports daltaRa.Tasks.Common
Imports daltaRa.PresentationLayer.Models

Module SystemSettings
    Friend showOnGraphics As Boolean = False
    Public GUIView As Integer = 1
    Friend MaxSize As Boolean = False
    Public CrawlKB As Integer = 50
    Public ShowTopMost As Boolean = False
    Public menuGutter As Integer = SysTools.sn(10)
    Public PageMenu_width As Integer = 0
    Public PageMenu_height As Integer = SysTools.sn(40)
    Public PageMenu_top As Integer
    Public PageMenuBut_width As Integer
    Public PageMenuBut_height As Integer
    Public EditTaskGroup As Integer = 0
    ''' <summary>
    ''' -1 means no groups, so loops from 0 to TaskGroup_Max do not run.
    ''' </summary>
    Public TaskGroup_Max As Integer = -1
    Public ActiveEditGroup As Integer = -1
    Public ActiveEditTask As Integer = -1
    Public Prev_ActiveEditGroup As Integer = -1
    Public ScreenSizePercent As Single = 100S
    Public frmPageHeight As Integer = 0
    Public frmPageLeft As Integer = 0
    Public frmPageWidth As Integer = 0
    Public frmPageTop As Integer = 0
    Public AspectRatio As String = "3:2"
    Public PageMenu_Pos As String = "AUTO"
    Public headerTop As Integer = SysTools.sn(5)
    Public headerHeight As Integer = SysTools.sn(30)
    Public KeyboardSoundOn As Boolean = False
    Public pagefactor As Single = 1
    Public ReportSignature As String = "REPORT_RS45SGE"
    Public ImagePath As String = daltaRaSpecialFolders.ImagesFolder
    Public RackClassPath As String = daltaRaSpecialFolders.RackClassesFolder
    Public AccClassPath As String = daltaRaSpecialFolders.AccessoryClassesFolder
    Public AuditPath As String = daltaRaSpecialFolders.AuditFolder
    Public DescPath As String = daltaRaSpecialFolders.DescriptionsFolder
    Public scalefactor As Single = 1

    Public TransitionEffects As Integer = 10
    Public WFlowEditColor As Color = Color.CornflowerBlue


    Public TaskBorder As Integer
    Public TaskSpacing As Integer
    Public TaskHeight As Integer
    Public TasKButHeight As Integer

    Public InterTaskSpacing As Integer
    Public PageTop As Integer
    Public PageTop_New As Integer
    Public PageRight As Integer
    Public PageLeft As Integer
    Public Heightfactor As Single
    Public gHelpSize As Integer
    ''' <summary>
    ''' VB bounds give indexes 0 to 22, which is 23 entries.
    ''' </summary>
    Public RackDatum_X(22) As Single
    Public RackDatum_Y(22) As Single

    Public AuditMode As Boolean = True


    ''' <summary>
    ''' Width divided by height. _16_10 is the lower bound and _16_8_99 is the upper bound of the
    ''' range treated as 16:9.
    ''' </summary>
    Public Structure ASPECT_RATIO
        Public Const _16_9 As Single = 1.7777778
        Public Const _16_9_6 As Single = 1.6666666
        Public Const _16_10 As Single = 1.6
        Public Const _16_8_99 As Single = 1.77864592
        Public Const _16_8_95 As Single = 1.77083337
        Public Const _3_2 As Single = 1.5
    End Structure

    Sub Init()
        headerTop = SysTools.sn(5)
        headerHeight = SysTools.sn(30)
        PageMenu_width = SysTools.sn(110)
        ' The menu bar holds a gutter above and below the buttons: sn(40) + 2 * sn(10).
        PageMenu_height = SysTools.sn(40) + 2 * menuGutter
        PageMenuBut_width = SysTools.sn(98)
        TaskBorder = SysTools.sn(8)
        If SystemSettings.AspectRatio = "16:9" Then
            TasKButHeight = SysTools.sn(40)
            TaskSpacing = SysTools.sn(6)
        Else
            ' 3:2 and the other ratios (4:3, 16:10, a screen's own W:H): the taller layout.
            TasKButHeight = SysTools.sn(45)
            TaskSpacing = SysTools.sn(8)
        End If
        ' Buttons are padded above and below, so 3:2 gives sn(45) + 2 * sn(8).
        TaskHeight = TasKButHeight + TaskSpacing * 2
        InterTaskSpacing = SysTools.sn(10)

        Dim sz As Rectangle = Screen.PrimaryScreen.Bounds
        ' If frmPageWidth has not been calculated yet, pagefactor becomes 0.
        SystemSettings.pagefactor = frmPageWidth / sz.Width
    End Sub

    Public Sub SetScreenSize()
        ' Any failure reading a setting is swallowed, which leaves the values assigned up to that
        ' point.
        Try
            SystemSettings.MaxSize = SysData.UofW.Settings.GetSingle("FullScreen").BoolValue
            ' The saved FullScreen choice is overridden when this screen cannot do full screen.
            If cannotDoFullScreen() Then SystemSettings.MaxSize = False

            SystemSettings.AspectRatio = SysData.UofW.Settings.GetSingle("AspectRatio").Value.Replace("~", ":")  '4:3 , 3:2 ,16:9,16:10
            ' SetAspectRatio also sets PageMenu_Pos for 3:2 and 16:9. For any other ratio the menu
            ' position stays AUTO.
            If SysTools.Unify(SystemSettings.AspectRatio) = "AUTO" Then SetAspectRatio()


            If SysTools.Unify(SystemSettings.PageMenu_Pos) = "AUTO" Then
                If SystemSettings.AspectRatio = "3:2" Then
                    SystemSettings.PageMenu_Pos = "Top"
                ElseIf SystemSettings.AspectRatio = "16:9" Then
                    SystemSettings.PageMenu_Pos = "Left"
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    Public Function cannotDoFullScreen() As Boolean '<< called even in Non-PROD modes
        ' A windowed non-production run always reports no full screen, without checking the screen
        ' ratio.
        If App.windowed And App.Mode.Length > 0 Then
            AppGlobals.fullScreenNotAvailable = True
            Return True
        End If
        Dim cant As Boolean = False
        Dim ar As String = SysData.UofW.Settings.GetSingle("AspectRatio").Value.ToString.Replace("~", ":")  '4:3 , 3:2 ,16:9,16:10
        Dim res As Single = Screen.PrimaryScreen.Bounds.Width / Screen.PrimaryScreen.Bounds.Height
        Dim is_16_10 As Boolean = False
        Dim is_3_2 As Boolean = False
        ' The 16:10 to 16:9 range is 1.6 to 1.7786, so 1920x1200 (1.6) and 1920x1080 (1.7778) both
        ' qualify. For 3:2 the ratio must be exactly 1.5, such as 2160x1440.
        If res >= ASPECT_RATIO._16_10 And res <= ASPECT_RATIO._16_8_99 Then
            is_16_10 = True
        ElseIf res = ASPECT_RATIO._3_2 Then
            is_3_2 = True
        End If
        ' Full screen is assumed unavailable unless a recognised ratio was found. Both the return
        ' value and AppGlobals.fullScreenNotAvailable are set on every path.
        cant = True
        AppGlobals.fullScreenNotAvailable = True
        If is_16_10 Or is_3_2 Then
            cant = False
            AppGlobals.fullScreenNotAvailable = False
        End If
        Return cant
    End Function

    Private Sub SetAspectRatio()
        Dim H As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim V As Integer = Screen.PrimaryScreen.Bounds.Height

        Dim rat = H / V

        If rat = 1.5! Then
            SystemSettings.AspectRatio = "3:2"
            PageMenu_Pos = "Top"

        ElseIf rat >= ASPECT_RATIO._16_10 And rat <= ASPECT_RATIO._16_8_99 Then
            SystemSettings.AspectRatio = "16:9"
            PageMenu_Pos = "Left"
        Else
            ' Init gives other ratios the task rows of 3:2.
            SystemSettings.AspectRatio = String.Format("{0}:{1}", H, V)

        End If
    End Sub

    Public Sub CalcSreenDimensions()
        Dim scr As Rectangle = Screen.PrimaryScreen.Bounds
        Dim screen_width_percent As Integer
        Dim screen_height_percent As Integer

        If SystemSettings.AspectRatio = "16:9" Then
            screen_height_percent = 100
        Else
            screen_height_percent = 80 'x5/7'
        End If

        ' The height percent depends on the physical screen: 88 at a ratio of 1.5 or wider,
        ' otherwise 100.
        If (scr.Width / scr.Height) >= 1.5 Then
            screen_height_percent = 88 'x5/7'
        Else
            screen_height_percent = 100
        End If

        ' A windowed non-production run uses its own window size percent.
        If App.Mode.Length > 0 And App.windowed Then
            screen_height_percent = App.window_size_percent
        End If

        If Not SystemSettings.MaxSize Then
            screen_width_percent = SysData.UofW.Settings.GetInt("Screen_Width_Percent")  '100 '65% 60%
            ' When full screen is unavailable, the width percent is capped at the height percent.
            If cannotDoFullScreen() And screen_width_percent > screen_height_percent Then screen_width_percent = screen_height_percent
            Dim Screen_Width As Integer = scr.Width * screen_width_percent / 100
            ' The height limit comes from ScreenSizePercent, not from screen_height_percent.
            Dim Screen_Height As Integer = scr.Height * (ScreenSizePercent / 100)

            ' AspectRatio must be in "W:H" form. SetAspectRatio can store raw pixels such as
            ' "1366:768", which also parses here.
            Dim wi As Integer = SysTools.GetSplit(0, SystemSettings.AspectRatio.Replace("~", ":"), ":", False)
            Dim hi As Integer = SysTools.GetSplit(1, SystemSettings.AspectRatio.Replace("~", ":"), ":", False)
            Dim h2w As Single = hi / wi


            ' Search down from the scaled width for the widest page whose height, at the
            ' chosen ratio, fits Screen_Height. At 1920x1080 and 100%, "16:9" (0.5625) gives
            ' 1920x1080 and "3:2" (0.6667) gives 1620x1080.
            For i As Single = Screen_Width To 1 Step -1
                If CInt(i * h2w) <= Screen_Height Then
                    frmPageWidth = i
                    frmPageHeight = i * h2w

                    Exit For
                End If
            Next

        Else
            frmPageWidth = scr.Width
            frmPageHeight = scr.Height

        End If
    End Sub

    Public Sub UpdateCommonSettings()
        Dim SD As Database.DbSettingRepository = SysData.UofW.Settings
        Dim displaySettingsConfirmPrompt As Boolean = False
        CommonSettings.AspectRatio = SD.GetSingle("AspectRatio").ToString.Replace("~", ":")
        CommonSettings.ShowGraphics = SD.GetBool("Show_Graphics", True)
        Dim warn_confirm As Boolean = SD.GetSingle("Show_Display_Settings_Warning").BoolValue
        ' The resolution warning is rearmed only when the warning setting goes from off to on.
        If (warn_confirm And Not CommonSettings.ShowDisplaySettingsWarning) Then
            Header_New.resolutionWarningShown = False   'reset
        End If
        CommonSettings.ShowDisplaySettingsWarning = warn_confirm

        Speed.X = SD.GetSingle("Speed_Move_X").SingleValue
        Speed.Y = SD.GetSingle("Speed_Move_Y").SingleValue
        Speed.Z = SD.GetSingle("Speed_Move_Z").SingleValue
        Speed.F = SD.GetSingle("Speed_Move_F").SingleValue
        Speed.G = SD.GetSingle("Speed_Move_G").SingleValue
        Speed.R = SD.GetSingle("Speed_Move_R").SingleValue
        Speed.P = SD.GetSingle("Speed_Move_P").SingleValue
        Speed.FZ = SD.GetSingle("Speed_Move_FZ").SingleValue

        If IsNothing(SD.GetSingle("UPWFormat")) Then
            SD.Add(New Database.DbSetting With {.SettingID = "UPWFormat", .Category = "User Accounts / 21 CFR Part 11", .EditType = "ReadOnly", .Name = "UPWFormat", .Value = "8-aA0@"})
        End If
        ' An audit entry is written on every call, even when no value changed.
        AuditTrailsModel.ReportAction("Save Record", "Settings", EnumAuditEventLabel.SETTINGS_SAVED.ToString)
        ' Every setting, display ones included, is saved here before the restart prompt, so an
        ' Undo below has to write the baseline back and save again.
        SD.SaveChanges()
        ' These are read after the save, so they reflect the stored values.
        CommandBase.SafeNeedleRecess = SD.GetSingle("SafePiercerRecess").SingleValue
        CommonSettings.DefaulWashNeedlePos = SD.GetSingle("DefaultWashNeedlePos").Value

        Header_New.SetDemoMode()

        ' The -1 sentinel means the first call keeps the display settings as the baseline. Later
        ' calls compare with that baseline, not with the last save.
        If (screen_width_percent_ = -1) Then
            is_fullscreen_ = SD.GetSingle("FullScreen").Value
            aspect_ratio_ = SD.GetSingle("AspectRatio").Value
            screen_width_percent_ = SD.GetSingle("Screen_Width_Percent").Value  '100 '65% 60%
        End If

        Dim st_fnscr As daltaRa.Database.DbSetting = SD.GetSingle("FullScreen")
        Dim st_arat As daltaRa.Database.DbSetting = SD.GetSingle("AspectRatio")
        Dim st_pcwt As daltaRa.Database.DbSetting = SD.GetSingle("Screen_Width_Percent")  '100 '65% 60%
        Dim diff1 As String = "  [No Change]"
        Dim diff2 As String = "  [No Change]"
        Dim diff3 As String = "  [No Change]"
        If Not is_fullscreen_ = st_fnscr.BoolValue Then
            diff1 = "  [Was:" & IIf(is_fullscreen_, "Yes", "No") & " Now:" & IIf(st_fnscr.Value, "Yes", "No") & "]"
            displaySettingsConfirmPrompt = True
        End If
        If Not aspect_ratio_ = st_arat.Value Then
            diff2 = "  [Was:" & aspect_ratio_ & " Now:" & st_arat.Value & "]"
            displaySettingsConfirmPrompt = True
        End If
        'typically Screen_Width_Percent is a range value histroy shows all moves before saving...recording only differences makes for cleaner audit history
        If (Not screen_width_percent_ = st_pcwt.Value) Then
            diff3 = "  [Was:" & screen_width_percent_ & " Now:" & st_pcwt.Value & "]"
            displaySettingsConfirmPrompt = True
        End If
        If displaySettingsConfirmPrompt Then
            Dim rep As String = ""
            Dim display_settings_message_to_user As String = "DISPLAY SETTINGS" & Environment.NewLine & Environment.NewLine &
                "Changes to any of the following Settings Require a Manual Restart of the Software:" & Environment.NewLine & Environment.NewLine &
                "→" & st_fnscr.Name & diff1 & Environment.NewLine &
                "→" & st_arat.Name & diff2 & Environment.NewLine &
                "→" & st_pcwt.Name & diff3 & Environment.NewLine & Environment.NewLine &
                "To keep the Display Settings changes click " & AppGlobals.O_DQ & "Save Changes and Exit Software" & AppGlobals.C_DQ & Environment.NewLine &
                " or " & Environment.NewLine &
                "to undo changes and remain in the software click " & AppGlobals.O_DQ & "Undo Changes and Remain in Software" & AppGlobals.C_DQ & "." & Environment.NewLine
            Messages.ShowMsg(display_settings_message_to_user,
            "Save Changes and Exit Software|Undo Changes and Remain in Software", Nothing, "", False, DateTime.MinValue, rep)
            ' The reply is compared without regard to case. Any other reply, including an empty
            ' one, restores the baseline.
            If (rep.ToUpper = "SAVE CHANGES AND EXIT SOFTWARE") Then
                ' The process ends here with this exit code, and the new settings are already
                ' saved.
                Environment.Exit(AppGlobals.ENV_EXIT_CODE___DISPLAY_SETTINGS_CHANGE_REQUIRED_RESTART)
            Else
                'NOTE: new settings are ignored so restore original settings
                st_fnscr.Value = is_fullscreen_
                st_arat.Value = aspect_ratio_
                st_pcwt.Value = screen_width_percent_ '100 '65% 60%
                SD.SaveChanges()
            End If
        End If

        SD = Nothing
    End Sub

    ''' <summary>
    ''' These hold the display settings as they were at the first call. -1 means they have not been
    ''' captured yet.
    ''' </summary>
    Private is_fullscreen_ As Boolean = False
    Private aspect_ratio_ As String = ""
    Private screen_width_percent_ As Integer = -1


End Module
Module SysDataMod


    ''' <summary>
    ''' Indexed as DescData(group)(task), this is a snapshot of the edited workflow's task
    ''' descriptions.
    ''' </summary>
    Public DescData As New List(Of List(Of Desc_Data))

    ''' <summary>
    ''' Makes sure dd(g)(t) exists. List.Insert needs t to be no larger than the group's Count, so
    ''' callers must fill tasks in ascending order from 0. A newly created group is empty, so only t
    ''' = 0 works there.
    ''' </summary>
    Private Sub Check_DescData(ByRef dd As List(Of List(Of Desc_Data)), ByVal g As Integer, ByVal t As Integer)
        If IsNothing(dd) Then
            dd = New List(Of List(Of Desc_Data))
        End If
        If g > dd.Count - 1 Then
            For i As Integer = dd.Count To g
                dd.Insert(i, New List(Of Desc_Data))
            Next
            dd(g).Insert(t, New Desc_Data)
        ElseIf t > dd(g).Count - 1 Then
            dd(g).Insert(t, New Desc_Data)
        ElseIf IsNothing(dd(g)(t)) Then
            dd(g)(t) = New Desc_Data
        End If
    End Sub

    Public Class Desc_Data
        Public GroupIndex As Integer
        Public TaskIndex As Integer
        Public TaskName As String
        Public Variables As List(Of wfTaskVariable)

        Public InGroupIndex As Integer
        Public AuxGroupIndex As Integer
        Public OutGroupIndex As Integer
        Public Taskposition As Integer

        Public Function ContainsVariable(ByVal name As String) As Boolean
            Dim idx As Integer = IndexOfVariable(name, False)
            Return idx > -1
        End Function
        ''' <summary>
        ''' Matches on Tag by default, or on Name when useNameField is set. Both sides are
        ''' normalised with SysTools.Unify, and the first match is returned, or -1.
        ''' </summary>
        Public Function IndexOfVariable(ByVal name As String, Optional ByVal useNameField As Boolean = False) As Integer
            IndexOfVariable = -1
            Dim varname As String = String.Empty
            name = SysTools.Unify(name)
            For i As Integer = 0 To Variables.Count - 1
                If (useNameField) Then
                    varname = SysTools.Unify(Variables(i).Name)
                Else
                    varname = SysTools.Unify(Variables(i).Tag)
                End If
                If varname = name Then
                    Return i
                End If
            Next
        End Function
    End Class

    ''' <summary>
    ''' Every group from 0 to TaskGroup_Max and every task up to its MaxTasks is copied. Tasks are
    ''' visited in ascending order, as Check_DescData requires.
    ''' </summary>
    Public Sub CreateDescData(Optional ByVal d_Type As Declarations.DescriptionType = Declarations.DescriptionType.Workflow, Optional ByVal groupindex As Integer = -1, Optional ByVal taskindex As Integer = -1)
        Try
            Dim gi0 As Integer
            Dim gi1 As Integer
            If d_Type = Declarations.DescriptionType.TaskGroup Or groupindex > -1 Then
                gi0 = groupindex
                gi1 = gi0
            ElseIf d_Type = Declarations.DescriptionType.Workflow Or groupindex = -1 Then
                gi0 = 0
                gi1 = TaskGroup_Max
            End If
            Dim mxTasks As Integer = -1
            For i As Integer = 0 To TaskGroup_Max
                If Declarations.SysGroupData(i).MaxTasks > mxTasks Then
                    mxTasks = Declarations.SysGroupData(i).MaxTasks
                End If
            Next
            For g As Integer = 0 To TaskGroup_Max
                For t As Integer = 0 To Declarations.SysGroupData(g).MaxTasks
                    Check_DescData(DescData, g, t)

                    With DescData(g)(t)
                        .GroupIndex = Declarations.EditWorkFlow.TaskGroups(g).Tasks(t).GroupNo
                        .TaskIndex = Declarations.EditWorkFlow.TaskGroups(g).Tasks(t).TaskNo
                        .TaskName = Declarations.EditWorkFlow.TaskGroups(g).Tasks(t).Name
                        ' A new list is made on each call, so the snapshot does not share the
                        ' task's list. Each variable goes through ShallowCopy rather than being
                        ' referenced.
                        .Variables = New List(Of wfTaskVariable)
                        For v As Integer = 0 To Declarations.EditWorkFlow.TaskGroups(g).Tasks(t).Variables.Count - 1
                            .Variables.Add(Declarations.EditWorkFlow.TaskGroups(g).Tasks(t).Variables(v).ShallowCopy)
                        Next
                        .InGroupIndex = Declarations.EditWorkFlow.TaskGroups(g).Tasks(t).InputGroupIndex
                        .AuxGroupIndex = Declarations.EditWorkFlow.TaskGroups(g).Tasks(t).AuxGroupIndex
                        .OutGroupIndex = Declarations.EditWorkFlow.TaskGroups(g).Tasks(t).OutputGroupIndex
                        ' Taskposition is also taken from TaskNo.
                        .Taskposition = Declarations.EditWorkFlow.TaskGroups(g).Tasks(t).TaskNo
                    End With

                Next
            Next

        Catch ex As Exception
            ' A failure stops the copy partway, which leaves a partial snapshot.
            SysDebug.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a snapshot from CreateDescData that covers every group and task visited here.
    ''' Otherwise the index error is logged and the restore stops partway.
    ''' </summary>
    Public Sub ApplyDescData(Optional ByVal d_Type As Declarations.DescriptionType = Declarations.DescriptionType.Workflow, Optional ByVal groupindex As Integer = -1, Optional ByVal taskindex As Integer = -1)
        Try
            Dim gi0 As Integer
            Dim gi1 As Integer
            If d_Type = Declarations.DescriptionType.TaskGroup Then
                gi0 = groupindex
                gi1 = gi0
            ElseIf d_Type = Declarations.DescriptionType.Workflow Then
                gi0 = 0
                gi1 = TaskGroup_Max
            End If

            For g As Integer = 0 To TaskGroup_Max
                For t As Integer = 0 To Declarations.SysGroupData(g).MaxTasks
                    With Declarations.EditWorkFlow.TaskGroups(g).Tasks(t)
                        .GroupNo = DescData(g)(t).GroupIndex
                        .TaskNo = DescData(g)(t).TaskIndex
                        .Name = DescData(g)(t).TaskName
                        ' TaskNo is written twice. Taskposition wins, and both were taken from
                        ' TaskNo.
                        .TaskNo = DescData(g)(t).Taskposition
                        ' The editor's "Deck Group n" labels are refreshed only for group indexes
                        ' that actually change.
                        If (Not .InputGroupIndex = DescData(g)(t).InGroupIndex) Then
                            .InputGroupIndex = DescData(g)(t).InGroupIndex
                            GlobalForms.we.UpdateInputGroup(g, t, $"Deck Group {.InputGroupIndex}")
                        End If

                        If (Not .AuxGroupIndex = DescData(g)(t).AuxGroupIndex) Then
                            .AuxGroupIndex = DescData(g)(t).AuxGroupIndex
                            GlobalForms.we.UpdateAuxGroup(g, t, $"Deck Group {.AuxGroupIndex}")
                        End If

                        If (Not .OutputGroupIndex = DescData(g)(t).OutGroupIndex) Then
                            .OutputGroupIndex = DescData(g)(t).OutGroupIndex
                            GlobalForms.we.UpdateOutputGroup(g, t, $"Deck Group {.OutputGroupIndex}")
                        End If
                        ' The loop uses the task's current variable count, so the snapshot must
                        ' hold at least that many variables.
                        For v As Integer = 0 To Declarations.EditWorkFlow.TaskGroups(g).Tasks(t).Variables.Count - 1
                            .Variables(v) = DescData(g)(t).Variables(v)

                        Next

                        ' Redraws each task button so it shows the restored variables.
                        GlobalForms.we.Display_TaskButton_Variable(g, t)

                    End With


                Next
            Next

        Catch ex As Exception
            SysDebug.WriteDebugError(ex)
        End Try
    End Sub

End Module
