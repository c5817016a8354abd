Imports System.Drawing.Drawing2D
Imports daltaRa.ApplicationLayer
Imports daltaRa.PresentationLayer
Imports daltaRa.Common
Imports daltaRa.Database
Imports daltaRa.Declarations
Imports daltaRa.ProtocolTable
Imports daltaRa.Sampler
Imports daltaRa.Validator
Imports daltaRa.Tasks.Common

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Editor_Tubes
    Inherits Form
    Implements Common.Interfaces_C.iDS, Interfaces_VB.iFormDisplay_New

    Private components As System.ComponentModel.IContainer

    Dim spemxCartridgeSelector As SPEmxCartridgeTypeSelector = Nothing
#Region "Main Macro Editor Components"
    Private MyOwner As Form
    Private DeckHeader As TableLayoutPanel
    Private EditObj As New List(Of List(Of but_TubeButton))
    Private EditID_But() As but_SimpleButton
    Private DeckSelect As TableLayoutPanel
    Private GroupHolder As TableLayoutPanel
    Private PosOffset As Integer
    Private pnlObj As pnl_SimplePanel
    Private but_func(18) As ButtonProperties
    Private loaded As Boolean = False
    Private ObjCount As Integer
    Private VisibleMats As Integer = 8
    Private VisibleAccMats As Integer = 4
    Private MatWidth As Integer = 440
    Private VolChanged As Boolean = False
    Private AllVolChanged As Boolean = False
    Private PnlSettings As pnl_SimplePanel
    Private butSetStart As but_SimpleButton
    Private butSetEnd As but_SimpleButton
    Private ActiveTube As but_TubeButton
    Private SPECartridgeRestrict1Pos As pnl_SimplePanel
    Private MenuArray(8) As String
    Private pnl_Menu As pnl_SimplePanel
    Private pnlButNumb As pnl_SimplePanel
    Private btnTubeHeight As but_ListButton
    Private but_CapTypeSelect As but_ListButton
    Private ButVol As New List(Of but_ListButton)
    Private pnlVol As New List(Of but_ListButton)
    Private NumberOfButs As Int32 = 0
    Private VisibleButs As Int32 = 5
    Private TopBut As Int32 = 0
    Private ButFunc(18) As but_SimpleButton
    Private ArrowButHeight As Integer = sn(36)
    ''' <summary>
    ''' -1 means no group has been chosen.
    ''' </summary>
    Private Selected_Group As Integer = -1
    Private asCollection As Boolean = False
    Private _IsTubeTypeSelected As Boolean = True
    Private _IsTubeHeightSelected As Boolean = True
    Private _EdRacks As New List(Of DbRack)
    Private _EdDeckGroup As New wfDeckGroup()
    Private ScaleFactor As Single = 1.0
    Private ScrollEnabled As Boolean = False
    Private MoveCounter As Integer = 0
    Private ButtonHeight As Integer = sn(30)
    Private _GroupID As String = String.Empty
    Private task As daltaRa.Tasks.Common.wfTaskBase

    Private MaxFuncButs As Integer = -1


#End Region
#Region "Accessory_Editor Deck"
    Private IsAccessory As Boolean = False
    Private pnlHeader_new As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Private _UiEditor As UIEditor
    Public but_Menu(2) As but_SimpleButton  ' As ButtonProperties
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
#End Region

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs even if disposing the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Editor_Tubes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(3, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(36, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1278, 798)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Tube_Editor"
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' Builds the editor for one deck group: header and menu first, then racks cloned into
    ''' _EdRacks, then the tube or accessory layout. The form stays hidden until it is built,
    ''' and failures inside the try are rethrown to the caller.
    ''' </summary>
    Public Sub LoadForm(ByVal sender As Form, ByVal data As Deck_Data, ByVal selectedGroup As Integer, Optional ByVal IsVolumeSet As Boolean = True)
        ' Double buffering with user painting keeps the many rack and tube controls from
        ' flickering while the range is painted.
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
        Me.Visible = False
        Selected_Group = selectedGroup
        MyOwner = sender

        Header_New.SetSize_New(Me, False, True)
        DrawHeader_New("")
        DisplayPageMenu()

        ' A task is resolved only when both indexes are set. Otherwise the caller's data
        ' object is itself marked Undefined, so the change is visible outside this form.
        If data.GroupIndex > -1 And data.TaskIndex > -1 Then
            task = CType(EditWorkFlow.TaskGroups(data.GroupIndex).Tasks(data.TaskIndex), wfTaskBase)
            _GroupID = GetGroupID(data.GroupType, task)
        Else
            data.GroupIsType = EnumGroupIs.Undefined
            data.GroupType = EnumGroupType.Undefined
        End If

        m_data = data
        EditObj.Clear()
        _EdRacks.Clear()
        ' Fills 23 empty placeholders so that rack indexes 0 to 22 are always valid.
        ' Assignment by index does not grow the list, so gWFRacks must not hold more than 23
        ' entries.
        Dim r As Integer = 0
        While r < 23
            _EdRacks.Add(New DbRack())
            r = r + 1
        End While
        For idx As Integer = 0 To DeckData.gWFRacks.Count - 1
            ' Racks that do not exist keep their empty placeholder.
            If DeckDisplay.RackExists(idx, DeckData.gWFRacks) Then _EdRacks(idx) = DeckData.gWFRacks(idx).Clone()
        Next
        Try
            ' selectedGroup must be a valid index into DeckGroups. An out-of-range value
            ' throws and is rethrown below.
            _EdDeckGroup = EditWorkFlow.DeckGroups(selectedGroup).Clone()
            ObjectType = data.GroupObjType
            ' String.Equals is case-sensitive, so any other spelling, such as "filter", falls
            ' through to the tube editor.
            If _EdDeckGroup.GroupObjType.Equals("FILTER") Then
                _UiEditor = UIEditor.Filter
            ElseIf _EdDeckGroup.GroupObjType.Equals("SPEED") Then
                _UiEditor = UIEditor.SPEED
            Else
                _UiEditor = UIEditor.Tube
            End If
            ' Any casing of SPEED is shown as "SPEed"; every other type goes through
            ' NormalCase. A null GroupObjType throws here.
            If ObjectType.ToUpper = "SPEED" Then
                ObjectType = "SPEed"
            Else
                ObjectType = NormalCase(ObjectType)
            End If
            ' isPorts is true when the group type matches any port name or one of DNI_PORT,
            ' DLI_PORT or SINGLE.
            If _EdDeckGroup.IsType(_STR.Cat(SMPORT.GetAllPorts(), "DNI_PORT", "DLI_PORT", "SINGLE"), -1) Then
                isPorts = True
            Else
                isPorts = False
            End If
            ' The range as it stood on entry, captured before any editing of _EdDeckGroup.
            PrevStartPos = _EdDeckGroup.StartPos
            PrevEndPos = _EdDeckGroup.EndPos
            PrevStartRack = _EdDeckGroup.StartRack
            PrevEndRack = _EdDeckGroup.EndRack

            ' Groups starting on rack 16 or higher use the accessory layout. All other groups
            ' use the tube layout.
            If _EdDeckGroup.GroupStartRack > 15 Then
                Loadform_AccEditor(sender, data)
            Else
                Loadform_TubeEditor(sender, data)
            End If

        Catch ex As Exception
            ' Rethrow keeps the original stack trace for the caller.
            Throw

        End Try
    End Sub
    Private Sub DrawHeader_New(ByVal header_Text As String)
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader_new, header_Text)
    End Sub
    Private Sub DisplayPageMenu()
        '0,Accept Changes,,Blue,
        MenuArray(0) = "0,Accept Changes,,Blue," & 17.ToString
        MenuArray(0) = "0,Accept Changes,,Blue," & 17.ToString
        Page_Menus_New.DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)
    End Sub
    Private Sub Loadform_TubeEditor(ByVal owner As Form, ByVal data As Deck_Data)
        Try

            Header_New.HeaderText(pnlHeader_new, "Tube Editor")
            ' The test is > 0, not > -1, so group 0 gets an empty sub-header. It also keeps
            ' task.Name from being read when task was never resolved.
            If data.GroupIndex > 0 AndAlso data.TaskIndex > -1 Then
                Header_New.SubHeaderText(pnlHeader_new, String.Format("{0}s for Task {1} - {2}", _GroupID, daltaRa.Editor.GetTaskNo(data.GroupIndex, data.TaskIndex), task.Name))
            Else
                Header_New.SubHeaderText(pnlHeader_new, "")
            End If

            Dim groupLength As Integer = 0
            Dim TubeCount As Integer = 0
            ' The deck is as wide as the summed mat spans of the racks that exist. For
            ' example, racks 2 to 4 with spans 2, 1 and 2 give TotalMats = 5.
            groupSpan = 0
            For r As Integer = _EdDeckGroup.GroupStartRack To _EdDeckGroup.GroupEndRack
                If DeckDisplay.RackExists(r) Then
                    groupSpan = groupSpan + _EdRacks(r).RackClass.MatSpan
                    TubeCount += _EdRacks(r).MaxObjects
                End If
            Next
            TotalMats = groupSpan
            groupLength = (_EdDeckGroup.GroupEndRack - _EdDeckGroup.GroupStartRack) + 1

            DrawDeck(TotalMats) ' is necessary. not just extra
            Install_Racks()
            ' Objects are drawn before SetTubes_ByGroup marks the group's members and
            ' PaintRange colours them. Reversing these steps leaves nothing to mark.
            For MyRackPos As Integer = _EdDeckGroup.GroupStartRack To _EdDeckGroup.GroupEndRack
                If DeckDisplay.RackExists(MyRackPos, _EdRacks) Then
                    DeckDisplay.DrawDeckObjects(Me, EditRack, EditObj, MyRackPos, _EdRacks(MyRackPos))
                End If
            Next
            DeckDisplay.SetTubes_ByGroup(EditObj, _EdDeckGroup, Selected_Group, Nothing)
            DeckDisplay.PaintRange(Me, Selected_Group, EditObj, _EdDeckGroup.GroupStartRack, _EdDeckGroup.GroupEndRack)
            checkpos()

            DrawFunctionButtons()
            ' Only the group's StartRack decides whether the volume message is shown.
            If _EdRacks(_EdDeckGroup.StartRack).RackClass.HasVolumeRange = False Then ManageMsg()
            ObjNumbering = Obj_Numbering.ObjNo
            SetObjNumbering(ObjNumbering)
            ' Redrawn after the numbering mode is set, so the objects show the new numbers.
            drawAllDeckObjects()


        Catch
            Throw
        End Try
    End Sub
    Private Sub drawAllDeckObjects()
        For MyRackPos As Integer = _EdDeckGroup.GroupStartRack To _EdDeckGroup.GroupEndRack
            If DeckDisplay.RackExists(MyRackPos, _EdRacks) Then
                DeckDisplay.DrawDeckObjects(Me, EditRack, EditObj, MyRackPos, _EdRacks(MyRackPos))
            End If
        Next
    End Sub
    Private Sub Loadform_AccEditor(ByVal owner As Form, ByVal data As Deck_Data)
        Try
            If data.GroupIndex > 0 AndAlso data.TaskIndex > -1 Then
                Header_New.SubHeaderText(pnlHeader_new, String.Format("{0}s for Task {1} - {2}", _GroupID, daltaRa.Editor.GetTaskNo(data.GroupIndex, data.TaskIndex), task.Name))
            Else
                Header_New.SubHeaderText(pnlHeader_new, "")
            End If
            ' The accessory layout is chosen from the class of the first rack in the group.
            DrawAccDeck(_EdRacks(_EdDeckGroup.GroupStartRack).ClassID)
            Install_Acccessory()
            ' Unlike the tube editor, every rack in the range is drawn, including empty
            ' placeholders.
            For MyRackPos As Integer = _EdDeckGroup.GroupStartRack To _EdDeckGroup.GroupEndRack
                DeckDisplay.DrawDeckObjects(Me, EditRack, EditObj, MyRackPos, _EdRacks(MyRackPos))
            Next
            Dim Result1 As Boolean = _EdDeckGroup.IsType(ObjectType)
            DeckDisplay.SetTubes_ByGroup(EditObj, _EdDeckGroup, Selected_Group, Nothing)
            DeckDisplay.PaintRange(Me, Selected_Group, EditObj, _EdDeckGroup.GroupStartRack, _EdDeckGroup.GroupEndRack)
            checkpos()
            ' Set only after the accessory deck is drawn, and before the function buttons are
            ' built.
            IsAccessory = True
            DrawFunctionButtons()
            ObjNumbering = Obj_Numbering.ObjNo
            SetObjNumbering(ObjNumbering)
        Catch ex As Exception
            ' Failures here are logged and not rethrown, so LoadForm returns normally.
            PresentationLayer.Debug.DebugHelper.WriteDebugError(ex)
        End Try
    End Sub
End Class
