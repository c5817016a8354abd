Imports System.Threading
Imports daltaRa.Common
Imports daltaRa.Commands
Imports daltaRa.Data
Imports daltaRa.Sampler
Imports daltaRa.PresentationLayer.Models

''' <summary>
''' The deck calibration run on the instrument (Deck_Calibrate): each axis the page selected
''' (Calibration.CalibAxes, in the page's order XY, Z, TY, TZ, B, R) is measured by searching,
''' at crawl speed, for the contact the instrument reports ("BUMP") against the calibration
''' plates, the deck, the tool rack and the foot's stops, with the calibration off so positions
''' are the axes' own. From the measured against the nominal positions it works out the values
''' Calibration converts deck positions with, writes them to the instrument with today's date
''' and reads them back. The page follows it through the graphic commands (Update_cf_cd,
''' CalibrateNewPosition, WriteText, DrawCalibDataPanel, CalibrationExit) and the calibration data
''' file (CalibDataWriter).
''' </summary>
Public Class DeckCalibration
    Implements IDisposable

    ''' <summary>
    ''' Set by the page's Stop Calibration: the run stops before its next measurement.
    ''' </summary>
    Public DoAbort As Boolean = False

    ' A search starts K_APPROACH before the nominal position and runs K_OVERTRAVEL past it at
    ' K_CRAWL mm/s (degrees for R); a plate's locating hole is found from its walls, K_HOLE
    ' from its centre.
    Private Const K_APPROACH As Single = 2
    Private Const K_OVERTRAVEL As Single = 3
    Private Const K_CRAWL As Single = 2
    Private Const K_HOLE As Single = 3
    ' Heights as the page's tests use them: the foot, the skim above a surface, the safe Z and
    ' the calibration post.
    Private Const K_FOOT As Single = 70
    Private Const K_SKIM As Single = 2
    Private Const K_SAFE_Z As Single = 150
    Private Const K_POST_HEIGHT As Single = 140
    ''' <summary>
    ''' How far the fitted calibration probe reaches below the foot.
    ''' </summary>
    Private Const K_PROBE_LENGTH As Single = 10
    ' The tool rack's pickup where an uncalibrated instrument has it.
    Private Const K_TOOL_RACK_Y As Single = -32
    Private Const K_TOOL_RACK_Z As Single = 33

    Private m_writer As New CalibDataWriter
    Private m_thread As Thread

    Private ReadOnly Property Instrument As daltaRaSampler
        Get
            Return daltaRaSampler.Instance
        End Get
    End Property

    ''' <summary>
    ''' Homes the foot rotation (R), raising the piercer first when asked, so the probe can be
    ''' fitted or taken out. False when the instrument fails.
    ''' </summary>
    Public Function Init_R(ByVal waitForCompletion As Boolean, ByVal raisePiercer As Boolean) As Boolean
        Try
            If raisePiercer AndAlso MoveCommands.Instance.MultiMove(G:=0, Gspeed:=Speed.G) <> CompletionCode.SUCCESS Then Return False
            Return Instrument.Initialize(daltaRaSampler.AxisInit.Rotate, waitForCompletion)
        Catch ex As Exception
            Debug.WriteDebugError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Whether the calibration probe is fitted: lowered over the back left plate beside its
    ''' locating hole, the probe touches the plate before the foot would. Sets the sampler's
    ''' ProbeInstalled.
    ''' </summary>
    Public Function CheckProbeFitted(Optional ByVal showMessage As Boolean = False, Optional ByVal quiet As Boolean = False) As Boolean
        Dim fitted As Boolean = False
        Try
            Dim surface As Single = DeckInfo.BasePos - K_FOOT
            ' The surface is where the probe meets it with the foot out at K_FOOT.
            MoveCommands.Instance.MultiMove(Z:=0, Zspeed:=Speed.Z, F:=K_FOOT, Fspeed:=Speed.F)
            MoveTo(New PointF(CalibrationPoint(0).X + 2 * K_HOLE, CalibrationPoint(0).Y), K_SAFE_Z)
            fitted = Search("Z", surface - K_PROBE_LENGTH - K_APPROACH, surface - K_PROBE_LENGTH / 2).HasValue
            MoveCommands.Instance.MultiMove(Z:=K_SAFE_Z, Zspeed:=Speed.Z)
        Catch ex As Exception
            Debug.WriteDebugError(ex)
        End Try
        Instrument.ProbeInstalled = If(fitted, daltaRaSampler.ProbeInstall.Yes, daltaRaSampler.ProbeInstall.No)
        If showMessage AndAlso Not quiet Then
            Messages.DispMsg(If(fitted, "The calibration probe is fitted", "The calibration probe is not fitted"), "OK")
        End If
        Return fitted
    End Function

    ''' <summary>
    ''' Whether the calibration post stands on the deck: the probe meets the post's top.
    ''' </summary>
    Public Function checkCalibrationPostInstalled() As Object
        Try
            MoveTo(New PointF(165, 165.5F), K_SAFE_Z - K_POST_HEIGHT)
            Dim top As Single = DeckInfo.BasePos - K_FOOT - K_POST_HEIGHT - K_PROBE_LENGTH
            Dim found As Boolean = Search("Z", top - K_APPROACH, top + K_OVERTRAVEL).HasValue
            MoveCommands.Instance.MultiMove(Z:=K_SAFE_Z - K_POST_HEIGHT, Zspeed:=Speed.Z)
            Return found
        Catch ex As Exception
            Debug.WriteDebugError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the calibration on its own thread and returns at once.
    ''' </summary>
    Public Sub StartAsync(ByVal serialNumber As String)
        m_thread = New Thread(Sub() Run(serialNumber)) With {.IsBackground = True, .Name = "Deck calibration"}
        m_thread.Start()
    End Sub

    ''' <summary>
    ''' The calibration of the selected axes, written to the instrument and read back. It ends
    ''' with CalibrationExit: with no text when it completed, with the reason when it did not.
    ''' </summary>
    Friend Sub Run(ByVal serialNumber As String)
        Dim cal As Calibration = Calibration.Instance
        Dim applied As Boolean = cal.ApplyCalibration
        Dim axes As String = cal.CalibAxes.PadRight(6, "0"c)
        ' As a workflow run does, the page's graphic commands are handed on without waiting, so
        ' that what the page does with them may itself talk to the instrument.
        Dim multiThread As Boolean = Status.MultiThreadMode
        Status.MultiThreadMode = True
        Try
            m_writer.GetCalibFileName(serialNumber)
            Report(String.Format("Deck calibration of daltaRa {0} started {1:dd MMM yyyy HH:mm}", serialNumber, DateTime.Now), True)
            cal.ApplyCalibration = False

            If axes(0) = "1"c Then CalibrateXY(cal)
            If axes(2) = "1"c Then CalibrateToolRackY(cal)
            If axes(3) = "1"c Then CalibrateToolRackZ(cal)
            If axes.Substring(1, 1) & axes.Substring(4, 2) <> "000" Then
                ' The foot itself touches for Z, the bumper and the rotation.
                If axes(0) = "1"c OrElse axes(2) = "1"c OrElse axes(3) = "1"c Then RemoveProbe()
                If axes(1) = "1"c Then CalibrateZ(cal)
                If axes(4) = "1"c Then CalibrateBumper(cal)
                If axes(5) = "1"c Then CalibrateRotation(cal)
            End If
            CheckAbort()

            cal.Calib_Date = CSng(DateTime.Now.ToString("yyMMdd"))
            If Not cal.SaveCalibData() Then Throw New CommandException("The calibration data could not be written to the daltaRa")
            cal.LoadCalibData(True)
            AuditTrailsModel.ReportAction("System", "Calibrate Deck", EnumAuditEventLabel.NEW_CALIBRATION_DATA.ToString())
            ' The page's header (Last Calibrated) and values are redrawn from the data read back.
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.DrawCalibDataPanel)
            Display(Calib.CalibPos.None, "")
            Report("Calibration completed and written to the daltaRa", True)
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.CalibrationExit)
        Catch ex As Exception
            Debug.WriteDebugError(ex)
            ' A contact outside a search (a bumper fault) is cleared as Search clears its own.
            Try
                Instrument.ClearCurrentFault()
            Catch clearEx As Exception
                Debug.WriteDebugError(clearEx)
            End Try
            Display(Calib.CalibPos.None, "")
            Report("Calibration stopped: " & ex.Message, False)
            wfGraphicRouter.FireCommand(EnumGraphicCommandID.CalibrationExit, Text(ex.Message))
        Finally
            cal.ApplyCalibration = applied
            Status.MultiThreadMode = multiThread
        End Try
    End Sub

