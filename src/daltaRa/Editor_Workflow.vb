Imports daltaRa.Common
Imports daltaRa.Compiler
Imports daltaRa.Database
Imports daltaRa.Presentation
Imports daltaRa.Tasks.Common
Imports daltaRa.Validator
Imports daltaRa.Workflow
Imports daltaRa.Sampler
Imports System.Drawing.Drawing2D
Imports daltaRa.Presentation.Views
Imports daltaRa.Tasks.Shake
Imports daltaRa.Connectivity
Imports System.Linq
Imports daltaRa.Tasks.DeckCalibration
Imports daltaRa.SysTools
Imports Newtonsoft.Json

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Editor_Workflow
    Inherits System.Windows.Forms.Form
    Implements iFormDisplay_New

    ''' <summary>
    ''' Shared, so a value set by one editor instance is seen by every instance and stays set after
    ''' this form closes.
    ''' </summary>
    Public Shared needToSave As Boolean = False

#Region "Constants"
    ''' <summary>
    ''' All three tube help topics open the same help page.
    ''' </summary>
    Public Const K_HELP_INPUT_TUBES As String = "Tube Group Editor"
    Public Const K_HELP_OUTPUT_TUBES As String = "Tube Group Editor"
    Public Const K_HELP_AUX_OBJECTS As String = "Tube Group Editor"
    ''' <summary>
    ''' VB array bounds are upper indices, so arrays sized with this constant hold 6 slots, indices
    ''' 0 to 5.
    ''' </summary>
    Private Const MAX_FUNC_BUTTONS As Short = 5
#End Region

#Region "Declarations"
    Public Const ERR_SAMPLE_TABLE_TOKEN As String = "[Sample~Table]"

    Private m_workflowName As String = String.Empty
    Private wfID As String = String.Empty
    Private m_workflowRunID As String = String.Empty
    Private m_viewController As WorkflowEditViewController
    ''' <summary>
    ''' The editor starts in Edit mode unless a caller sets another mode.
    ''' </summary>
    Private m_Mode As EditorMode = EditorMode.Edit

