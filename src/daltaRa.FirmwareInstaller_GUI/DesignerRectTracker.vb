''' <summary>
''' Holds the area of a designer handle (the blend's centre and focus points) on the buttons.
''' </summary>
Public Class DesignerRectTracker
    Public Property TrackerRectangle As RectangleF
End Class
