Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports daltaRa.Common
Imports daltaRa.Database
Imports Skin_1.Skin

Module Images
    ''' <summary>
    ''' Extension tried first; most lookups fall back to ".bmp" when this file is absent.
    ''' </summary>
    Dim Filetype As String = ".png"

    ''' <summary>
    ''' Member names become part of the image file names through ToString, so renaming a member
    ''' changes which file is looked for. Top becomes "_Top", for example.
    ''' </summary>
    Public Enum Rack_View
        Top = 0
        Top_Blank = 1
        Top_Layers = 2
        Front = 3
        Front_Blank = 4
        Dimmed = 5
        Mat = 6
        Fitted = 7
        Simple = 8
        Detailed = 9
        Overlay = 10
        Icon = 11
    End Enum

#Region " Tools Only "
    ''' <summary>
    ''' Looks for RackImagesFolder\&lt;folder&gt; Images\&lt;name&gt;.png. There is no ".bmp" or
    ''' default fallback here, and a missing file gives an empty string.
    ''' </summary>
    Public Function Rack_Image(ByVal folder As String, ByVal name As String) As String
        Dim file As String = String.Empty
        Dim directory As String = IO.Path.Combine(daltaRaSpecialFolders.RackImagesFolder, folder & " Images") & IO.Path.DirectorySeparatorChar

        file = directory & name & Filetype
        Dim info As New IO.FileInfo(file)
        If Not info.Exists Then
            SysDebug.WriteDebugError(String.Format("Rack '{0}', image file not found: '{1}'", name, folder))
            Return String.Empty
        End If
        Return file
    End Function
#End Region

#Region " Racks Only "
    ''' <summary>
    ''' For Icon "R1" and view Top the path is "R1 Images\R1_Top.png", then "R1_Top.bmp", then the
    ''' default image for the class MatSpan.
    ''' </summary>
    Public Function Rack_Image(ByRef rack As DbRack, ByVal rackView As Rack_View) As String
        If String.IsNullOrEmpty(rack.RackClass.Icon) Then
            'msg - class has no image (icon) assigned.
            SysDebug.WriteDebugError(String.Format("Rack '{0}' has no image file", rack.RackClass.Name))
            Return DefaultRackImage(rack.RackClass.MatSpan, rackView)
        End If
        Dim file As String = String.Empty
        Dim directory As String = IO.Path.Combine(daltaRaSpecialFolders.RackImagesFolder, rack.RackClass.Icon & " Images") & IO.Path.DirectorySeparatorChar

        file = directory & rack.RackClass.Icon & "_" & rackView.ToString & Filetype
        Dim info As New IO.FileInfo(file)
        If Not info.Exists Then
            file = directory & rack.RackClass.Icon & "_" & rackView.ToString & ".bmp"
            info = Nothing
            info = New IO.FileInfo(file)
        End If

        If Not info.Exists Then
            ' A missing Top_Blank image is not an error: the empty string is returned without
            ' logging and without a default.
            If rackView = Rack_View.Top_Blank Then
                Return String.Empty
            Else
                SysDebug.WriteDebugError(String.Format("Rack '{0}', image file not found: '{1}'", rack.RackClass.Name, file))
                Return DefaultRackImage(rack.RackClass.MatSpan, rackView)
            End If

        End If
        Return file
    End Function

    ''' <summary>
    ''' Same lookup as the DbRack overload, but starting from the class itself.
    ''' </summary>
    Public Function Rack_Image(ByRef rClass As DbRackClass, ByVal rackView As Rack_View) As String
        If String.IsNullOrEmpty(rClass.Icon) Then
            'msg - class has no image (icon) assigned.
            SysDebug.WriteDebugError(String.Format("Rack '{0}' has no image file", rClass.Name))
            Return DefaultRackImage(rClass.MatSpan, rackView)
        End If

        Dim directory As String = IO.Path.Combine(daltaRaSpecialFolders.RackImagesFolder, rClass.Icon & " Images") & IO.Path.DirectorySeparatorChar

        Dim file As String = directory & rClass.Icon & "_" & rackView.ToString & Filetype

        Dim info As New IO.FileInfo(file)

        ' if the image does not exist try .bmp
        If Not info.Exists Then
            file = directory & rClass.Icon & "_" & rackView.ToString & ".bmp"
            info = Nothing
            info = New IO.FileInfo(file)
        End If
        ' if .bmp does not exist use default
        If Not info.Exists Then
            If rackView = Rack_View.Top_Blank Then
                Return String.Empty
            Else
                SysDebug.WriteDebugError(String.Format("Rack '{0}', image file not found: '{1}'", rClass.Name, file))
                Return DefaultRackImage(rClass.MatSpan, rackView)
            End If
        End If

        ' found !
        Return file
    End Function

    ''' <summary>
    ''' Defaults come from the "0000 Images" folder. A MatSpan of 3 gives BlankMat_3.png or
    ''' BlankMat_3.bmp.
    ''' </summary>
    Private Function DefaultRackImage(ByVal matspan As Integer, ByVal rackview As Rack_View) As String
        ' return default Rack image
        Dim directory As String = IO.Path.Combine(daltaRaSpecialFolders.RackImagesFolder, "0000 Images") & IO.Path.DirectorySeparatorChar
        Dim file As String = String.Empty
        Dim info As IO.FileInfo = Nothing

        Select Case rackview
            Case Rack_View.Top, Rack_View.Mat
                file = directory & "BlankMat_" & matspan.ToString & Filetype  'png
                info = New IO.FileInfo(file)
                If Not info.Exists Then
                    file = directory & "BlankMat_" & matspan.ToString & ".bmp"  'bmp
                    info = Nothing
                    info = New IO.FileInfo(file)
                End If
            Case Rack_View.Front, Rack_View.Front_Blank
                file = directory & "DefaultRackFront" & Filetype
                info = New IO.FileInfo(file)
                If Not info.Exists Then
                    file = directory & "DefaultRackFront.bmp"
                    info = Nothing
                    info = New IO.FileInfo(file)
                End If
            ' Other views have no default, so info stays Nothing and an empty string is returned.
            Case Else

        End Select
        If info IsNot Nothing AndAlso info.Exists Then
            Return file
        Else
            Return String.Empty
        End If
    End Function