#Region "Axes"

    ''' <summary>
    ''' The four corner points of the calibration plates at positions 1 and 15 (the page's
    ''' test points): back left, front left, front right, back right.
    ''' </summary>
    Private Function CalibrationPoint(ByVal index As Integer) As PointF
        Dim left As Single = If(CalibDataWriter.usingCalibrationPost, 220, 110)
        Return {New PointF(left, 0), New PointF(left, 330), New PointF(770, 330), New PointF(770, 0)}(index)
    End Function

    Private ReadOnly Corner As Calib.CalibPos() = {Calib.CalibPos.Back_Left, Calib.CalibPos.Front_Left, Calib.CalibPos.Front_Right, Calib.CalibPos.Back_Right}

    ''' <summary>
    ''' X and Y: the centre of each corner's locating hole, found from its walls, against the
    ''' corner; offsets, gradients and cross terms fitted over the four.
    ''' </summary>
    Private Sub CalibrateXY(ByVal cal As Calibration)
        Dim dx(3), dy(3), x(3), y(3) As Single
        Dim zIn As Single = DeckInfo.BasePos - K_FOOT - K_SKIM
        For i As Integer = 0 To 3
            CheckAbort()
            Dim p As PointF = CalibrationPoint(i)
            Display(Corner(i), "X and Y")
            MoveTo(p, zIn)
            Dim cx As Single = (Contact("X", p.X, p.X - K_HOLE - K_OVERTRAVEL) + Contact("X", p.X, p.X + K_HOLE + K_OVERTRAVEL)) / 2
            Dim cy As Single = (Contact("Y", p.Y, p.Y - K_HOLE - K_OVERTRAVEL) + Contact("Y", p.Y, p.Y + K_HOLE + K_OVERTRAVEL)) / 2
            MoveCommands.Instance.MultiMove(Z:=K_SAFE_Z, Zspeed:=Speed.Z)
            x(i) = p.X : y(i) = p.Y
            dx(i) = cx - p.X : dy(i) = cy - p.Y
            Report(String.Format("{0}: X {1:0.000} Y {2:0.000} (nominal {3} {4})", Corner(i), cx, cy, p.X, p.Y))
        Next
        Dim fx As Single() = FitPlane(dx, x, y)
        cal.XOffset = fx(0) : cal.XGrad = fx(1) : cal.X_Coeff = fx(2)
        Dim fy As Single() = FitPlane(dy, x, y)
        cal.YOffset = fy(0) : cal.YGrad = fy(2) : cal.Y_Coeff = fy(1)
    End Sub

    ''' <summary>
    ''' Z: where the foot meets the deck at each corner against where it should (the base less
    ''' the foot); offset, rear and front gradients along X and the rear to front difference.
    ''' </summary>
    Private Sub CalibrateZ(ByVal cal As Calibration)
        Dim points As PointF() = {New PointF(55, 10), New PointF(55, 310), New PointF(825, 310), New PointF(825, 10)}
        Dim d(3) As Single
        MoveCommands.Instance.MultiMove(Z:=0, Zspeed:=Speed.Z, F:=K_FOOT, Fspeed:=Speed.F)
        For i As Integer = 0 To 3
            CheckAbort()
            Display(Corner(i), "Z")
            MoveTo(points(i), K_SAFE_Z)
            Dim surface As Single = DeckInfo.BasePos - Instrument.mm_F
            d(i) = Contact("Z", surface - K_APPROACH, surface + K_OVERTRAVEL) - surface
            MoveCommands.Instance.MultiMove(Z:=K_SAFE_Z, Zspeed:=Speed.Z)
            Report(String.Format("{0}: Z {1:0.000} (nominal {2:0.000})", Corner(i), surface + d(i), surface))
        Next
        Dim z As Single() = FitDeck(d, points(0).X, points(2).X, points(0).Y / SamplerData.K_MAX_Y, points(1).Y / SamplerData.K_MAX_Y)
        cal.ZOffset = z(0) : cal.ZGradRear = z(1) : cal.ZGradFront = z(2) : cal.ZBackToFrontDiff = z(3)
    End Sub

    ''' <summary>
    ''' The tool rack's pickup Y: the probe meets the rack's face coming from the deck.
    ''' </summary>
    Private Sub CalibrateToolRackY(ByVal cal As Calibration)
        CheckAbort()
        Display(Calib.CalibPos.Tool_Rack, "Y")
        MoveTo(New PointF(ToolRackX(), K_TOOL_RACK_Y + K_APPROACH + K_HOLE), K_TOOL_RACK_Z)
        cal.ToolRackOffset_Y = Contact("Y", K_TOOL_RACK_Y + K_APPROACH, K_TOOL_RACK_Y - K_OVERTRAVEL)
        MoveCommands.Instance.MultiMove(Z:=0, Zspeed:=Speed.Z)
        Report(String.Format("Tool rack: Y {0:0.000} (nominal {1})", cal.ToolRackOffset_Y, K_TOOL_RACK_Y))
    End Sub

    ''' <summary>
    ''' The tool rack's pickup Z: the probe meets the rack's top coming down.
    ''' </summary>
    Private Sub CalibrateToolRackZ(ByVal cal As Calibration)
        CheckAbort()
        Display(Calib.CalibPos.Tool_Rack, "Z")
        MoveTo(New PointF(ToolRackX(), K_TOOL_RACK_Y), 0)
        cal.ToolRackOffset_Z = Contact("Z", K_TOOL_RACK_Z - K_APPROACH, K_TOOL_RACK_Z + K_OVERTRAVEL)
        MoveCommands.Instance.MultiMove(Z:=0, Zspeed:=Speed.Z)
        Report(String.Format("Tool rack: Z {0:0.000} (nominal {1})", cal.ToolRackOffset_Z, K_TOOL_RACK_Z))
    End Sub

    ''' <summary>
    ''' The foot bumper: how far the foot travels on the deck before the bumper trips.
    ''' </summary>
    Private Sub CalibrateBumper(ByVal cal As Calibration)
        CheckAbort()
        Display(Calib.CalibPos.Bumper, "Bumper")
        Dim p As New PointF(55, 10)
        MoveTo(p, K_SAFE_Z)
        MoveCommands.Instance.MultiMove(Z:=DeckInfo.BasePos - K_FOOT, Zspeed:=Speed.Z, F:=K_FOOT, Fspeed:=Speed.F)
        cal.Bumper_Offset = Contact("F", K_FOOT, K_FOOT + K_OVERTRAVEL) - K_FOOT
        MoveCommands.Instance.MultiMove(Z:=K_SAFE_Z, Zspeed:=Speed.Z, F:=K_FOOT, Fspeed:=Speed.F)
        Report(String.Format("Foot bumper: {0:0.000}", cal.Bumper_Offset))
    End Sub

    ''' <summary>
    ''' The foot rotation: the angle at which the foot meets its stop from 0.
    ''' </summary>
    Private Sub CalibrateRotation(ByVal cal As Calibration)
        CheckAbort()
        Display(Calib.CalibPos.Foot_Rotation, "Rotation")
        MoveTo(CalibrationPoint(0), K_SAFE_Z)
        cal.Rotate_Offset = Contact("R", -K_APPROACH, K_OVERTRAVEL)
        MoveCommands.Instance.MultiMove(R:=0, Rspeed:=Speed.R)
        Report(String.Format("Foot rotation: {0:0.000}", cal.Rotate_Offset))
    End Sub

    Private Function ToolRackX() As Single
        Return SysData.UofW.Settings.GetSingle("Tool_First_X").SingleValue
    End Function

    ''' <summary>
    ''' The probe comes out before the foot touches: the piercer is raised, the user asked to
    ''' take the probe out, until it is no longer detected (in demo mode once).
    ''' </summary>
    Private Sub RemoveProbe()
        Do
            CheckAbort()
            If Not Init_R(True, True) Then Throw New CommandException("The foot rotation could not be initialised")
            AskUser("Remove the calibration probe then press Continue")
        Loop Until Mode.IsDemo OrElse Not CheckProbeFitted(False, True)
        Instrument.ProbeInstalled = daltaRaSampler.ProbeInstall.No
    End Sub

#End Region

#Region "Moves and fits"

    ''' <summary>
    ''' Raised to the safe height (or left where it is higher, as at the tool rack), over the
    ''' point, then down to z.
    ''' </summary>
    Private Sub MoveTo(ByVal p As PointF, ByVal z As Single)
        MoveCommands.Instance.MultiMove(Z:=Math.Min(Math.Min(K_SAFE_Z, z), Instrument.mm_ZSet), Zspeed:=Speed.Z)
        MoveCommands.Instance.MultiMove(X:=p.X, Xspeed:=Speed.X, Y:=p.Y, Yspeed:=Speed.Y, R:=0, Rspeed:=Speed.R)
        MoveCommands.Instance.MultiMove(Z:=z, Zspeed:=Speed.Z)
    End Sub

    ''' <summary>
    ''' The axis position at which the instrument reports contact while the axis crawls from
    ''' start to finish (Nothing when it reaches finish untouched); the axis then goes back to
    ''' start.
    ''' </summary>
    Private Function Search(ByVal axis As String, ByVal start As Single, ByVal finish As Single) As Single?
        Dim m As MoveCommands = MoveCommands.Instance
        Dim found As Single? = Nothing
        Select Case axis
            Case "X" : m.MultiMove(X:=start, Xspeed:=Speed.X)
            Case "Y" : m.MultiMove(Y:=start, Yspeed:=Speed.Y)
            Case "Z" : m.MultiMove(Z:=start, Zspeed:=Speed.Z)
            Case "F" : m.MultiMove(F:=start, Fspeed:=Speed.F)
            Case "R" : m.MultiMove(R:=start, Rspeed:=Speed.R)
        End Select
        Dim cc As CompletionCode
        Select Case axis
            Case "X" : cc = m.MultiMove(X:=finish, Xspeed:=K_CRAWL, waitFor:="BUMP")
            Case "Y" : cc = m.MultiMove(Y:=finish, Yspeed:=K_CRAWL, waitFor:="BUMP")
            Case "Z" : cc = m.MultiMove(Z:=finish, Zspeed:=K_CRAWL, waitFor:="BUMP")
            Case "F" : cc = m.MultiMove(F:=finish, Fspeed:=K_CRAWL, waitFor:="BUMP")
            Case "R" : cc = m.MultiMove(R:=finish, Rspeed:=K_CRAWL, waitFor:="RBUMP")
        End Select
        If cc = CompletionCode.SUCCESS Then
            Instrument.GetPosition(False)
            Select Case axis
                Case "X" : found = Instrument.mm_X
                Case "Y" : found = Instrument.mm_Y
                Case "Z" : found = Instrument.mm_Z
                Case "F" : found = Instrument.mm_F
                Case "R" : found = Instrument.mm_R
            End Select
            Instrument.ClearCurrentFault()
        End If
        Select Case axis
            Case "X" : m.MultiMove(X:=start, Xspeed:=Speed.X)
            Case "Y" : m.MultiMove(Y:=start, Yspeed:=Speed.Y)
            Case "Z" : m.MultiMove(Z:=start, Zspeed:=Speed.Z)
            Case "F" : m.MultiMove(F:=start, Fspeed:=Speed.F)
            Case "R" : m.MultiMove(R:=start, Rspeed:=Speed.R)
        End Select
        Return found
    End Function

    ''' <summary>
    ''' A contact the calibration needs: none ends the calibration.
    ''' </summary>
    Private Function Contact(ByVal axis As String, ByVal start As Single, ByVal finish As Single) As Single
        Dim found As Single? = Search(axis, start, finish)
        If Not found.HasValue Then
            Throw New CommandException(String.Format("No contact on the {0} axis between {1} and {2}. Check the calibration plates and the probe", axis, start, finish))
        End If
        Return found.Value
    End Function

    ''' <summary>
    ''' d = offset + gradX·x + gradY·y over the four corners (back left, front left, front
    ''' right, back right), as offset, gradX, gradY: each gradient the mean of the two sides
    ''' along it, the offset the mean of what is left.
    ''' </summary>
    Friend Shared Function FitPlane(ByVal d As Single(), ByVal x As Single(), ByVal y As Single()) As Single()
        Dim gradX As Single = ((d(3) - d(0)) / (x(3) - x(0)) + (d(2) - d(1)) / (x(2) - x(1))) / 2
        Dim gradY As Single = ((d(1) - d(0)) / (y(1) - y(0)) + (d(2) - d(3)) / (y(2) - y(3))) / 2
        Dim offset As Single = 0
        For i As Integer = 0 To 3
            offset += (d(i) - gradX * x(i) - gradY * y(i)) / 4
        Next
        Return {offset, gradX, gradY}
    End Function

    ''' <summary>
    ''' The Z terms Calibration converts with, d = ZOffset + x·(ZGradRear + (ZGradFront −
    ''' ZGradRear)·t) + ZBackToFrontDiff·t, from the corners (back left, front left, front
    ''' right, back right) at xLeft and xRight, tRear and tFront: ZOffset, ZGradRear,
    ''' ZGradFront, ZBackToFrontDiff.
    ''' </summary>
    Friend Shared Function FitDeck(ByVal d As Single(), ByVal xLeft As Single, ByVal xRight As Single, ByVal tRear As Single, ByVal tFront As Single) As Single()
        Dim rear As Single = (d(3) - d(0)) / (xRight - xLeft)
        Dim front As Single = (d(2) - d(1)) / (xRight - xLeft)
        Dim change As Single = (front - rear) / (tFront - tRear)
        Dim gradRear As Single = rear - change * tRear
        Dim atRear As Single = d(0) - xLeft * rear
        Dim atFront As Single = d(1) - xLeft * front
        Dim backToFront As Single = (atFront - atRear) / (tFront - tRear)
        Return {atRear - backToFront * tRear, gradRear, gradRear + change, backToFront}
    End Function

#End Region

#Region "Page"

    ''' <summary>
    ''' Waits until the user has answered the message on the page the calibration's graphic
    ''' commands go to (none: at once).
    ''' </summary>
    Private Sub AskUser(ByVal message As String)
        Dim page As Form = Graphics_Interpreter.Active_Form
        If page Is Nothing OrElse Not page.IsHandleCreated Then Exit Sub
        page.Invoke(Sub()
                        FrmDialog.DisplayMessage(message, "Continue", page)
                        FrmDialog.ShowDialog(page)
                    End Sub)
    End Sub

    Private Sub CheckAbort()
        If DoAbort Then Throw New CommandException("Calibration stopped by the user")
    End Sub

    Private Sub Display(ByVal pos As Calib.CalibPos, ByVal axis As String)
        wfGraphicRouter.FireCommand(EnumGraphicCommandID.Update_cf_cd, pos.ToString() & "," & Text(axis))
    End Sub

    ''' <summary>
    ''' A line for the page's calibration data and the calibration data file; newPage refreshes
    ''' the page's values first.
    ''' </summary>
    Private Sub Report(ByVal line As String, Optional ByVal newPage As Boolean = False)
        wfGraphicRouter.FireCommand(If(newPage, EnumGraphicCommandID.WriteText, EnumGraphicCommandID.CalibrateNewPosition), Text(line))
        Try
            m_writer.WriteCalibData(line)
        Catch ex As Exception
            Debug.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The graphic commands split their arguments at commas.
    ''' </summary>
    Private Shared Function Text(ByVal value As String) As String
        Return value.Replace(",", ";")
    End Function

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        DoAbort = True
    End Sub

End Class