#End Region

    Private gutter As Integer

    Public pnl_BottomMenu As pnl_SimplePanel
    Public pnl_BottomMenu_Edit As pnl_SimplePanel
    Public pnl_BottomMenu_Move As pnl_SimplePanel
    ''' <summary>
    ''' Upper bound 7 gives 8 buttons, indices 0 to 7.
    ''' </summary>
    Private but_BottomMenu(7) As but_SimpleButton
    ''' <summary>
    ''' Upper bound 8 gives 9 entries.
    ''' </summary>
    Private MenuArray(8) As String
    ''' <summary>
    ''' Upper bound 9 gives 10 buttons, indices 0 to 9.
    ''' </summary>
    Public but_Menu(9) As but_SimpleButton
    Private pnl_Menu As pnl_SimplePanel
#Region "Declarations"
    Private VarsHaveChanged As Boolean = False 'used to check if there have been a change in Vars selection.
#End Region
#Region "Editor Declarations"
    Private pnlScroll As pnl_SimplePanel
    Private pnlScrollHolder As pnl_SimplePanel
    Private UpArrow As but_IndentedRound
    Private DwnArrow As but_IndentedRound

    Private SkipMessage As pnl_SimplePanel
    Private pnlMessage As pnl_SimplePanel
    Public pnlwait As pnl_SimplePanel
    ''' <summary>
    ''' Starts with a single slot, index 0.
    ''' </summary>
    Private Task(0) As pnl_SimplePanel
    Private SelBut As New List(Of List(Of but_ListButton))
    Private TaskBut As New List(Of List(Of but_TaskButton))
    Private InputBut As New List(Of List(Of but_ListButton))
    Private AuxBut As New List(Of List(Of but_ListButton))
    Private OutputBut As New List(Of List(Of but_ListButton))

    Private TaskMsg As New List(Of List(Of pnl_SimplePanel))
    Private pnlListInfo As pnl_SimplePanel
    Private ButListInfo As but_IndentedRound
    Private EditorTargetHeight As Single = 0

    Private selected_WFTask As but_TaskButton
    Private NumberOfButs As Integer = 0
    ''' <summary>
    ''' With 8 visible and TopBut at 3, buttons 3 to 10 are the ones on screen.
    ''' </summary>
    Private VisibleButs As Integer = 8 'Number of Buttons visible at one time.
    Private TopBut As Integer = 0 'keeps track of the button on top. Index in the Buttons Array starts at 0
    Private PrevVarsTopBut As Integer = 0 ' VariablesScreen

    Private Edit_Mode As EditMode = EditMode.None
    Private Audit_Type As WFlowEditType = WFlowEditType.None
    Private Prev_EditMode As EditMode = EditMode.None
    Private GroupDataBackUp As Group_Data
    ''' <summary>
    ''' Holds 101 by 101 entries, indices 0 to 100 in each dimension.
    ''' </summary>
    Private TaskDataBacKup(100, 100) As wfTaskBase
    Private m_description As String = String.Empty
    Private editTaskList As New List(Of String)
    ''' <summary>
    ''' Starts True, so closing is treated as possibly needing a save until cleared.
    ''' </summary>
    Private mayNeedToSave As Boolean = True
    Private m_needToValidate As Boolean = False
    Public EditorHolder As pnl_SimplePanel
    Public pnlTaskEditor As pnl_SimplePanel
    Private pnlArrowHolder As pnl_SimplePanel

#End Region
#Region "List Declarations"
    Public pnlListFunc As pnl_SimplePanel  ' panel that holds all functions
    Public pnlListFunc2 As pnl_SimplePanel  ' panel that holds all functions
    Private pnlListScrollHolder As pnl_SimplePanel
    Private pnlListScroll As pnl_SimplePanel
    Private lblListHeader As pnl_SimplePanel
    Private pnlMsg As pnl_SimplePanel
    Private pb As PictureBox
    Private Task_Mode As TaskMode = TaskMode.None
    Private Prev_TaskMode As TaskMode = TaskMode.None
    Public ListUpArrow As but_IndentedRound
    Public ListDwnArrow As but_IndentedRound
    Public SelUpArrow As but_IndentedRound
    Public SelDwnArrow As but_IndentedRound
    Public ButTaskList As List(Of but_ListButton)
    Public But_GroupedTaskList As List(Of List(Of but_ListButton))
    Private butTaskListHeader As List(Of but_ListButton)
    Private ButListFunc(MAX_FUNC_BUTTONS) As but_SimpleButton  ' Functions initially set to 5. This array is used in the Define_Lower_Button_Menu
    Private FuncListMenu(MAX_FUNC_BUTTONS) As String
    Private ListSpacer As Integer = sn(6)
    Private ListButHeight As Integer = sn(45)
    Private NumberOfListButs As Integer = 0
    ''' <summary>
    ''' With 7 visible and TopListBut at 2, list buttons 2 to 8 are the ones on screen.
    ''' </summary>
    Private VisibleListButs As Integer = 7  'Number of Buttons visible at one time.
    Private TopListBut As Integer = 0  'keeps track of the button on top. Index in the Buttons Array starts at 0
    Private InfoActive As Boolean = False
    Private ListHelpForm As frmHelp