#End Region

#Region " Accessory Only "
    ''' <summary>
    ''' Looks up the class by ClassID and uses the overload that takes the display flags.
    ''' </summary>
    Public Function Acc_Image(ByRef rack As DbRack, Optional ByVal forDeckDisplay As Boolean = False, Optional ByVal dimmed As Boolean = False, Optional ByVal rackView As Rack_View = Rack_View.Top) As String
        Dim rClass As New DbRackClass
        rClass = Data.SysData.UofW.RackClasses.GetSingle(rack.ClassID)
        Return Acc_Image(rClass, forDeckDisplay, dimmed, rackView)
    End Function

    Public Function Acc_Image(ByRef acc As DbRackClass, Optional ByVal forDeckDisplay As Boolean = False, Optional ByVal dimmed As Boolean = False, Optional ByVal rackView As Rack_View = Rack_View.Top) As String
        If String.IsNullOrEmpty(acc.Icon) Then
            'msg - class has no image (icon) assigned.
            SysDebug.WriteDebugError(String.Format("Accessory '{0}' has no image file", acc.Name))
            Return DefaultAccImage(acc.MatSpan, rackView)
        End If
        ' The suffix is always written F before D. Icon "A1" with both flags and view Top gives
        ' "A1FD_Top.png".
        Dim xtra As String = ""
        If forDeckDisplay Then xtra = "F"
        If dimmed Then xtra &= "D"
        Dim directory As String = IO.Path.Combine(daltaRaSpecialFolders.AccessoryImagesFolder, acc.Icon & " Images") & IO.Path.DirectorySeparatorChar
        Dim file As String = directory & acc.Icon & xtra & "_" & rackView.ToString & Filetype
        Dim info As New IO.FileInfo(file)
        ' if the image does not exist try .bmp
        If Not info.Exists Then
            file = directory & acc.Icon & xtra & "_" & rackView.ToString & ".bmp"
            info = Nothing
            info = New IO.FileInfo(file)
        End If
        ' if .bmp does not exist use default
        If Not info.Exists Then
            If rackView = Rack_View.Top_Blank Then
                Return String.Empty
            Else
                SysDebug.WriteDebugError(String.Format("Accessory '{0}', image file not found: '{1}'", acc.Name, file))
                ' This overload falls back to the accessory defaults, while the overloads without
                ' flags fall back to the rack defaults.
                Return DefaultAccImage(acc.MatSpan, rackView)
            End If
        End If

        ' found !

        Return file
    End Function

    Public Function Acc_Image(ByRef rack As DbRack, ByVal rackView As Rack_View) As String
        Dim rackClass As New DbRackClass
        rackClass = Data.SysData.UofW.RackClasses.GetSingle(rack.ClassID)
        Return Acc_Image(rackClass, rackView)
    End Function

    ''' <summary>
    ''' The Dimmed view is routed to Acc_Image_Dimmed, which can generate the file. Other views are
    ''' plain lookups.
    ''' </summary>
    Public Function Acc_Image(ByRef aClass As DbRackClass, ByVal rackView As Rack_View) As String
        If String.IsNullOrEmpty(aClass.Icon) Then
            'msg - class has no image (icon) assigned.
            'msg - default
            SysDebug.WriteDebugError(String.Format("Accessory '{0}' has no image file", aClass.Name))
            ' The fallback uses the rack image folder, not DefaultAccImage.
            Return DefaultRackImage(aClass.MatSpan, rackView)
        End If

        If rackView = Rack_View.Dimmed Then
            Return Acc_Image_Dimmed(aClass)
        Else
            Return Acc_Image_View(aClass, rackView)
        End If

    End Function

    Public Function Acc_Image_View(ByRef aClass As DbRackClass, ByVal rackView As Rack_View) As String
        Dim directory As String = IO.Path.Combine(daltaRaSpecialFolders.AccessoryImagesFolder, aClass.Icon & " Images") & IO.Path.DirectorySeparatorChar

        Dim file As String = directory & aClass.Icon & "_" & rackView.ToString & Filetype
        ' Collapses doubled separators, for example when the folder setting already ends with a
        ' backslash.
        file = file.Replace("\\", "\")

        Dim info As New IO.FileInfo(file)
        If Not info.Exists Then
            file = directory & aClass.Icon & "_" & rackView.ToString & ".bmp"
            file = file.Replace("\\", "\")
            info = Nothing
            info = New IO.FileInfo(file)
        End If
        If Not info.Exists Then
            ' if .bmp does not exist use default
            If rackView = Rack_View.Top_Blank Then
                Return String.Empty
            Else
                SysDebug.WriteDebugError(String.Format("Accessory '{0}', image file not found: '{1}'", aClass.Name, file))
                Return DefaultRackImage(aClass.MatSpan, rackView)
            End If
        Else
            Return file
        End If
    End Function

    Public Function Acc_Image_Dimmed(ByRef aClass As DbRackClass) As String
        Dim directory As String = IO.Path.Combine(daltaRaSpecialFolders.AccessoryImagesFolder, aClass.Icon & " Images") & IO.Path.DirectorySeparatorChar
        ' Only ".png" is tried for the dimmed image, because that is the format this method
        ' writes.
        Dim file As String = directory & aClass.Icon & "_Dimmed" & Filetype
        file = file.Replace("\\", "\")
        Dim info As New IO.FileInfo(file)
        If Not info.Exists Then
            ' Builds the dimmed image from the Top view, so later calls find the saved file and
            ' skip this step. The Top view may itself be a rack default.
            Dim file2 As String = Acc_Image_View(aClass, Rack_View.Top)
            If file2 = String.Empty Then
                file = String.Empty
            Else
                ' file2 is a full path. Path.Combine returns a rooted second argument unchanged,
                ' so the images folder is ignored.
                Dim img As Image = GetImage(file2)
                img = DimImageByPercentage(CType(img, Bitmap), Skin.DeckGraphics.UnusedAccDimFactor)
                ' Writes into the accessory image folder, so that folder must be writable.
                img.Save(file, ImageFormat.Png)
                img.Dispose()
            End If
        End If
        Return file
    End Function

    Public Function DefaultAccImage(ByVal matspan As Integer, ByVal rackview As Rack_View) As String
        ' return default Accessory image
        Dim directory As String = IO.Path.Combine(daltaRaSpecialFolders.AccessoryImagesFolder, "0000 Images") & IO.Path.DirectorySeparatorChar
        Dim file As String = String.Empty
        Dim info As IO.FileInfo = Nothing

        Select Case rackview
            Case Rack_View.Top, Rack_View.Mat
                file = directory & "BlankMat_" & matspan.ToString & Filetype
                info = New IO.FileInfo(file)
                If Not info.Exists Then
                    file = directory & "BlankMat_" & matspan.ToString & ".bmp"
                    info = Nothing
                    info = New IO.FileInfo(file)
                End If
            ' Only Front is mapped here. Front_Blank gets no default, unlike DefaultRackImage.
            Case Rack_View.Front
                file = directory & "DefaultRackFront" & Filetype
                info = New IO.FileInfo(file)
                If Not info.Exists Then
                    file = directory & "DefaultRackFront.bmp"
                    info = Nothing
                    info = New IO.FileInfo(file)
                End If
            Case Else
        End Select
        If info IsNot Nothing AndAlso info.Exists Then
            Return file
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' index is used as a MatSpan. The ".bmp" path is returned without checking that it exists.
    ''' </summary>
    Public Function CalibRackImage(ByVal index As Integer) As String
        Dim file As Object = IO.Path.Combine(daltaRaSpecialFolders.RackImagesFolder, "0000 Images", String.Format("BlankMat_{0}" & Filetype, index))
        Dim info As New IO.FileInfo(CStr(file))
        If Not info.Exists Then
            file = IO.Path.Combine(daltaRaSpecialFolders.RackImagesFolder, "0000 Images", String.Format("BlankMat_{0}.bmp", index))
        End If
        Return CStr(file)
    End Function
