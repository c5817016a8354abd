''' <summary>
''' The tubes of a rack on the deck drawings (and the deck's ports and tool stations): a rounded
''' button of the kit's simple button, with a centre dot for a tube's group and a flash for the
''' tube being set. Code names it as but_TubeButton or Tubes.but_TubeButton.
''' </summary>
Public Module Tubes

    Public Class but_TubeButton
        Inherits but_SimpleButton

        ''' <summary>
        ''' Dragging across the tube: the distance moved from where the press began.
        ''' </summary>
        Public Event GestureMove(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)

        Private WithEvents flashTimer As New Timer
        Private _flashrate As Integer = 0
        Private _centerDotDiameter As Integer = 0
        Private _centerDotColor As Color = Color.Transparent
        Private pressed As Boolean = False
        Private startPoint As Point

        ''' <summary>
        ''' Diameter of the dot drawn in the middle of the tube; 0 draws none.
        ''' </summary>
        Public Property CenterDotDiameter As Integer
            Get
                Return _centerDotDiameter
            End Get
            Set(value As Integer)
                _centerDotDiameter = value
                Invalidate()
            End Set
        End Property

        Public Property CenterDotColor As Color
            Get
                Return _centerDotColor
            End Get
            Set(value As Color)
                _centerDotColor = value
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Milliseconds between the flashes of the highlight; 0 stops the flashing and clears it.
        ''' </summary>
        Public Property Flashrate As Integer
            Get
                Return _flashrate
            End Get
            Set(value As Integer)
                _flashrate = value
                If value > 0 Then
                    flashTimer.Interval = value
                    flashTimer.Start()
                Else
                    flashTimer.Stop()
                    HLState = False
                End If
            End Set
        End Property

        Public Property TextShadowShow As Boolean

        Private Sub flashTimer_Tick(sender As Object, e As EventArgs) Handles flashTimer.Tick
            HLState = Not HLState
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If _centerDotDiameter > 0 Then
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Using brush As New SolidBrush(_centerDotColor)
                    e.Graphics.FillEllipse(brush, (Width - _centerDotDiameter) / 2.0F, (Height - _centerDotDiameter) / 2.0F, _centerDotDiameter, _centerDotDiameter)
                End Using
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            pressed = True
            startPoint = e.Location
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If pressed AndAlso e.Location <> startPoint Then RaiseEvent GestureMove(Me, e.X - startPoint.X, e.Y - startPoint.Y)
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            pressed = False
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then flashTimer.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Module
