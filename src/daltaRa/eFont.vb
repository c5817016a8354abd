Imports System.Drawing
Imports System.Drawing.Text

Public Module eFont
#Const useGlobalFontSize = True
#Const useGlobalFontAdjuster = False
#Const forceGlobalFontName = False
    ''' <summary>
    ''' Every overload multiplies the requested size by this factor, so 1.0 leaves sizes
    ''' unchanged and 1.25 would turn an 8 into a 10.
    ''' </summary>
    Private Const globalFontSize As Single = 1.0
    Private Const globalFontName As String = ""

    ' add a zero global font resizer value to the (NominalFontSize/100 * 1.33 + 1.87) formula of The Generic Factor
    Private Const globalFontResizer As Single = +0.0F ' This is used to adjust the font size of all fonts to provide relief issues with many zooms and fonts.

    ''' <summary>
    ''' The kit's fonts by name.
    ''' </summary>
    Public Enum eFonts
        eArialNarrow
        eCalibri
    End Enum

    Public Function Font(fontName As eFonts, emSize As Single, Optional style As System.Drawing.FontStyle = FontStyle.Regular) As System.Drawing.Font
        Select Case fontName
            Case eFonts.eCalibri
                Return eFont.Font("Calibri", emSize, style)
            Case Else
                Return eFont.Font("Arial Narrow", emSize, style)
        End Select
    End Function

    Public Function Font(family As FontFamily, emSize As Single) As System.Drawing.Font
        Dim desiredName As String = family.Name

#If forceGlobalFontName Then
        desiredName = globalFontName
#End If
#If useGlobalFontAdjuster Then
        ' Nominal sizes here are in hundredths; for example 900 becomes 900/100*1.33+1.87 =
        ' 13.84 before the global factor.
        emSize = (emSize / 100) * 1.33 + 1.87 + globalFontResizer
#End If
#If useGlobalFontSize Then
        ' The factor is applied after the adjuster, so it also scales adjusted sizes.
        emSize *= globalFontSize
#End If
        Return New System.Drawing.Font(desiredName, emSize)
    End Function


    Public Function Font(name As String, emSize As Single) As System.Drawing.Font
        Dim desiredName As String = name
#If forceGlobalFontName Then
        desiredName = globalFontName
#End If
#If useGlobalFontAdjuster Then
        emSize = (emSize / 100) * 1.33 + 1.87 + globalFontResizer
#End If
#If useGlobalFontSize Then
        emSize *= globalFontSize
#End If
        Return New System.Drawing.Font(desiredName, emSize)
    End Function

    Public Function Font(name As String, emSize As Single, fontStyle As System.Drawing.FontStyle) As System.Drawing.Font
        Dim desiredName As String = name
        ' Only this overload raises sizes below 1.0 to 1.0. The raise happens before the
        ' adjuster and the factor, so a factor under 1.0 can still bring the final size below
        ' 1.0.
        If emSize < 1.0 Then
            emSize = 1.0
        End If
#If forceGlobalFontName Then
        desiredName = globalFontName
#End If
#If useGlobalFontAdjuster Then
        emSize = (emSize / 100) * 1.33 + 1.87 + globalFontResizer
#End If
#If useGlobalFontSize Then
        emSize *= globalFontSize
#End If
        Return New System.Drawing.Font(desiredName, emSize, fontStyle)
    End Function
    Public Function Font(family As FontFamily, emSize As Single, style As System.Drawing.FontStyle) As System.Drawing.Font
        Dim desiredName As String = family.Name
#If forceGlobalFontName Then
        desiredName = globalFontName
#End If
#If useGlobalFontAdjuster Then
        emSize = (emSize / 100) * 1.33 + 1.87 + globalFontResizer
#End If
#If useGlobalFontSize Then
        emSize *= globalFontSize
#End If
        Return New System.Drawing.Font(desiredName, emSize, style)
    End Function
    Public Function Font(familyName As String, emSize As Single, style As System.Drawing.FontStyle, unit As System.Drawing.GraphicsUnit, gdiCharSet As Byte) As System.Drawing.Font
        Dim desiredName As String = familyName
#If forceGlobalFontName Then
        desiredName = globalFontName
#End If
#If useGlobalFontAdjuster Then
        emSize = (emSize / 100) * 1.33 + 1.87 + globalFontResizer
#End If
#If useGlobalFontSize Then
        emSize *= globalFontSize
#End If
        ' The size is read in the given unit, so the factor scales it in that unit.
        Return New System.Drawing.Font(desiredName, emSize, style, unit, gdiCharSet)
    End Function
End Module
