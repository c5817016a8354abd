''' <summary>
''' Only one button flashes at a time. Starting a new flash stops the previous timer and leaves that
''' button in whatever colour it last had.
''' </summary>
Friend Module Button_Flash
    ''' <summary>
    ''' Late-bound. The button must expose ForeColor, or AuxForeColor when flashing aux text, or the
    ''' call fails at run time.
    ''' </summary>
    Private mButton As Object
    Private mFlashAuxtext As Boolean
    Private mColor_1 As Color
    Private mColor_2 As Color
    Private mTimer As Timer
    Private buttonType As butType

    Private Enum butType
        Button
        List_Button
        but_ListButton
    End Enum
    Public Sub StopFlash()
        If IsNothing(mTimer) Then Return

        mTimer.Enabled = False

        RemoveHandler mTimer.Tick, AddressOf TimerTick
        mTimer.Dispose()
        mTimer = Nothing

    End Sub
    Public Sub FlashText(button As Object, flashRate As Integer, Optional color_1 As Color = Nothing, Optional color_2 As Color = Nothing, Optional flashAuxText As Boolean = False)
        ' An omitted Color equals Color.Empty, so it defaults to White and Orange. An explicit
        ' Color.Empty is replaced too.
        If color_1 = Nothing Then color_1 = Color.White
        If color_2 = Nothing Then color_2 = Color.Orange
        mButton = button
        mColor_1 = color_1
        mColor_2 = color_2
        mFlashAuxtext = flashAuxText
        StopFlash()
        ' A rate of 0 means no timer; the text is set to color_1 once.
        If flashRate = 0 Then
            If mFlashAuxtext = False Then
                mButton.ForeColor = color_1
            Else : mButton.AuxForeColor = color_1
            End If
            mButton.Update()
            Exit Sub
        End If

        mTimer = New Timer
        AddHandler mTimer.Tick, AddressOf TimerTick
        mTimer.Interval = flashRate
        mTimer.Enabled = True

    End Sub
    Private Sub TimerTick(sender As Object, e As EventArgs)
        ' NOTE: requires global vars: mTimer, mButton, mColor_1, mColor_2
        If mFlashAuxtext = False Then
            If CType(mButton.ForeColor, Color) = mColor_1 Then
                mButton.ForeColor = mColor_2

            Else : mButton.ForeColor = mColor_1

            End If
        Else
            If CType(mButton.AuxForeColor, Color) = mColor_1 Then
                mButton.AuxForeColor = mColor_2
            Else : mButton.AuxForeColor = mColor_1
            End If
        End If
    End Sub
End Module
