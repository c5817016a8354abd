Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Module Images


#Region "Draw Routines"

    ''' <summary>
    ''' Rotates by angle degrees about offset onto a canvas with width and height swapped, which
    ''' fits a quarter turn; at other angles the corners that fall outside the canvas are clipped.
    ''' </summary>
    Public Function RotateImage _
      (ByVal image As Image, _
       ByVal offset As PointF, _
       ByVal angle As Single) As Bitmap
        If image Is Nothing Then
            Throw New ArgumentNullException("image")
        End If

        '	Create a new empty bitmap to hold rotated image

        Dim rotatedImage As New Bitmap(image.Height, image.Width)

        ' DrawImage at a point scales by resolution, so matching the source resolution keeps the
        ' image drawn pixel for pixel.
        rotatedImage.SetResolution(image.HorizontalResolution, image.VerticalResolution)

        '	Make a graphics object from the empty bitmap

        Dim g As Graphics = Graphics.FromImage(rotatedImage)
        '	Move rotation point to the given offset

        g.TranslateTransform(offset.X, offset.Y)

        '	Rotate

        g.RotateTransform(angle)
        '	Move image back

        g.TranslateTransform(-offset.X, -offset.Y)

        '	Draw passed in image onto graphics object

        g.DrawImage(image, New PointF(0, 0))
        g.Dispose()
        Return rotatedImage
    End Function 'RotateImage


#End Region