#End Region

    '''''''TASK SELECTION'''''
    Private taskList As List(Of DbTask)
#Region "Vars Editor Declarations"
    Public pnlTasks As New List(Of pnl_SimplePanel)
    Public lblVarsHeader As New Label
    Public pnlVarsEditor As pnl_SimplePanel 'holds lblHeader,
    Public pnlVarsScrollHolder As New pnl_SimplePanel
    Public pnlVarsScroll As New pnl_SimplePanel
    Public pnlVarsEdit As New pnl_SimplePanel
    Public VarsUpArrow As New but_IndentedRound
    Public VarsDwnArrow As New but_IndentedRound
    Public butVars As New List(Of but_ListButton)
    Public pnlVars As New List(Of pnl_PullDownMenu)
    Public TaskVariables As List(Of wfTaskVariable)
    Public pnlVarsFunc As but_Button
    Public EditorVarsHolder As Panel
    ' Vars of the selected Task 
    Public ButTool As but_ListButton
    Public ButToolLock As but_SimpleButton
    Private StartingTools As New List(Of String)
    Private UsedTools As New List(Of String)
    Private RemovedTools As New List(Of String)
    Private ButErr As but_SimpleButton
    Private ButNotes As but_SimpleButton
    Private ButTaskName As but_SimpleButton
    Private ButTaskInfo As but_SimpleButton
    Private lblToolHeader As Label
    Public ButVarsFunc(MAX_FUNC_BUTTONS) As but_SimpleButton
    Private FuncVarsMenu(MAX_FUNC_BUTTONS) As ButtonProperties
    Private butClose, butUndo, ButRestoreAll As but_SimpleButton
    Private UndoList() As ArrayList = Nothing
    Private DefaultSortType As VarsSortType = VarsSortType.ByPriority  'Var variable sort type;  Changes to Group variables sort order when using the remobe functionality; 
#End Region
    Private HelpForm As frmHelp
#Region "Task, TaskGroup, Tubes, List  Declarations"
    Dim Counter As Integer
    Dim ListTopBut As Integer
    Dim taskrow As Integer = 0
    Dim Taskcounter As Integer = -1
    Private selected_ListTask As but_ListButton
    Private Task_type As EnumTaskType
    'Tube and Group Variables 
    Dim DefaultInGroup As Integer = -1
    ''' <summary>
    ''' -1 means no default output group has been chosen.
    ''' </summary>
    Dim DefaultOutGroup As Integer = -1
    Public TaskTools() As String
    Private mEditPriority As Integer
    Private ReturnForm As Form
    Public ReturnMessage As String
    Private PrevSelButCol As New Color
    Private NoToolTask As Boolean
    Private hideListOnEdit As Boolean = False
    Private SkipMessageStatus As Boolean = False
    ''' <summary>
    ''' -1 means no group index has been recorded.
    ''' </summary>
    Private originalGroupIndex As Integer = -1
    Private SelectMessage As pnl_SimplePanel
    Private isWFRecovery As Boolean = False
#End Region

#Region "Workflow Declarations & Constants"
    'Do not change this unless you change it in Editor_Workflow also;
    'String should be same in editor workflow and frmAddTask
    Private Const DEFAULT_HEADER_DISPLAYED_IN_TASK_LIST As String = "Liquid Handling Tasks"
    ''' <summary>
    ''' Starts at 0, with no variable groups expanded.
    ''' </summary>
    Private expanded_VariableGoups As Integer = 0
#End Region

    Private PreLoadedWorkflow As wfWorkflow = Nothing

    Public Header_new As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new, but_user_new, but_bat_new, but_settings_new As New but_SimpleButton
    Private startTools_Locked As Boolean = False

    Private m_messageRepository As wfMessageRepository = Nothing