#End Region

#Region " Private "
    ''' <summary>
    ''' The canvas swaps width and height, which fits 90 and 270 degree turns. offset is the pivot:
    ''' translate to it, rotate, then translate back.
    ''' </summary>
    Public Function RotateImage(ByVal image As System.Drawing.Image, ByVal offset As PointF, ByVal angle As Single) As Bitmap
        If image Is Nothing Then Throw New ArgumentNullException("image")
        Dim rotatedImage As New Bitmap(image.Height, image.Width)
        rotatedImage.SetResolution(image.HorizontalResolution, image.VerticalResolution)
        Dim g As Graphics = Graphics.FromImage(rotatedImage)
        g.TranslateTransform(offset.X, offset.Y)
        g.RotateTransform(angle)
        g.TranslateTransform(-offset.X, -offset.Y)
        g.DrawImage(image, New PointF(0, 0))
        g.Dispose()
        Return rotatedImage
    End Function

    Public Function GetBitmapfromFileName(ByRef full_fileName As String) As Bitmap
        Dim info As New IO.FileInfo(full_fileName)
        Return GetBitmap(info)
    End Function

    ''' <summary>
    ''' An absolute fileName bypasses ImagesFolder, because Path.Combine keeps a rooted second path.
    ''' </summary>
    Public Function GetImage(ByRef fileName As String) As Image
        Dim info As New IO.FileInfo(IO.Path.Combine(daltaRaSpecialFolders.ImagesFolder, fileName))
        Return GetImage(info)
    End Function

    ''' <summary>
    ''' Tries &lt;name&gt;.png then &lt;name&gt;.bmp in ToolImagesFolder, then Tool_000.png/.bmp.
    ''' Returns Nothing only when none of these exist.
    ''' </summary>
    Public Function GetToolImage(ByVal fileName As String) As Image
        Dim fTypes() As String = New String() {".png", ".bmp"}
        Dim file As String = ""
        Dim info As IO.FileInfo = Nothing
        Dim tempExt As String = fileName

        For i As Integer = 0 To fTypes.Count - 1
            fileName = String.Format("{0}{1}", tempExt, fTypes(i))
            file = IO.Path.Combine(daltaRaSpecialFolders.ToolImagesFolder, fileName)
            If IO.File.Exists(file) Then
                info = New IO.FileInfo(file)
                If fTypes(i) = ".bmp" Then
                    ' Bitmaps have no alpha channel, so the colour at pixel (1,1) is made
                    ' transparent as the background.
                    Using src As Image = Image.FromFile(info.FullName)
                        Return (SetBitmap(CType(src, Bitmap), 1, 1))
                    End Using
                Else
                    ' Image.FromFile keeps the file locked until the returned image is disposed.
                    Return (Image.FromFile(info.FullName))
                End If
            End If
        Next

        For x As Integer = 0 To fTypes.Count - 1
            fileName = String.Format("Tool_000{0}", fTypes(x))
            file = IO.Path.Combine(daltaRaSpecialFolders.ToolImagesFolder, fileName)
            If IO.File.Exists(file) Then
                info = New IO.FileInfo(file)
                If fTypes(x) = ".bmp" Then
                    Using src As Image = Image.FromFile(info.FullName)
                        Return (SetBitmap(CType(src, Bitmap), 1, 1))
                    End Using
                Else
                    Return (Image.FromFile(info.FullName))
                End If
            End If
        Next

        fileName = ""
        Return Nothing
    End Function

    Public Function SubTool_Image(ByVal name As String, Optional ByVal folder As String = "") As String
        Dim file As String = String.Empty
        Dim Directory As String = String.Empty
        ' In VB a string comparison treats Nothing like "", so this is true only for a non-empty
        ' folder.
        If folder > "" Then
            Directory = daltaRaSpecialFolders.SubToolImagesFolder & "\" & folder & "\"
        Else
            Directory = daltaRaSpecialFolders.SubToolImagesFolder & "\"
        End If

        file = Directory & name & Filetype
        Dim info As New IO.FileInfo(file)
        If Not info.Exists Then
            file = Directory & name & ".bmp"
            info = New IO.FileInfo(file)
            If Not info.Exists Then
                SysDebug.WriteDebugError(String.Format("SubTool '{0}', image file not found: '{1}'", name, folder))
                Return String.Empty
            End If
        End If
        Return file
    End Function

    ''' <summary>
    ''' Resolved against SubToolImagesFolder. A rooted fileName is used as it stands.
    ''' </summary>
    Public Function GetSubToolImage(ByRef fileName As String) As Image
        Dim info As New IO.FileInfo(IO.Path.Combine(daltaRaSpecialFolders.SubToolImagesFolder, fileName))
        Return GetImage(info)
    End Function

    Public Function GetImage(ByRef info As IO.FileInfo) As Image
        If Not info.Exists Then
            SysDebug.WriteDebugError(String.Format("File not found '{0}'", info.FullName))
            Return Nothing
        End If
        ' The file stays locked until the caller disposes the image.
        Return Image.FromFile(info.FullName)
    End Function

    Public Function GetBitmap(ByRef info As IO.FileInfo) As Bitmap
        If Not info.Exists Then
            SysDebug.WriteDebugError(String.Format("File not found '{0}'", info.FullName))
            Return Nothing
        End If
        ' The constructor copies into a new bitmap. This allows SetPixel, which fails on indexed
        ' pixel formats.
        Using src As Image = Image.FromFile(info.FullName)
            Return New Bitmap(src)
        End Using
    End Function

    ''' <summary>
    ''' The background colour is sampled at (1,1), not (0,0). Images smaller than 2x2 make GetPixel
    ''' throw.
    ''' </summary>
    Public Function SetImage(ByVal image As Image, Optional ByVal xPixel As Integer = 1, Optional ByVal ypixel As Integer = 1) As Bitmap
        Dim bmp As Bitmap = New Bitmap(image)
        Dim ClrBkGnd As Color = bmp.GetPixel(xPixel, ypixel)
        Return SetBitmap(image, ClrBkGnd)
    End Function

    Public Function SetBitmap(ByVal image As Bitmap, Optional ByVal xPixel As Integer = 1, Optional ByVal ypixel As Integer = 1) As Bitmap
        Dim bmp As Bitmap = New Bitmap(image)
        Dim ClrBkGnd As Color = bmp.GetPixel(xPixel, ypixel)
        Return SetBitmap(CType(image, Image), ClrBkGnd)
    End Function

    ''' <summary>
    ''' MakeTransparent works on a copy, so the caller's image is left unchanged. A Nothing image
    ''' gives Nothing.
    ''' </summary>
    Public Function SetBitmap(ByVal image As Image, ByVal bColor As Color) As Bitmap
        If IsNothing(image) Then Return Nothing
        Dim bmp As Bitmap = New Bitmap(image)
        bmp.MakeTransparent(bColor)
        Dim r = bmp
        bmp = Nothing
        Return r
    End Function

    Public Function ImageColor(ByVal image As Image, Optional ByVal xPixel As Integer = 1, Optional ByVal ypixel As Integer = 1) As Color
        If IsNothing(image) Then
            ' For a Color this yields the default value, with all four components 0.
            Return Nothing
        Else
            Dim bmp As Bitmap = New Bitmap(image)
            Return bmp.GetPixel(xPixel, ypixel)
        End If
    End Function

    ''' <summary>
    ''' Changes bmp in place and returns the same object. All three channels must reach their
    ''' minimum. With 240,240,240, the pixel (250,245,241) is replaced but (250,230,250) is kept.
    ''' </summary>
    Public Function ChangeWhitish(ByVal bmp As Bitmap, ByVal newcolor As Color, ByVal MinR As Integer, ByVal MinG As Integer, ByVal MinB As Integer) As Bitmap
        Dim pixel As Color
        For x As Integer = 0 To bmp.Width - 1
            For y As Integer = 0 To bmp.Height - 1
                'take pixel pair at image position
                pixel = bmp.GetPixel(x, y)
                'lastly compare color pixel
                If pixel.R >= MinR And pixel.G >= MinG And pixel.B >= MinB Then bmp.SetPixel(x, y, newcolor)
            Next
        Next
        Return bmp
    End Function

    ''' <summary>
    ''' Changes bmp in place. All three channels must be at or below their maximum.
    ''' </summary>
    Public Function ChangeDarkish(ByVal bmp As Bitmap, ByVal newcolor As Color, ByVal MaxR As Integer, ByVal MaxG As Integer, ByVal MaxB As Integer) As Bitmap
        Dim pixel As Color
        For x As Integer = 0 To bmp.Width - 1
            For y As Integer = 0 To bmp.Height - 1
                'take pixel pair at image position
                pixel = bmp.GetPixel(x, y)
                'lastly compare color pixel
                If pixel.R <= MaxR And pixel.G <= MaxG And pixel.B <= MaxB Then bmp.SetPixel(x, y, newcolor)
            Next
        Next
        Return bmp
    End Function

    ''' <summary>
    ''' Changes bmp in place. The match is on the full ARGB value, so alpha must match too.
    ''' </summary>
    Public Function ChangeBitmapColor(ByVal bmp As Bitmap, ByVal oldcolor As Color, ByVal newcolor As Color) As Bitmap
        Dim pixel As Color
        For x As Integer = 0 To bmp.Width - 1
            For y As Integer = 0 To bmp.Height - 1
                'take pixel pair at image position
                pixel = bmp.GetPixel(x, y)
                'lastly compare color pixel
                If pixel.ToArgb = oldcolor.ToArgb Then bmp.SetPixel(x, y, newcolor)
            Next
        Next
        Return bmp
    End Function

    ''' <summary>
    ''' Works on a copy. Every pixel with the exact ARGB of the reference pixel gets newcolor.
    ''' </summary>
    Public Function ChangeImageColor(ByVal Image As Image, ByVal xpixel As Integer, ByVal ypixel As Integer, ByVal newcolor As Color) As Bitmap
        Dim Bmp As New Bitmap(Image)
        Dim bc As Color = Bmp.GetPixel(xpixel, ypixel)
        Dim pixel As Color
        For x As Integer = 0 To Bmp.Width - 1
            For y As Integer = 0 To Bmp.Height - 1
                'take pixel pair at image position
                pixel = Bmp.GetPixel(x, y)
                'lastly compare color pixel
                If pixel.ToArgb = bc.ToArgb Then Bmp.SetPixel(x, y, newcolor)
            Next
        Next
        Return Bmp
    End Function

    ''' <summary>
    ''' Changes bmp in place, scanning row by row. Background is the RGB at (1,1). In each run of
    ''' non-background pixels the first one is set to hlColor and the rest to dimcolor.
    ''' </summary>
    Public Function DimBitmapWithHLight(ByVal bmp As Bitmap, ByVal dimcolor As Color, ByVal hlColor As Color) As Bitmap
        Dim switchFirst As Boolean = True
        Dim bc As Color = bmp.GetPixel(1, 1)
        Dim pixel As Color
        For y As Integer = 0 To bmp.Height - 1
            switchFirst = True
            For x As Integer = 0 To bmp.Width - 1
                'take pixel pair at image position
                pixel = bmp.GetPixel(x, y)
                'lastly compare color pixel
                If pixel.R <> bc.R Or pixel.G <> bc.G Or pixel.B <> bc.B Then
                    'do the switch
                    If switchFirst Then bmp.SetPixel(x, y, hlColor)
                    If Not switchFirst Then bmp.SetPixel(x, y, dimcolor)
                    switchFirst = False
                Else
                    ' Once a run ends, its last pixel is changed back to hlColor, so both ends of
                    ' the run are highlighted.
                    If Not switchFirst Then bmp.SetPixel(x - 1, y, hlColor)
                    switchFirst = True
                End If
            Next
        Next
        Return bmp
    End Function

    ''' <summary>
    ''' Works on a copy. Every pixel whose RGB differs from pixel (1,1) becomes dimcolor, giving a
    ''' flat silhouette.
    ''' </summary>
    Public Function DimImage(ByVal Image As Image, ByVal dimcolor As Color) As Bitmap
        Dim Bmp As New Bitmap(Image)
        Dim bc As Color = Bmp.GetPixel(1, 1)
        Dim pc As Color
        For y As Integer = 0 To Bmp.Height - 1
            For x As Integer = 0 To Bmp.Width - 1
                pc = Bmp.GetPixel(x, y)
                If pc.R <> bc.R Or pc.G <> bc.G Or pc.B <> bc.B Then Bmp.SetPixel(x, y, dimcolor)
            Next
        Next
        Return Bmp
    End Function

    ''' <summary>
    ''' Same as DimImage, but changes bmp in place.
    ''' </summary>
    Public Function DimBitmap(ByVal bmp As Bitmap, ByVal dimcolor As Color) As Bitmap
        Dim bc As Color = bmp.GetPixel(1, 1)
        Dim pc As Color
        For y As Integer = 0 To bmp.Height - 1
            For x As Integer = 0 To bmp.Width - 1
                pc = bmp.GetPixel(x, y)
                If pc.R <> bc.R Or pc.G <> bc.G Or pc.B <> bc.B Then bmp.SetPixel(x, y, dimcolor)
            Next
        Next
        Return bmp
    End Function

    ''' <summary>
    ''' AlphaValue must be 0 to 255, or FromArgb throws. With 128 the colour is about half opaque.
    ''' </summary>
    Public Function Transparent(ByVal initColor As Color, ByVal AlphaValue As Integer) As Color
        Dim r As Integer = initColor.R
        Dim g As Integer = initColor.G
        Dim b As Integer = initColor.B
        Return Color.FromArgb(AlphaValue, r, g, b)
    End Function

    ''' <summary>
    ''' Changes bmp in place. Pixels matching the RGB at (1,1) become backcolor.
    ''' </summary>
    Public Function BlendBitmap(ByVal bmp As Bitmap, ByVal backcolor As Color) As Bitmap
        Dim bc As Color = bmp.GetPixel(1, 1)
        Dim pc As Color
        For y As Integer = 0 To bmp.Height - 1
            For x As Integer = 0 To bmp.Width - 1
                pc = bmp.GetPixel(x, y)
                If pc.R = bc.R And pc.G = bc.G And pc.B = bc.B Then bmp.SetPixel(x, y, backcolor)
            Next
        Next
        Return bmp
    End Function

    Public Function SetImageOpacity(ByVal image As Image, ByVal opacity As Single) As Image
        Try
            Dim bmp As New Bitmap(image.Width, image.Height)
            Using gfx As Graphics = Graphics.FromImage(bmp)
                Dim colormatrix As New ColorMatrix()
                ' Matrix33 scales alpha, with the rest of the matrix left at identity. An opacity
                ' of 0.5 halves each pixel's alpha.
                colormatrix.Matrix33 = opacity
                Dim imgAttribute As New ImageAttributes()
                imgAttribute.SetColorMatrix(colormatrix, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)
                gfx.DrawImage(image, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, image.Width, image.Height, _
                 GraphicsUnit.Pixel, imgAttribute)
            End Using
            Return bmp
        Catch ex As Exception
            ' Errors are shown to the user, and Nothing is returned instead of an image.
            MessageBox.Show(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Changes Image in place. Dimfactor is added to each channel and clamped to 0 to 255.
    ''' (200,100,50) with +60 gives (255,160,110). A negative factor darkens.
    ''' </summary>
    Public Sub DimImageByFactor(ByVal Image As Bitmap, ByVal Dimfactor As Single)
        Dim Bmp As Bitmap = Image
        Dim pc As Color = Bmp.GetPixel(1, 1)

        For x As Integer = 0 To Bmp.Width - 1
            For y As Integer = 0 To Bmp.Height - 1
                pc = Bmp.GetPixel(x, y)
                If pc.A <> 0 And pc.ToArgb <> Color.Black.ToArgb Then
                    Dim r As Integer = CInt(pc.R + Dimfactor)
                    Dim g As Integer = CInt(pc.G + Dimfactor)
                    Dim b As Integer = CInt(pc.B + Dimfactor)
                    If r > 255 Then r = 255
                    If g > 255 Then g = 255
                    If b > 255 Then b = 255
                    If r < 0 Then r = 0
                    If g < 0 Then g = 0
                    If b < 0 Then b = 0
                    ' Written pixels become fully opaque, because FromArgb(r,g,b) sets alpha to
                    ' 255.
                    Bmp.SetPixel(x, y, Color.FromArgb(r, g, b))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Changes Image in place and returns it. A DimPercent of 30 keeps 70%, so a channel of 200
    ''' becomes 140. CInt rounds .5 to even.
    ''' </summary>
    Public Function DimImageByPercentage(ByVal Image As Bitmap, ByVal DimPercent As Single) As Bitmap
        Dim Bmp As Bitmap = Image
        Dim pc As Color = Bmp.GetPixel(1, 1)

        DimPercent = 100 - DimPercent

        For x As Integer = 0 To Bmp.Width - 1
            For y As Integer = 0 To Bmp.Height - 1
                pc = Bmp.GetPixel(x, y)
                If pc.A <> 0 And pc.ToArgb <> Color.Black.ToArgb Then
                    Dim r As Integer = CInt(pc.R * DimPercent / 100)
                    Dim g As Integer = CInt(pc.G * DimPercent / 100)
                    Dim b As Integer = CInt(pc.B * DimPercent / 100)
                    ' Clamping only matters when DimPercent is negative or above 100.
                    If r > 255 Then r = 255
                    If g > 255 Then g = 255
                    If b > 255 Then b = 255
                    If r < 0 Then r = 0
                    If g < 0 Then g = 0
                    If b < 0 Then b = 0
                    Bmp.SetPixel(x, y, Color.FromArgb(r, g, b))
                End If
            Next
        Next
        Return Bmp
    End Function
#End Region

End Module
