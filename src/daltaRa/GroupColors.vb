Option Strict On
Option Explicit On


Imports daltaRa.Common

''' <summary>
''' Both palettes are filled once by LoadColors; the Next functions walk them in file order, and the
''' index functions look entries up directly.
''' </summary>
Friend Module GroupColors

  Private m_nextColorIndex As Integer = -1
  Private m_nextAccColorIndex As Integer = -1
  ''' <summary>
  ''' Item2 holds the score written after ':' on an RGB line. It is 0 for named colours and for RGB
  ''' lines without a score.
  ''' </summary>
  Private m_colors As New List(Of Tuple(Of Color, Integer))
  Private m_accColors As New List(Of Color)

  Public Sub LoadColors()
    Dim apiCall As String = ""


    ' Later calls do nothing once any group colour is loaded, and the palettes are never cleared.
    If m_colors.Count > 0 Then
      Exit Sub
    End If

    ' Read color list from file 
    Dim Path As String = daltaRaSpecialFolders.GroupColorsFolder
    Dim Colfile As New System.IO.FileInfo(System.IO.Path.Combine(Path, "GroupColors.gcols"))

    If Not Colfile.Exists Then
      SysDebug.WriteDebugError($"File not found: {Colfile.FullName}")
      Exit Sub
    End If

    Try

      Using sr As System.IO.StreamReader = New System.IO.StreamReader(Colfile.FullName)
        Dim Counter As Integer = 0
        ' The first time END or the end of the stream is reached, the stream is sought back, the
        ' header lines are skipped and the last header line is parsed. The second time ends the
        ' loop. The line that hit the end of the stream is not parsed.
        Dim LinesInHeader = 3 'Note the number in both GroupColors and AccColors file

        Do
          apiCall = GetSplit(0, Trim(Replace(sr.ReadLine, ChrW(Keys.Tab), "")), "//")

          If Unify(apiCall).Contains("END") Or sr.EndOfStream Then
            sr.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            For i As Integer = 0 To LinesInHeader - 1
              apiCall = sr.ReadLine
            Next
            apiCall = GetSplit(0, Trim(Replace(apiCall, ChrW(Keys.Tab), "")), "//")


            Counter += 1
            If Counter > 1 Then
              Exit Do
            End If
          End If

          If apiCall.Length = 0 Then
            Continue Do
          End If

          Dim colorScores As Integer = 0

          ' Accepted forms are "R,G,B" and "R,G,B:score", e.g. "255,128,0:40" is orange with score
          ' 40. A non-number or a component outside 0-255 throws, and that ends the whole load,
          ' accessory colours included.
          If apiCall.Contains(",") Then
            Dim args As String() = Split(apiCall, ",")
            If args.Count < 3 Then
              SysDebug.WriteDebugError($"Unknown RGB color '{apiCall}' found in '{Colfile.FullName}'")
            Else
              Dim col As Color
              If apiCall.Contains(":") Then
                col = Color.FromArgb(CInt(GetSplit(0, apiCall, ",")), CInt(GetSplit(1, apiCall, ",")), CInt(GetSplit(0, GetSplit(2, apiCall, ","), ":")))
                colorScores = CInt(GetSplit(1, apiCall, ":"))
              Else
                col = Color.FromArgb(CInt(GetSplit(0, apiCall, ",")), CInt(GetSplit(1, apiCall, ",")), CInt(GetSplit(2, apiCall, ",")))
              End If
              m_colors.Add(New Tuple(Of Color, Integer)(col, colorScores))
            End If
          Else
            Dim col As Color
            ' FromName does not throw: an unknown name gives IsKnownColor = False and is only
            ' logged.
            col = Color.FromName(apiCall)
            If col.IsKnownColor Then
              m_colors.Add(New Tuple(Of Color, Integer)(col, 0))
            Else
              SysDebug.WriteDebugError($"Unknown color name '{apiCall}' found in '{Colfile.FullName}'")
            End If
          End If

        Loop
        sr.Close()
      End Using

      ' Reading the acc colors

      Path = daltaRaSpecialFolders.GroupColorsFolder
      ' This file takes colour names only, with no RGB form.
      Colfile = New System.IO.FileInfo(System.IO.Path.Combine(Path, "AccColors.gcols"))
      If Not Colfile.Exists Then
        SysDebug.WriteDebugError($"File not found: {Colfile.FullName}")
        Exit Sub
      End If

      Using sr As System.IO.StreamReader = New System.IO.StreamReader(Colfile.FullName)

        Do
          apiCall = GetSplit(0, Trim(Replace(sr.ReadLine, ChrW(Keys.Tab), "")), "//")

          ' The end of the stream is tested after reading, so the file's last line is never added.
          ' END or a spare line must follow the last colour.
          If sr.EndOfStream Then
            Exit Do
          End If

          If Unify(apiCall).Contains("END") Then
            Exit Do
          End If

          If apiCall.Length = 0 Then
            Continue Do
          End If


          Dim col As Color
          col = Color.FromName(apiCall)
          If col.IsKnownColor Then
            m_accColors.Add(col)
          Else
            SysDebug.WriteDebugError($"Unknown color '{apiCall}' found in '{Colfile.FullName}'")

          End If

        Loop
        sr.Close()
      End Using

    Catch ex As Exception
      ' Errors are only logged, and entries added before the failure are kept.
      SysDebug.WriteDebug(ex.Message)
    End Try

  End Sub

  ''' <summary>
  ''' The next Get call then returns the first entry. The palettes themselves are kept.
  ''' </summary>
  Public Sub Reset()
    m_nextColorIndex = -1
    m_nextAccColorIndex = -1

  End Sub

#Region "GroupColors"

  ''' <summary>
  ''' There is no wrap-around: past the last entry, Color.Empty is returned.
  ''' </summary>
  Public Function GetNextGroupColor() As Color

    m_nextColorIndex += 1

    If m_nextColorIndex < m_colors.Count Then
      Return m_colors(m_nextColorIndex).Item1
    Else
      Return Color.Empty
    End If

  End Function

  Public Function GetGroupColor(index As Integer) As Color

    ' A negative index is mirrored, e.g. -2 reads entry 2. An out-of-range index is logged and
    ' gives DarkRed.
    index = Math.Abs(index)
    If index < 0 Or index > m_colors.Count - 1 Then
      SysDebug.WriteDebugError($"Invalid Group Color index = {index}")
      Return Color.DarkRed
    Else
      Return m_colors(index).Item1
    End If

  End Function

  Public Function GetColorLightness(index As Integer) As Integer

    ' No mirroring is done here: a negative index is logged and gives 0.
    If index < 0 Or index > m_colors.Count - 1 Then
      SysDebug.WriteDebugError($"Invalid Group Color index = {index}")
      Return 0
    Else
      Return m_colors(index).Item2
    End If

  End Function
