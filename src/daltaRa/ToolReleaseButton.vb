Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Sampler
Imports daltaRa.Commands

Module ToolRelease
    ''' <summary>
    ''' Button that releases the sampler's held tool, connecting to the instrument first when
    ''' needed.
    ''' </summary>
    Public Class ToolReleaseButton
        Inherits but_SimpleButton
        Private parentForm As Form = Nothing
        Private toolWasReleased As Boolean = False

#Region "Constructor(s)"
        ''' <summary>
        ''' Initializes a new instance of the <see cref="ToolReleaseButton"/> class.
        ''' </summary>
        ''' <param name="parentForm">The parent form.</param>
        Public Sub New(ByRef parentForm As Form)
            Me.parentForm = parentForm
            ' With no parent form, nothing is placed, styled or wired, so the button stays inert.
            If ValidArguments() Then
                Dim toolSerialNumber As String = CheckForEngagedTool()

                Me.Parent = parentForm
                Me.Height = 48

                Skin_1.Set_FunctionButton_New(Me, -1)
                ' The position scales with the page size. For example, a 1000 by 800 page gives
                ' Left 820 and Top 720.
                Me.Left = SystemSettings.frmPageWidth * 0.82
                Me.Top = SystemSettings.frmPageHeight * 0.9

                Me.Font = eFont.Font("Arial Narrow", sn(9), FontStyle.Regular)
                ' Width runs from Left to the skin frame's right edge, minus a margin.
                Me.Width = Skin_1.Skin.Background.FramePos_right - Me.Left - sn(40)

                Me.Text = "Tool Release"
                AddHandler Me.ButMouseUp, AddressOf ReleaseTool_Click
            End If

        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="ToolReleaseButton"/> class.
        ''' </summary>
        ''' <param name="parentForm">The parent form.</param>
        ''' <param name="title">The title.</param>
        ''' <param name="top">The top.</param>
        ''' <param name="left">The left.</param>
        ''' <param name="width">The width.</param>
        ''' <param name="height">The height.</param>
        Public Sub New(ByRef parentForm As Form, ByVal title As String, ByVal top As Integer, _
                       ByVal left As Integer, ByVal width As Integer, ByVal height As Integer)
            Me.parentForm = parentForm
            If ValidArguments() Then
                Dim toolSerialNumber As String = CheckForEngagedTool()

                Me.Parent = parentForm
                Me.Height = height

                Skin_1.Set_FunctionButton_New(Me, -1)
                Me.Left = left
                Me.Top = top

                Me.Font = eFont.Font("Arial Narrow", sn(9), FontStyle.Regular)
                Me.Width = width

                Me.Text = title
                AddHandler Me.ButMouseUp, AddressOf ReleaseTool_Click
            End If
        End Sub
#End Region

        Private Function ValidArguments() As Boolean
            Dim IsValid As Boolean = Not IsNothing(parentForm)

            If Not IsValid Then
                SysDebug.WriteDebugError("[ToolReleaseButton Class] Bad parent 'Form' passed into constructor.")
            End If

            Return IsValid
        End Function

        Private Sub ReleaseTool_Click(ByVal sender As Object, ByVal e As MouseEventArgs)
            toolWasReleased = ReleaseTool()
        End Sub

        ''' <summary>
        ''' Shared so it can be called without a button. Connection failure, release failure and any
        ''' exception all return False rather than throwing.
        ''' </summary>
        Public Shared Function ReleaseTool() As Boolean
            Try
                If Not daltaRaSampler.Instance.IsConnected Then
                    ' A non-Good connect result stops here, so a release is never sent without a
                    ' connection.
                    If RunCommands.ConnectToDaltara(True, True, False, True, True, True) <> ConnectReturn.Good Then
                        SysDebug.WriteDebugError("[ToolReleaseButton Class] Could not connect to daltaRa while releasing tool.")
                        Return False
                    End If
                End If

                If ToolCommands.Instance.ReleaseTool() Then
                    Return True
                Else
                    SysDebug.WriteDebugError("[ToolReleaseButton Class] Could not release tool.")
                    Return False
                End If
            Catch ex As Exception
                SysDebug.WriteException("[ToolReleaseButton Class] Problem encountered while releasing tool.")
                Return False
            End Try
        End Function

        Private Function CheckForEngagedTool() As String
            Return SysData.UofW.Settings.GetSingle("ActiveInfo_ToolSerialNo").Value
        End Function

        Public Sub UpdateVisibility()
            ' Visibility is not set at construction. A missing setting value compares equal to an
            ' empty string in VB, so that also hides the button.
            Me.Visible = (CheckForEngagedTool() <> String.Empty)
        End Sub
    End Class
End Module
