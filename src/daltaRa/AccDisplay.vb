Option Explicit On

Imports System.Math
Imports daltaRa.DeckLayout
Imports daltaRa.common
Imports daltaRa.common.AccData
Imports daltaRa.common.AppGlobals
Imports daltaRa.common.funcs
Imports daltaRa.Data


' Declare General variables to hold store values for DeckDraw and Accessories software

Module AccDisplay

    ''' <summary>
    ''' Pixels per mm. This is 0 until DrawAccDeck first runs, and until then ads returns 0 for
    ''' every input.
    ''' </summary>
    Private AccDeckScaleFactor As Double     ' pixels per mm width
#Region "Heating Cooling Accessory - 7720 Temperature Controller"

    ''' <summary>
    ''' Scales a length in mm to pixels. Strings go through Val, so text with no leading number
    ''' gives 0. With a factor of 1, ads(55) is 55.
    ''' </summary>
    Function ads(ByVal value As Object) As Integer
        If TypeOf value Is String Then
            value = Val(value)
        End If
        Return CInt(value * AccDeckScaleFactor)
    End Function

    ''' <summary>
    ''' The frame is only built while owner.Deckframe is Nothing. Later calls just reset the scale
    ''' factor.
    ''' </summary>
    Public Sub DrawAccDeck(ByVal owner As Object)

        ' A factor of 1 makes ads return its input unchanged.
        AccDeckScaleFactor = 1

        ' define deck and rack selections then load into form.
        ' load deck with no titlebar.
        ' size/move to desired values.
        Dim spv As Integer = sn(15)  ' vertical
        Dim sph As Integer = 6

        If IsNothing(owner.Deckframe) Then
            Dim bord As Integer = ads(55)  ' space around frame
            Dim bw As Integer = sn(4)
            owner.Deckframe = New pnl_SimplePanel
            With owner.Deckframe
                .Parent = owner
                Skin_1.Set_SimplePanel_New(owner.Deckframe)
                .ColorFillSolid = Color.Transparent
                .BorderShow = True
                .Corners = New CornersProperty(CShort(sn(36)))
                .BorderWidth = bw
                .BorderFillBlend = New DaltaraControlClass( _
                New Color() {Color.DarkGray, Color.WhiteSmoke}, _
                New Single() {0.0F, 1.0F})
                ' The frame takes 79% × 72% of the page.
                .Size = New Drawing.Size(frmPageWidth * 0.79F, frmPageHeight * 0.72F)
                .Top = Skin_1.Skin.Background.FramePos_top + spv
                .Font = eFont.Font("Calibri", sn(16), FontStyle.Bold)
                .TextMargin = New Padding(0, sn(12), 0, sn(12))
                .ForeColor = Color.White
                .Visible = True
                ' This must follow the Size assignment, because it centres the frame using its
                ' width.
                .Left = (frmPageWidth / 2) - (.Width / 2)
            End With

        End If

    End Sub


    ''' <summary>
    ''' Shows a picker listing the rack class name of each accessory class.
    ''' </summary>
    Private Sub SetAccessoryValue(ByVal sender As but_ListButton, ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim listofAccClasses As List(Of Database.DbAccessoryClass) = SysData.UofW.AccessoryClass.GetAll.ToList
        Dim list As New List(Of String)
        ' Names are added in the order returned, with duplicates kept.
        For Each refClass As Database.DbAccessoryClass In listofAccClasses
            list.Add(refClass.RackClass.Name)
        Next

        ' Display dropdown list to select the real value of the datasource value or properly named pin
        ' may need a load of other pins.
        Dim DDL As New DropDownList
        Dim selection As String = "..."
        With DDL
            .ListItems = list
            .FuncButWidthPercent = 80
            .Selection = selection
            .VisibleButtons = 6
            .HeaderText = String.Empty
            .BackColor = Color.Blue
            .ForeColor = Color.White
            .ExitButtonsPos = Declarations.ButtonDirection.Right
            .Location = New Point(ads(50), ads(0))

            .ButtonBorderColor = sender.HLColorClickSolid
            .SelectType = DropDownList.SelectionType.SelectAndExit
            ' The list is 1.2 times the width of the clicked button and opens below and to the
            ' right of it.
            .LoadForm(Deck_Accessories, sender.Width * 1.2, _
                   sender, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right, _
               selection, False)

            ' Cleared before showing, so a value left from an earlier dialog is not carried over.
            dialogMessage = String.Empty
            .ShowDialog(Deck_Accessories)
            ' A new list is created on every click and disposed once it closes.
            .Close()
            .Dispose()
        End With

    End Sub


#End Region



End Module