#End Region

#Region "Acc Colors"

  Public Function GetNextAccColor() As Color

    m_nextAccColorIndex += 1

    If m_nextAccColorIndex < m_accColors.Count Then
      Return m_accColors(m_nextAccColorIndex)

    Else
      Return Color.Empty

    End If

  End Function

  Public Function GetAccColor(index As Integer) As Color

    index = Math.Abs(index)
    If index < 0 Or index > m_accColors.Count - 1 Then
      SysDebug.WriteDebugError($"Invalid Acc Color index = {index}")
      Return Color.DarkRed
    Else
      Return m_accColors(index)
    End If

  End Function

#End Region

#Region "Dim The Color"

  ''' <summary>
  ''' Each channel becomes DimDegree percent of itself, e.g. (200,100,50) at 40 gives (80,40,20).
  ''' Values above 100 brighten, capped at 255. Alpha is dropped, so the result is opaque. A degree
  ''' of 0 returns the colour unchanged, not black.
  ''' </summary>
  Public Function DimTheColor(DimColor As Color, Optional DimDegree As Integer = 50) As Color
    ' A function to return a color that was dimmed by a given percent
    ' Dimming degree should between 1% to 100%
    If DimColor = Color.Transparent Or DimDegree = 0 Then
      Return DimColor
    End If

    Dim ColorR As Integer = CInt(DimColor.R * (DimDegree / 100))
    Dim ColorG As Integer = CInt(DimColor.G * (DimDegree / 100))
    Dim ColorB As Integer = CInt(DimColor.B * (DimDegree / 100))

    ' Check that we have an exisiting values
    If ColorR > 255 Then ColorR = 255
    If ColorG > 255 Then ColorG = 255
    If ColorB > 255 Then ColorB = 255

    If ColorR < 0 Then ColorR = 0
    If ColorG < 0 Then ColorG = 0
    If ColorB < 0 Then ColorB = 0

    Return Color.FromArgb(ColorR, ColorG, ColorB)
  End Function

  ''' <summary>
  ''' Dimfactor is added to each channel, and a negative value darkens, e.g. (250,10,100) with 20
  ''' gives (255,30,120). The result is opaque.
  ''' </summary>
  Public Function DimTheColorByFactor(DimColor As Color, Dimfactor As Integer) As Color
    ' A function to return a color that was shifted by a given amount
    If DimColor = Color.Transparent Or Dimfactor = 0 Then
      Return DimColor
    End If

    Dim ColorR As Integer = CInt(DimColor.R + Dimfactor)
    Dim ColorG As Integer = CInt(DimColor.G + Dimfactor)
    Dim ColorB As Integer = CInt(DimColor.B + Dimfactor)

    ' Check that we have an exisiting values
    If ColorR > 255 Then ColorR = 255
    If ColorG > 255 Then ColorG = 255
    If ColorB > 255 Then ColorB = 255

    If ColorR < 0 Then ColorR = 0
    If ColorG < 0 Then ColorG = 0
    If ColorB < 0 Then ColorB = 0

    Return Color.FromArgb(ColorR, ColorG, ColorB)
  End Function

  Public Function GrayTheColor(GrayColor As Color) As Color
    ' The weights sum to 1, so the grey stays within 0-255, e.g. pure red gives 76 because CInt
    ' rounds 76.5 to even. Unlike the dim functions, alpha is kept.
    Dim mygray As Integer = CInt(GrayColor.R * 0.3 + GrayColor.G * 0.59 + GrayColor.B * 0.11)
    Dim graycolor2 As Color = Color.FromArgb(GrayColor.A, mygray, mygray, mygray)
    Return graycolor2
  End Function

#End Region

End Module