#Region "Variables and events for testing that are currently unstable"

    Private categories As New List(Of String)
    Private tasks As New List(Of DbTask)
    Private categoryOrder As New List(Of catDisp)
    ''' <summary>
    ''' -1 means no index has been recorded yet.
    ''' </summary>
    Private lastIndex As Integer = -1

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Designer components are released only on an explicit Dispose, not when called from
            ' the finalizer.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            ' The Finally ensures the base form is still disposed even if disposing the view
            ' controller throws.
            m_viewController.Dispose() 'View Controller being disposed here.
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Workflow_Editor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(3, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(36, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1278, 798)
        Me.ControlBox = False
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Workflow_Editor"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Makes this form the target of the shared globals and the graphics interpreter each time it
    ''' gains focus, then restores the header above it.
    ''' </summary>
    Private Sub Workflow_Editor_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Graphics_Interpreter.Active_Form = Me
        Header_new.Show()
        My.Forms.BaseForm.BringToFront()
        ' Called after BaseForm is brought forward, so anything it brings to the front ends up
        ' above BaseForm.
        Helpers.BringHideHeaderFormToFrontIfLocked()
    End Sub

    Private Sub Editor_Workflow_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
    End Sub

    ''' <summary>
    ''' Runs when the base Dispose raises Disposed, so this cleanup comes after the view controller
    ''' has been disposed in Dispose.
    ''' </summary>
    Private Sub Workflow_Editor_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ExitCleanUp()
    End Sub

    Private Sub Workflow_Editor_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    End Sub

    ''' <summary>
    ''' Closes the task and group editor windows before the fade-out, so none of them outlives this
    ''' form.
    ''' </summary>
    Private Sub Workflow_Editor_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not IsNothing(GlobalForms.te) Then
            GlobalForms.te.Close()
            GlobalForms.te.Dispose()
            ' Clearing the shared references lets later code treat the task editor as not open.
            GlobalForms.te = Nothing
        End If
        If Not IsNothing(GlobalForms.ge) Then
            GlobalForms.ge.Close()
            GlobalForms.ge.Dispose()
            GlobalForms.ge = Nothing
            ' The group-loaded flag is reset only when a group editor window actually existed.
            Editor.Editor_Group_Loaded = False
        End If
        Transition.fade_out(Me, 4)
    End Sub

    ''' <summary>
    ''' Releases the header, menus, scroll panels, task lists and variables editor controls, with
    ''' the view controller last.
    ''' </summary>
    Private Sub ExitCleanUp()
        Helpers.SafeDispose(Header_new)
        Helpers.SafeDispose(but_help_new)
        Helpers.SafeDispose(but_user_new)
        Helpers.SafeDispose(but_bat_new)
        Helpers.SafeDispose(pnl_BottomMenu)
        Helpers.SafeDisposeArray(but_BottomMenu)
        Helpers.SafeDisposeArray(MenuArray)
        Helpers.SafeDisposeArray(but_Menu)
        Helpers.SafeDispose(pnl_Menu)
        Helpers.SafeDispose(pnlScroll)
        Helpers.SafeDispose(pnlScrollHolder)
        Helpers.SafeDispose(UpArrow)
        Helpers.SafeDispose(DwnArrow)
        Helpers.SafeDispose(SkipMessage)
        Helpers.SafeDisposeArray(Task)
        Helpers.SafeDispose2DList(SelBut)
        Helpers.SafeDispose2DList(AuxBut)
        Helpers.SafeDispose2DList(InputBut)
        Helpers.SafeDispose2DList(TaskBut)
        Helpers.SafeDispose2DList(OutputBut)
        Helpers.SafeDispose(selected_WFTask)
        Helpers.SafeDispose(EditorHolder)
        Helpers.SafeDispose(pnlTaskEditor)
        Helpers.SafeDispose(pnlArrowHolder)
        Helpers.SafeDispose(pnlListFunc)
        Helpers.SafeDispose(pnlListScrollHolder)
        Helpers.SafeDispose(pnlListScroll)
        Helpers.SafeDispose(lblListHeader)
        Helpers.SafeDispose(pb)
        Helpers.SafeDispose(ListUpArrow)
        Helpers.SafeDispose(ListDwnArrow)
        Helpers.SafeDispose(SelUpArrow)
        Helpers.SafeDispose(SelDwnArrow)
        Helpers.SafeDisposeArray(ButTaskList)
        Helpers.SafeDisposeArray(ButListFunc)
        Helpers.SafeDispose(pnlVarsEditor)
        Helpers.SafeDispose(pnlVarsEdit)
        Helpers.SafeDispose(pnlVarsFunc)
        Helpers.SafeDispose(EditorVarsHolder)
        Helpers.SafeDispose(pnlVarsScrollHolder)
        Helpers.SafeDispose(pnlVarsScroll)
        Helpers.SafeDispose(lblVarsHeader)
        Helpers.SafeDispose(lblToolHeader)
        Helpers.SafeDispose(VarsUpArrow)
        Helpers.SafeDispose(VarsDwnArrow)
        Helpers.SafeDisposeList(butVars)
        Helpers.SafeDispose(ButTool)
        Helpers.SafeDispose(ButErr)
        Helpers.SafeDisposeArray(ButVarsFunc)
        Helpers.SafeDisposeArray(FuncVarsMenu)
        Helpers.SafeDispose(selected_ListTask)
        Helpers.SafeDisposeArray(TaskTools)
        Helpers.SafeDispose(m_viewController)
    End Sub

    ''' <summary>
    ''' Plain flag with no side effects on get or set.
    ''' </summary>
    Public Property NeedToValidate() As Boolean
        Get
            Return m_needToValidate
        End Get
        Set(ByVal value As Boolean)
            m_needToValidate = value
        End Set
    End Property

    ''' <summary>
    ''' Gives every task in every group the workflow's deck groups. Groups with no tasks are
    ''' skipped; wf, its TaskGroups and each group's Tasks must not be Nothing.
    ''' </summary>
    Public Sub SetTaskDeckGroups(ByVal wf As wfWorkflow)
        For groupIndex As Integer = 0 To wf.TaskGroups.Count - 1
            For taskIndex As Integer = 0 To wf.TaskGroups(groupIndex).Tasks.Count - 1
                wf.TaskGroups(groupIndex).Tasks(taskIndex).DeckGroups = wf.DeckGroups
            Next
        Next
    End Sub

End Class
