Imports System.Drawing.Drawing2D

Module Controls

#Region "General"
    ''' <summary>
    ''' Darkens a colour by lowering R, G and B by the same amount. For example, (100, 30, 200) with
    ''' the default factor becomes (50, 0, 150). The source alpha is dropped and the result is
    ''' always opaque.
    ''' </summary>
    Function GetShadeColor(ByVal C As Color, Optional ByVal DisShadeFactor As Integer = -1) As Color
        ' Shade or Tint the color based on parameter
        ' Since the DisShadeFactor could theoretically be -1 or a valued passed from other functions...
        Dim factor As Integer
        ' -1 is the marker for "use the default of 50", so a caller cannot ask for a factor of
        ' exactly -1.
        If DisShadeFactor <> -1 Then
            factor = DisShadeFactor
        Else
            factor = 50
        End If

        ' Clamping at 0 keeps CByte from receiving a negative value, which would throw an
        ' OverflowException.
        Dim red As Integer = C.R - factor
        If red < 0 Then
            red = 0
        End If

        Dim blue As Integer = C.B - factor
        If blue < 0 Then
            blue = 0
        End If

        Dim green As Integer = C.G - factor
        If green < 0 Then
            green = 0
        End If

        Return Color.FromArgb(255, CByte(red), CByte(green), CByte(blue))
    End Function

    ''' <summary>
    ''' Shrinks each pair of radii that share an edge so their sum fits that edge. For example,
    ''' width 40 with UpperLeft 30 and UpperRight 30 gives a ratio of 0.667, so both become 20. The
    ''' passes run top, right, bottom, left, and each pass sees radii already reduced by the earlier
    ''' ones.
    ''' </summary>
    Function CheckCorners(ByVal c As CornersProperty, ByVal butRect As RectangleF, Optional ByVal check_Corners As Boolean = True) As CornersProperty
        If Not check_Corners Then Return c

        ' When both radii are 0 the ratio is infinity or NaN, the test below is false, and the
        ' corners stay unchanged.
        Dim rat As Single = butRect.Width / (c.UpperLeft + c.UpperRight)
        If rat < 1 Then
            ' Recalc corners to fit
            c.UpperLeft = c.UpperLeft * rat
            c.UpperRight = c.UpperRight * rat
        End If

        rat = butRect.Height / (c.UpperRight + c.LowerRight)
        If rat < 1 Then
            ' Recalc corners to fit
            c.UpperRight = c.UpperRight * rat
            c.LowerRight = c.LowerRight * rat
        End If

        rat = butRect.Width / (c.LowerRight + c.LowerLeft)
        If rat < 1 Then
            ' Recalc corners to fit
            c.LowerRight = c.LowerRight * rat
            c.LowerLeft = c.LowerLeft * rat
        End If

        rat = butRect.Height / (c.UpperLeft + c.LowerLeft)
        If rat < 1 Then
            ' Recalc corners to fit
            c.UpperLeft = c.UpperLeft * rat
            c.LowerLeft = c.LowerLeft * rat
        End If

        Return c
    End Function

    ''' <summary>
    ''' Returns a new StringFormat on every call, and the caller owns it. A value outside the nine
    ''' cases keeps the default Near/Near alignment.
    ''' </summary>
    Function GetStringFormat(ByVal ctrlalign As ContentAlignment) As StringFormat
        ' Determine alignment of text within the control
        Dim sf As New StringFormat()
        Select Case ctrlalign
            Case ContentAlignment.MiddleCenter
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Center
            Case ContentAlignment.MiddleLeft
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Near
            Case ContentAlignment.MiddleRight
                sf.LineAlignment = StringAlignment.Center
                sf.Alignment = StringAlignment.Far
            Case ContentAlignment.TopCenter
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Center
            Case ContentAlignment.TopLeft
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Near
            Case ContentAlignment.TopRight
                sf.LineAlignment = StringAlignment.Near
                sf.Alignment = StringAlignment.Far
            Case ContentAlignment.BottomCenter
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Center
            Case ContentAlignment.BottomLeft
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Near
            Case ContentAlignment.BottomRight
                sf.LineAlignment = StringAlignment.Far
                sf.Alignment = StringAlignment.Far
        End Select

        Return sf
    End Function

    ''' <summary>
    ''' The rectangle is a structure passed by value, so the caller's copy is not changed. For
    ''' example, (0, 0, 100, 50) with padding left 4, top 2, right 6, bottom 8 gives (4, 2, 90, 40).
    ''' Nothing clamps the size, so padding larger than the rectangle gives a negative width or
    ''' height.
    ''' </summary>
    Function AdjustRect(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
        With BaseRect
            .Width -= Pad.Horizontal
            .Height -= Pad.Vertical
            .Offset(Pad.Left, Pad.Top)
        End With
        Return BaseRect
    End Function

    ''' <summary>
    ''' Same arithmetic as the RectangleF overload of AdjustRect.
    ''' </summary>
    Function AdjustRectMan(ByVal BaseRect As RectangleF, ByVal Pad As Padding) As RectangleF
        With BaseRect
            .Width -= Pad.Horizontal
            .Height -= Pad.Vertical
            .Offset(Pad.Left, Pad.Top)
        End With
        Return BaseRect
    End Function

    ''' <summary>
    ''' Integer version of AdjustRect, with the same result shape and the same lack of clamping.
    ''' </summary>
    Function AdjustRect(ByVal BaseRect As Rectangle, ByVal Pad As Padding) As Rectangle
        With BaseRect
            .Width -= Pad.Horizontal
            .Height -= Pad.Vertical
            .Offset(Pad.Left, Pad.Top)
        End With
        Return BaseRect
    End Function

    ''' <summary>
    ''' Builds a closed-looking outline clockwise from the top edge. The caller owns the returned
    ''' GraphicsPath. CInt rounds the coordinates to the nearest value, with halves going to even,
    ''' so 10.5 becomes 10 and 11.5 becomes 12.
    ''' </summary>
    Function GetRoundedRectPath(ByVal BaseRect As RectangleF, ByVal corners As CornersProperty, Optional ByVal Check_Corners As Boolean = True) As GraphicsPath
        Dim RoRect As New GraphicsPath()

        Dim x As Integer = CInt(BaseRect.X)
        Dim Y As Integer = CInt(BaseRect.Y)
        Dim wid As Integer = CInt(BaseRect.Width)
        Dim hgt As Integer = CInt(BaseRect.Height)

        With RoRect
            Dim corner As Integer
            Dim l As Integer
            ' The radii are fitted before drawing so that arcs on a shared edge cannot overlap.
            Dim cnr As CornersProperty = CheckCorners(corners, BaseRect, Check_Corners)

            ' Start at top left, are and go clockwise

            ' Draw top line left to right
            corner = cnr.UpperLeft
            l = cnr.UpperRight
            .AddLine(x + corner, Y, x + wid - l, Y)

            ' Upper Right
            If l > 0 Then
                ' AddArc takes a bounding square, so its side is twice the radius. A radius of 0
                ' skips the arc and the two lines meet at a square corner.
                l *= 2
                .AddArc(x + wid - l, Y, l, l, 270, 90)
            End If

            ' Draw side down
            corner = cnr.UpperRight
            l = cnr.LowerRight
            .AddLine(x + wid, Y + corner, x + wid, Y + hgt - l)

            ' Lower Right
            If l > 0 Then
                l *= 2
                .AddArc(x + wid - l, Y + hgt - l, l, l, 0, 90)
            End If

            ' Draw bottom right to left
            corner = cnr.LowerRight
            l = cnr.LowerLeft
            .AddLine(x + wid - corner, Y + hgt, x + l, Y + hgt)

            ' Lower Left
            If l > 0 Then
                l *= 2
                .AddArc(x, Y + hgt - l, l, l, 90, 90)
            End If

            ' Draw left side up
            corner = cnr.LowerLeft
            l = cnr.UpperLeft
            .AddLine(x, Y + hgt - corner, x, Y + l)

            ' Upper Left
            If l > 0 Then
                l *= 2
                .AddArc(x, Y, l, l, 180, 90)
            End If
        End With

        Return RoRect
    End Function

    ''' <summary>
    ''' The result is relative to the origin of Area. Near and Far keep a 2-pixel margin. For
    ''' example, width 100 with a 20-wide image gives Center 40 and Far 78. An image larger than the
    ''' area gives a negative offset.
    ''' </summary>
    Function ImageLocation(ByVal sf As StringFormat, ByVal Area As SizeF, ByVal ImageArea As SizeF) As PointF
        Dim sp As PointF

        Select Case sf.Alignment
            Case StringAlignment.Center
                sp.X = ((Area.Width - ImageArea.Width) / 2)
            Case StringAlignment.Near
                sp.X = 2
            Case StringAlignment.Far
                sp.X = Area.Width - ImageArea.Width - 2
        End Select

        Select Case sf.LineAlignment
            Case StringAlignment.Center
                sp.Y = ((Area.Height - ImageArea.Height) / 2)
            Case StringAlignment.Near
                sp.Y = 2
            Case StringAlignment.Far
                sp.Y = Area.Height - ImageArea.Height - 2
        End Select

        Return sp
    End Function

    ''' <summary>
    ''' The figure actually starts on the bottom edge, inset from the right, and runs left, up the
    ''' left side, along the top, and ends with a quarter arc of radius inset. The right side below
    ''' Y + inset is never drawn.
    ''' </summary>
    Function GetBorder_RightOpenPath(ByVal BaseRect As RectangleF, ByVal corners As CornersProperty, ByVal inset As Integer) As GraphicsPath
        Dim RoRect As New GraphicsPath()

        Dim x As Integer = CInt(BaseRect.X)
        Dim Y As Integer = CInt(BaseRect.Y)
        Dim wid As Integer = CInt(BaseRect.Width)
        Dim hgt As Integer = CInt(BaseRect.Height)

        Dim cnr As CornersProperty = CheckCorners(corners, BaseRect)

        With RoRect
            Dim corner As Integer
            Dim l As Integer

            ' Start at top right
            ' lower Left
            corner = inset
            l = cnr.LowerLeft
            .AddLine(x + wid - corner, Y + hgt, x + l, Y + hgt)
            'Lower Left
            If l > 0 Then
                ' Doubling turns the radius into the bounding-square size that AddArc needs, just
                ' as *= 2 does elsewhere.
                l += l
                .AddArc(x, Y + hgt - l, l, l, 90, 90)
            End If

            ' upper left, go up...
            corner = cnr.LowerLeft
            l = cnr.UpperLeft
            .AddLine(x, Y + hgt - corner, x, Y + l)

            'draw a line from lower left to upper left
            'Upper left

            If l > 0 Then
                l += l
                .AddArc(x, Y, l, l, 180, 90)
            End If


            'Draw upper left corner before you start the line on the top
            corner = cnr.UpperLeft
            l = cnr.UpperRight
            .AddLine(x + corner, Y, x + wid - l, Y)

            ' Draw line to the uper right, but leave off some corner on the first line
            'upper Right - Left line
            corner = cnr.UpperLeft
            ' The inset is reused as the upper-right radius, so the final arc ends on the right
            ' edge at Y + inset.
            l = inset

            .AddLine(x + corner, Y, x + wid - l, Y)

            ' Upper Right
            If l > 0 Then
                l += l
                .AddArc(x + wid - l, Y, l, l, 270, 90)
            End If
        End With

        Return RoRect
    End Function

    ''' <summary>
    ''' Builds an outline with no left side. The top edge runs from x + inset, and the upper-right
    ''' and lower-left arcs both use inset as their radius instead of the fitted corners.
    ''' </summary>
    Function GetBorder_LeftOpenPath(ByVal BaseRect As RectangleF, ByVal corners As CornersProperty, ByVal inset As Integer) As GraphicsPath
        Dim RoRect As New GraphicsPath()

        Dim x As Integer = CInt(BaseRect.X)
        Dim Y As Integer = CInt(BaseRect.Y)
        Dim wid As Integer = CInt(BaseRect.Width)
        Dim hgt As Integer = CInt(BaseRect.Height)

        Dim cnr As CornersProperty = CheckCorners(corners, BaseRect)

        With RoRect
            Dim corner As Integer
            Dim l As Integer


            'Start by what will be the left side line
            'Draw top line left to right - upper right to upper left
            corner = inset
            l = inset
            .AddLine(x + corner, Y, x + wid - l, Y)

            'Upper Right
            If l > 0 Then
                l += l
                .AddArc(x + wid - l, Y, l, l, 270, 90)
            End If


            'Draw side down
            corner = cnr.UpperRight
            l = cnr.LowerRight
            .AddLine(x + wid, Y + corner, x + wid, Y + hgt - l)

            'Lower Right
            If l > 0 Then
                l += l
                .AddArc(x + wid - l, Y + hgt - l, l, l, 0, 90)
            End If

            'Draw bottom right to left
            corner = cnr.LowerRight
            l = inset

            .AddLine(x + wid - corner, Y + hgt, x + l, Y + hgt)

            'Lower Left
            If l > 0 Then
                l += l
                .AddArc(x, Y + hgt - l, l, l, 90, 90)
            End If
        End With

        Return RoRect
    End Function

    ''' <summary>
    ''' The same colour at positions 0 and 1 gives a blend with no visible gradient.
    ''' </summary>
    Function SetBorderBlend(ByVal bordercolor As Color) As DaltaraControlClass
        ' Returns the color blend for Borders
        Return New DaltaraControlClass( _
            New Color() {bordercolor, bordercolor}, _
            New Single() {0.0F, 1.0F})
    End Function

    ''' <summary>
    ''' Only space characters are removed; tabs and other whitespace stay. An all-space string
    ''' returns empty, and Nothing or an empty string is returned unchanged.
    ''' </summary>
    Function Trimleft(ByVal t As String) As String
        ' Left trim
        For i As Integer = 1 To Len(t)
            If Mid(t, i, 1) <> Space(1) Then
                Return Mid(t, i)
            End If
        Next
        Return If(String.IsNullOrEmpty(t), t, String.Empty)
    End Function

#End Region

End Module