#Region "Base Methods"

    ''' <summary>
    ''' Returns Nothing when the file does not exist.
    ''' </summary>
    Public Function GetBitmapfromFileName(ByRef full_fileName As String) As Bitmap


        Dim info As New System.IO.FileInfo(full_fileName)
        Return GetBitmap(info)

    End Function

    ''' <summary>
    ''' An image from Image.FromFile keeps its file locked until the image is disposed.
    ''' </summary>
    Public Function GetImage(ByRef info As System.IO.FileInfo) As Image
        If Not info.Exists Then
            Return Nothing
        Else
            Return Image.FromFile(info.FullName)
        End If
    End Function
    Public Function GetBitmap(ByRef info As System.IO.FileInfo) As Bitmap
        If Not info.Exists Then
            Return Nothing
        Else
            Using img As Image = Image.FromFile(info.FullName)
                Return New Bitmap(img)
            End Using
        End If
    End Function
    ''' <summary>
    ''' Treats the pixel at (xPixel, ypixel) as the background and makes every pixel of that colour
    ''' transparent on a copy. The default (1,1) needs an image at least 2x2, or GetPixel throws.
    ''' </summary>
    Public Function SetImage(ByVal image As Image, Optional ByVal xPixel As Integer = 1, Optional ByVal ypixel As Integer = 1) As Bitmap
        Dim bmp As New Bitmap(image)
        Dim bcolor As Color = bmp.GetPixel(xPixel, ypixel)
        Return SetBitmap(image, bcolor)
    End Function
    Public Function SetBitmap(ByVal image As Bitmap, Optional ByVal xPixel As Integer = 1, Optional ByVal ypixel As Integer = 1) As Bitmap
        Dim bmp As New Bitmap(image)
        Dim bcolor As Color = bmp.GetPixel(xPixel, ypixel)
        Return SetBitmap(image, bcolor)
    End Function
    Public Function SetBitmap(ByVal image As Image, ByVal bColor As Color) As Bitmap
        If IsNothing(image) Then Return Nothing
        Dim bmp As New Bitmap(image)
        bmp.MakeTransparent(bColor)
        Return bmp
    End Function
    ''' <summary>
    ''' With no image this returns the default Color, which equals Color.Empty.
    ''' </summary>
    Public Function ImageColor(ByVal image As Image, Optional ByVal xPixel As Integer = 1, Optional ByVal ypixel As Integer = 1) As Color
        If IsNothing(image) Then Return Nothing
        Dim bmp As New Bitmap(image)
        Return bmp.GetPixel(xPixel, ypixel)
    End Function

    ''' <summary>
    ''' Changes bmp in place and returns the same instance. Bounds are inclusive, all three channels
    ''' must pass, and alpha is ignored: with minimums 200,200,200, a pixel of 210,220,205 is
    ''' replaced and 210,190,255 is kept.
    ''' </summary>
    Public Function ChangeWhitish(ByVal bmp As Bitmap, ByVal newcolor As Color, ByVal MinR As Integer, ByVal MinG As Integer, ByVal MinB As Integer) As Bitmap
        Dim c As Color
        For i As Integer = 0 To bmp.Width - 1
            For j As Integer = 0 To bmp.Height - 1
                c = bmp.GetPixel(i, j)
                If c.R >= MinR And c.G >= MinG And c.B >= MinB Then
                    bmp.SetPixel(i, j, newcolor)
                End If
            Next
        Next
        Return bmp

    End Function
    ''' <summary>
    ''' Works like ChangeWhitish, but each channel must be at or below its maximum.
    ''' </summary>
    Public Function ChangeDarkish(ByVal bmp As Bitmap, ByVal newcolor As Color, ByVal MaxR As Integer, ByVal MaxG As Integer, ByVal MaxB As Integer) As Bitmap
        Dim c As Color
        For i As Integer = 0 To bmp.Width - 1
            For j As Integer = 0 To bmp.Height - 1
                c = bmp.GetPixel(i, j)
                If c.R <= MaxR And c.G <= MaxG And c.B <= MaxB Then
                    bmp.SetPixel(i, j, newcolor)
                End If
            Next
        Next
        Return bmp

    End Function

    ''' <summary>
    ''' Matches on the full ARGB value, so a colour that differs only in alpha is left unchanged.
    ''' </summary>
    Public Function ChangeBitmapColor(ByVal bmp As Bitmap, ByVal oldcolor As Color, ByVal newcolor As Color) As Bitmap
        Dim c As Color
        For i As Integer = 0 To bmp.Width - 1
            For j As Integer = 0 To bmp.Height - 1
                c = bmp.GetPixel(i, j)
                If c.ToArgb = oldcolor.ToArgb Then
                    bmp.SetPixel(i, j, newcolor)
                End If
            Next
        Next
        Return bmp
    End Function
    ''' <summary>
    ''' Works on a copy and replaces only pixels with exactly the ARGB of the sampled pixel.
    ''' </summary>
    Public Function ChangeImageColor(ByVal Image As Image, ByVal xpixel As Integer, ByVal ypixel As Integer, ByVal newcolor As Color) As Bitmap
        Dim bmp As New Bitmap(Image)
        Dim oldcolor As Color = bmp.GetPixel(xpixel, ypixel)
        Dim c As Color
        For i As Integer = 0 To bmp.Width - 1
            For j As Integer = 0 To bmp.Height - 1
                c = bmp.GetPixel(i, j)
                If c.ToArgb = oldcolor.ToArgb Then
                    bmp.SetPixel(i, j, newcolor)
                End If
            Next
        Next
        Return bmp

    End Function
    ''' <summary>
    ''' Pixel (1,1) is the background, compared on RGB only. Along each row, a run of other pixels
    ''' gets hlColor on its first and last pixel and dimcolor in between, so B,F,F,F,B becomes
    ''' B,H,D,H,B. A run that reaches the right edge does not get the closing hlColor. Changes bmp
    ''' in place.
    ''' </summary>
    Public Function DimBitmapWithHLight(ByVal bmp As Bitmap, ByVal dimcolor As Color, ByVal hlColor As Color) As Bitmap
        Dim isLight As Boolean = True
        Dim backcolor As Color = bmp.GetPixel(1, 1)
        Dim c As Color
        For j As Integer = 0 To bmp.Height - 1
            isLight = True
            For i As Integer = 0 To bmp.Width - 1
                c = bmp.GetPixel(i, j)
                If c.R <> backcolor.R Or c.G <> backcolor.G Or c.B <> backcolor.B Then
                    If isLight Then bmp.SetPixel(i, j, hlColor) Else bmp.SetPixel(i, j, dimcolor)
                    isLight = False
                Else
                    If Not isLight Then bmp.SetPixel(i - 1, j, hlColor)
                    isLight = True
                End If
            Next
        Next
        Return bmp
    End Function

    ''' <summary>
    ''' Works on a copy. Every pixel whose RGB differs from pixel (1,1) becomes dimcolor, whatever
    ''' its alpha.
    ''' </summary>
    Public Function DimImage(ByVal Image As Image, ByVal dimcolor As Color) As Bitmap
        Dim bmp As New Bitmap(Image)
        Dim backcolor As Color = bmp.GetPixel(1, 1)
        Dim c As Color
        For j As Integer = 0 To bmp.Height - 1
            For i As Integer = 0 To bmp.Width - 1
                c = bmp.GetPixel(i, j)
                If c.R <> backcolor.R Or c.G <> backcolor.G Or c.B <> backcolor.B Then
                    bmp.SetPixel(i, j, dimcolor)
                End If
            Next
        Next
        Return bmp
    End Function
    ''' <summary>
    ''' Same as DimImage, but changes bmp in place.
    ''' </summary>
    Public Function DimBitmap(ByVal bmp As Bitmap, ByVal dimcolor As Color) As Bitmap
        Dim c As Color
        Dim backcolor As Color = bmp.GetPixel(1, 1)
        For j As Integer = 0 To bmp.Height - 1
            For i As Integer = 0 To bmp.Width - 1
                c = bmp.GetPixel(i, j)
                If c.R <> backcolor.R Or c.G <> backcolor.G Or c.B <> backcolor.B Then
                    bmp.SetPixel(i, j, dimcolor)
                End If
            Next
        Next

        Return bmp
    End Function
    ''' <summary>
    ''' AlphaValue must be 0 to 255, or Color.FromArgb throws ArgumentException.
    ''' </summary>
    Public Function Transparent(ByVal initColor As Color, ByVal AlphaValue As Integer) As Color
        Dim red As Integer = initColor.R
        Dim green As Integer = initColor.G
        Dim blue As Integer = initColor.B
        Return Color.FromArgb(AlphaValue, red, green, blue)
    End Function
    ''' <summary>
    ''' Replaces every pixel whose RGB matches pixel (1,1) with backcolor, in place.
    ''' </summary>
    Public Function BlendBitmap(ByVal bmp As Bitmap, ByVal backcolor As Color) As Bitmap
        Dim c As Color = bmp.GetPixel(1, 1)
        For j As Integer = 0 To bmp.Height - 1
            For i As Integer = 0 To bmp.Width - 1
                Dim c2 As Color = bmp.GetPixel(i, j)
                If c2.R = c.R And c2.G = c.G And c2.B = c.B Then bmp.SetPixel(i, j, backcolor)
            Next
        Next
        Return bmp
    End Function
#End Region

End Module
