Imports System.ComponentModel


<Serializable()>
Partial Public Class xPage_Frame
	Inherits Control
	Implements ICloneable

#Region " Properties "
	Private Authlock As Boolean
	Private ButtonArea As RectangleF
	Private _frameLocation As Point = New Point
	Public Property FrameLocation() As Point
		Get
			Return _frameLocation
		End Get
		Set(ByVal value As Point)
			_frameLocation = value
			Invalidate()
		End Set
	End Property
	Private _frameSize As Size = New Size
	Public Property FrameSize() As Size
		Get
			Return _frameSize
		End Get
		Set(ByVal value As Size)
			_frameSize = value
			Invalidate()
		End Set
	End Property
	Private _Corners As CornersProperty = New CornersProperty(6)
	Public Property Corners() As CornersProperty
		Get
			Return _Corners
		End Get
		Set(ByVal value As CornersProperty)
			_Corners = value
			Invalidate()
		End Set
	End Property
	Private _BorderWidth As Integer = 1
	Public Property BorderWidth() As Integer
		Get
			Return _BorderWidth
		End Get
		Set(ByVal value As Integer)
			_BorderWidth = value
			Invalidate()
		End Set
	End Property

#End Region

#Region " Fields "
	Private counter As Integer

#End Region

#Region " Overrides "

	Public Overloads Function Clone() As Object Implements System.ICloneable.Clone
		Return MyBase.MemberwiseClone
	End Function

#End Region

#Region " Constructor "
	Public Sub New()
		MyBase.New()
		Me.InitializeComponent()
		' SupportsTransparentBackColor with UserPaint lets the constructor and OnPaint set
		' BackColor to Transparent; without it that assignment throws.
		Me.SetStyle(ControlStyles.ResizeRedraw Or _
		  ControlStyles.DoubleBuffer Or _
		  ControlStyles.AllPaintingInWmPaint Or _
		  ControlStyles.UserPaint Or _
		  ControlStyles.SupportsTransparentBackColor, True)

		' Dont call the Resize Sub on instatiate...Resize(Me, System.EventArgs.Empty)->ReSizes Container Actual Size by 2!!!~
		Me.Size = New Size(90, 25)
		Me.ForeColor = Color.White
		Me.BackColor = Color.Transparent
		Me.Font = New Font("Arial", 10, FontStyle.Bold)
	End Sub
#End Region

#Region " Methods "
	Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
		e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
		counter += 1 : Console.WriteLine(String.Format("Painting Frame ({0})", counter))
		Dim br As Drawing2D.ColorBlend = New Drawing2D.ColorBlend
		Dim gp As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath

		' Skin frame size less the border on both sides, e.g. width 600 with border 2 gives 596.
		Dim w As Integer = (Skin.Background.FrameSize_Width - (Skin.Background.Frame_BorderWidth * 2))
		Dim h As Integer = (Skin.Background.FrameSize_Height - (Skin.Background.Frame_BorderWidth * 2))

		' The control's size comes from the skin on every paint, not from FrameSize or
		' FrameLocation.
		Me.Width = w
		Me.Height = h
		Me.BackColor = Color.Transparent

		' The path spans the full skin frame size, not the border-reduced w and h.
		Dim rectseg As RectangleF = New RectangleF(0, 0, Skin.Background.FrameSize_Width, Skin.Background.FrameSize_Height)
		gp.Dispose()
		gp = Global.daltaRa.FirmwareInstaller_GUI.Controls.GetRoundedRectPath(rectseg, Skin.Background.Frame_Corners, False)
		' The White endpoints are placeholders; InterpolationColors below replaces them.
		Using lgbrush As Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(rectseg, Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical)
			br.Colors = New Color() {Color.FromArgb(255, 255, 255), Color.FromArgb(212, 213, 213)}
			' Positions must match Colors in count and run from 0 to 1.
			br.Positions = New Single() {0.0F, 1.0F}
			lgbrush.InterpolationColors = br
			e.Graphics.FillPath(lgbrush, gp)
		End Using

		gp.Dispose()
		gp = Nothing
		br = Nothing
	End Sub
#End Region

End Class
