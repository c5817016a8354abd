Module GroupColors

    Private m_nextColorIndex As Integer = 0
    Private m_nextAccColorIndex As Integer = 0

    Private m_colors As New Generic.List(Of Color)
    Private m_accColors As New Generic.List(Of Color)


    ''' <summary>
    ''' Scales each channel to DimDegree percent, so 50 turns 200 into 100. A degree above 100
    ''' brightens up to a cap of 255, and a negative degree gives black. Halves round to even, so
    ''' 255 at 50 gives 128. The result is always opaque. Only the named Transparent colour or a
    ''' degree of 0 is returned unchanged.
    ''' </summary>
    Public Function DimTheColor(ByVal DimColor As Color, ByVal DimDegree As Integer) As Color
        ' Is the color transparent at all, OR is the dimdegree 0 then exist the sub with the 
        ' color
        If DimColor = Color.Transparent Or DimDegree = 0 Then Return DimColor

        Dim NewRed As Integer = CType(CType(DimColor.R, Integer) * (DimDegree / 100), Integer)
        Dim NewGreen As Integer = CType(CType(DimColor.G, Integer) * (DimDegree / 100), Integer)
        Dim NewBlue As Integer = CType(CType(DimColor.B, Integer) * (DimDegree / 100), Integer)
        If NewRed > 255 Then NewRed = 255
        If NewGreen > 255 Then NewGreen = 255
        If NewBlue > 255 Then NewBlue = 255
        If NewRed < 0 Then NewRed = 0
        If NewGreen < 0 Then NewGreen = 0
        If NewBlue < 0 Then NewBlue = 0

        Return Color.FromArgb(NewRed, NewGreen, NewBlue)
    End Function

    Public Function DimTheColorByFactor(ByVal DimColor As Color, ByVal Dimfactor As Integer) As Color
        ' Is the color transparent at all, OR is the dimdegree 0 then exist the sub with the 
        ' color
        If DimColor = Color.Transparent Or Dimfactor = 0 Then Return DimColor


        ' Adds the same offset to each channel, clamped to 0..255, so 250 plus 20 gives 255; a
        ' negative factor darkens. The result is opaque.
        Dim NewRed As Integer = DimColor.R + Dimfactor
        Dim NewGreen As Integer = DimColor.G + Dimfactor
        Dim NewBlue As Integer = DimColor.B + Dimfactor
        If NewRed > 255 Then NewRed = 255
        If NewGreen > 255 Then NewGreen = 255
        If NewBlue > 255 Then NewBlue = 255
        If NewRed < 0 Then NewRed = 0
        If NewGreen < 0 Then NewGreen = 0
        If NewBlue < 0 Then NewBlue = 0

        Return Color.FromArgb(NewRed, NewGreen, NewBlue)

    End Function

    ''' <summary>
    ''' The weights sum to 1, so gray stays within 0..255. Pure red gives 76.5, which rounds to 76.
    ''' Alpha is kept.
    ''' </summary>
    Public Function GrayTheColor(ByVal GrayColor As Color) As Color
        ' gets a color, grays it and gives it back
        Dim gray As Integer = CType(GrayColor.R * 0.3 + GrayColor.G * 0.59 + GrayColor.B * 0.11, Integer)
        Return Color.FromArgb(CType(GrayColor.A, Integer), gray, gray, gray)
    End Function

End Module
