Option Explicit On

Imports daltaRa.Tasks.Common
Imports daltaRa.Workflow
Imports daltaRa.Common
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Database
Module DeckDisplay

#Region "vars"

    Public editmenubuffer As Integer = sn(10)
    Public butbuffer As Integer = sn(2)

    ' 1.20.2019 - defining the deck scaling factor here this was used to scale drawings of touch screens
    Dim DeckScaling As Single
#End Region 'vars

    Public Enum Axis As Integer
        X = 0
        Y = 1
        Z = 2
        F = 3
        G = 4      'the tip changer
        R = 5      'the range finder and vacuum airpath wand
        P = 6      'z axis for the GX RNA Tipper
    End Enum

    ''' <summary>
    ''' First and last rack index of a rack cluster, as filled in by FindRackCluster.
    ''' </summary>
    Public Class RackGroup
        Public RackGroupStart As Integer
        Public RackGroupEnd As Integer
    End Class


#Region "Redraws"

#Region "Editor Groups"


    ''' <summary>
    ''' Colours every compatible tube button in racks startRack..endRack by the sign and size of its
    ''' GroupNo. A value of 0 is unassigned (black), +n is a sampled tube of group n, and -n is a
    ''' tube inside group n's range that sampling skips. SelectedGroup picks the group that gets the
    ''' highlighted styles; -1 highlights none. Compatibility, rack class and section come from
    ''' gWFRacks, and only group numbers are read from racks.
    ''' </summary>
    Public Sub PaintRange(Owner As iDS, SelectedGroup As Integer, ByRef graphic As List(Of List(Of but_TubeButton)), startRack As Integer, endRack As Integer, Optional deckOnly As Boolean = False, Optional racks As List(Of Database.DbRack) = Nothing)
        Dim Rack As Integer
        Dim objpos As Integer
        Dim GroupIndex As Integer
        Dim tubeCount = 0
        Dim graphicColor As System.Drawing.Color = Color.Black    ' fill of tube
        Dim _TubeData As New Declarations.ObjectData

        Dim borderHighlightColor As System.Drawing.Color ' darker when not selected
        Dim displayGroupColor As Boolean = True ' red
        Dim swatchBorderColor As System.Drawing.Color 'darker blue when not selected

        Dim darkInt As Integer = 30 ' vs 10 from L1 thru L9  / darker builds
        Dim lightInt As Integer = 70 '-50 is a selected bar  not such a dk border as the red Is more visible/ lighter builds
        Dim swatchGroupColor As Color
        Dim reUseColors As Boolean = False
        If IsNothing(gWFRacks) Then
            Exit Sub
        End If

        If IsNothing(racks) Then
            racks = gWFRacks
        End If
        Try

            GroupIndex = 0

            For Rack = startRack To endRack      'cycle thru each rack in this group


                ' Missing racks are skipped. Buttons of incompatible tubes are hidden and take no
                ' part in group colouring or counting.
                If RackExists(Rack) Then



                    For objpos = 0 To gWFRacks(Rack).Objects.Count - 1      'for each object in the current rack

                        If Rack >= graphic.Count OrElse IsNothing(graphic(Rack)) OrElse objpos >= graphic(Rack).Count OrElse IsNothing(graphic(Rack)(objpos)) Then
                            Continue For
                        End If

                        If gWFRacks(Rack).Objects(objpos).Compatible = True Then

                            graphic(Rack)(objpos).Visible = True

                        Else
                            graphic(Rack)(objpos).Visible = False
                            Continue For
                        End If

                        ' Groups are told apart by absolute value. A group's skipped and sampled
                        ' tubes therefore share one colour and one running tubeCount, and the
                        ' colour changes only when the magnitude changes.
                        If Math.Abs(getGroupNumber(Rack, objpos, racks)) <> Math.Abs(GroupIndex) Then
                            ' this is a new group

                            tubeCount = 0

                            graphicColor = GroupColors.GetGroupColor(Math.Abs(getGroupNumber(Rack, objpos, racks)))

                            ' reUseColors is never reset inside this call. Once a rack with an L
                            ' segment is met, every later group also dims its tubes in sections
                            ' above 1.
                            If gWFRacks(Rack).RackClass.MatSegments.Contains("L") Then
                                reUseColors = True
                            End If

                            swatchGroupColor = GroupColors.DimTheColor(graphicColor, lightInt) ' set the swatch color
                            swatchBorderColor = GroupColors.DimTheColor(graphicColor, darkInt)   'dimlevel is a compromise between all used colors

                        End If

                        GroupIndex = getGroupNumber(Rack, objpos, racks)  'get the current object GroupIndex ( usually < 0 )   

                        borderHighlightColor = graphicColor

                        If reUseColors Then
                            If CInt(gWFRacks(Rack).Objects(objpos).Section) > 1 Then
                                borderHighlightColor = GroupColors.DimTheColor(borderHighlightColor, 80)
                                swatchGroupColor = GroupColors.DimTheColor(borderHighlightColor, lightInt)
                                swatchBorderColor = GroupColors.DimTheColor(borderHighlightColor, darkInt)
                            Else
                                swatchGroupColor = GroupColors.DimTheColor(graphicColor, lightInt)
                                swatchBorderColor = GroupColors.DimTheColor(graphicColor, darkInt)
                            End If
                        End If


                        ' if the index is greater than the count of elements  then exit
                        ' this could happen id the rack is marked 'reload' and is set to only
                        ' the default amount of tubes ( less than 22 )
                        If Rack >= graphic.Count Then
                            Continue For
                        End If
                        If IsNothing(graphic(Rack)) Then
                            Continue For
                        End If

                        If GroupIndex = 0 Then

                            graphic(Rack)(objpos).ForeColor = Color.White

                            graphic(Rack)(objpos).BorderFillBlend = New DaltaraControlClass({Color.Blue, Color.Black}, {0.0F, 1.0F})

                            graphic(Rack)(objpos).BorderWidth = 1
                            graphic(Rack)(objpos).BorderShow = False

                            graphic(Rack)(objpos).ColorFillSolid = Color.Black

                            _TubeData.ObjPos = Nothing ' Display objectPosition + 1
                            _TubeData.ObjNo = Nothing
                            _TubeData.GroupIndex = GroupIndex
                            graphic(Rack)(objpos).Tag = _TubeData  'assign the group number to the buttons tag for later ID
                            graphic(Rack)(objpos).Name = GroupIndex

                        ElseIf (Not SelectedGroup = -1) And GroupIndex = SelectedGroup * -1 Then      ' a response to system selectgroup = -1 

                            ' Skipped tubes of the selected group (GroupNo = -SelectedGroup) are
                            ' filled with the dark swatch border colour and get a border. In ObjNo
                            ' mode they are counted and numbered, and in ObjSelect mode they are
                            ' marked with a fixed symbol instead.
                            graphic(Rack)(objpos).ForeColor = borderHighlightColor

                            graphic(Rack)(objpos).BorderFillBlend = New DaltaraControlClass({borderHighlightColor, borderHighlightColor}, {0.0F, 1.0F})

                            graphic(Rack)(objpos).BorderWidth = 1
                            graphic(Rack)(objpos).BorderShow = True
                            ' Buttons wider than Owner.ds(10) get a 2-pixel border.
                            If graphic(Rack)(objpos).Width > Owner.ds(10) Then
                                graphic(Rack)(objpos).BorderWidth = 2
                            Else
                                graphic(Rack)(objpos).BorderWidth = 1
                            End If

                            graphic(Rack)(objpos).ColorFillSolid = swatchBorderColor

                            _TubeData.ObjPos = objpos + 1   ' Display objectPosition + 1
                            If ObjNumbering = Declarations.Obj_Numbering.ObjNo Then
                                tubeCount += 1
                                _TubeData.ObjNo = tubeCount.ToString
                            ElseIf ObjNumbering = Declarations.Obj_Numbering.ObjSelect Then
                                _TubeData.ObjNo = ChrW(&H25CF)
                            End If
                            _TubeData.GroupIndex = GroupIndex
                            graphic(Rack)(objpos).Tag = _TubeData  'assign the group number to the buttons tag for later ID
                            graphic(Rack)(objpos).Name = CStr(GroupIndex)
                        ElseIf (Not SelectedGroup = -1) And GroupIndex = SelectedGroup Then      ' a response to system selectgroup = -1 

                            ' Sampled tubes of the selected group are filled with the full group
                            ' colour. They are always numbered, continuing the count kept since
                            ' the group's first tube in this range.
                            graphic(Rack)(objpos).ForeColor = Color.Black

                            graphic(Rack)(objpos).BorderFillBlend = New DaltaraControlClass({Color.Black, Color.Black}, {0.0F, 1.0F})
                            graphic(Rack)(objpos).BorderWidth = 1
                            graphic(Rack)(objpos).BorderShow = True
                            graphic(Rack)(objpos).ColorFillSolid = borderHighlightColor

                            tubeCount += 1

                            _TubeData.ObjPos = objpos + 1   ' Display objectPosition + 1
                            _TubeData.ObjNo = tubeCount.ToString
                            _TubeData.GroupIndex = GroupIndex
                            graphic(Rack)(objpos).Tag = _TubeData  'assign the group number to the buttons tag for later ID
                            graphic(Rack)(objpos).Name = CStr(GroupIndex)

                        Else

                            ' Every other group gets swatch colours, no border and no display
                            ' numbers, but tubeCount still advances.
                            graphic(Rack)(objpos).ForeColor = Color.Black

                            graphic(Rack)(objpos).BorderFillBlend = New DaltaraControlClass({borderHighlightColor, borderHighlightColor}, {0.0F, 1.0F})

                            If graphic(Rack)(objpos).Width > Owner.ds(10) Then
                                graphic(Rack)(objpos).BorderWidth = 2
                                graphic(Rack)(objpos).ColorFillSolid = swatchGroupColor

                            Else
                                graphic(Rack)(objpos).BorderWidth = 1
                                graphic(Rack)(objpos).ColorFillSolid = swatchGroupColor

                            End If
                            graphic(Rack)(objpos).BorderShow = False

                            _TubeData.ObjPos = Nothing ' Display objectPosition + 1
                            _TubeData.ObjNo = Nothing
                            _TubeData.GroupIndex = GroupIndex
                            graphic(Rack)(objpos).Tag = _TubeData  'assign the group number to the buttons tag for later ID

                            tubeCount += 1
                        End If


                    Next objpos

                End If


            Next Rack

        Catch ex As Exception
            SysDebug.WriteDebugError(ex)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Negative results mark tubes inside a group's range that sampling skips. Callers compare
    ''' absolute values to match groups.
    ''' </summary>
    Public Function getGroupNumber(index As Integer, objPos As Integer, Optional racks As List(Of Database.DbRack) = Nothing) As Integer
        If IsNothing(racks) Then
            racks = gWFRacks
        End If
        getGroupNumber = racks(index).Objects(objPos).GroupNo  'returns -1 if from prior group
    End Function


#End Region

#End Region

#Region "Draw"

    'Removes tube from display Group Propertied still exist
    Public Sub RemoveTubes(ByRef graphic As List(Of List(Of but_TubeButton)), rackPos As Integer)
        ' Slots are set to Nothing rather than removed. Later tubes keep their index, and
        ' Check_TubeGraphicObject can refill the slots. GroupNo values in the racks are left
        ' unchanged.
        For objPos As Integer = 0 To graphic(rackPos).Count - 1
            If Not IsNothing(graphic(rackPos)(objPos)) Then
                graphic(rackPos)(objPos).Hide()
                graphic(rackPos)(objPos) = Nothing
            End If
        Next

    End Sub


    ''' <summary>
    ''' GroupIndex -1 updates every group in deckGroup, and any other value updates only that group.
    ''' Nothing entries are skipped.
    ''' </summary>
    Public Sub SetTubes_ByGroup(ByRef graphic As List(Of List(Of but_TubeButton)), ByRef deckGroup As Sampler.wfDeckGroups, Optional GroupIndex As Integer = -1, Optional racks As List(Of Database.DbRack) = Nothing)
        If IsNothing(deckGroup) Then
            Exit Sub
        End If

        If racks Is Nothing Then
            racks = gWFRacks
        End If

        Dim MyGroupIndex As Integer     'not the property of the group tho it happens to be set to the same value tho only when creating the group, not when resetting back to unassigned 
        Dim FirstGroup As Integer
        Dim LastGroup As Integer
        If GroupIndex = -1 Then
            FirstGroup = 0
            LastGroup = deckGroup.Count - 1
        Else
            FirstGroup = GroupIndex
            LastGroup = GroupIndex
        End If

        For MyGroupIndex = FirstGroup To LastGroup   'selected group is index for one group or -1 to reset all Groups to 0
            If Not IsNothing(deckGroup(MyGroupIndex)) Then

                SetTubes_ByGroup(graphic, deckGroup(MyGroupIndex), MyGroupIndex, racks)

            End If

        Next

    End Sub
    ''' <summary>
    ''' Walks StartPos..EndPos of one group across racks and writes the group's GroupIndex into each
    ''' rack object. It creates missing buttons and tags them with position, object number and tube
    ''' tag. Skipped tubes around the range are not touched here.
    ''' </summary>
    Public Sub SetTubes_ByGroup(ByRef graphic As List(Of List(Of but_TubeButton)), ByRef deckGroup As Sampler.wfDeckGroup, Optional GroupIndex As Integer = -1, Optional racks As List(Of Database.DbRack) = Nothing)
        ' This new code just looks up in the rack store and sets the group property
        ' the group property of the racks is used in display
        ' since all the graphic rack objects should have been created it should be all updated
        ' according to the current deckGroup object ranges
        If racks Is Nothing Then
            racks = gWFRacks
        End If

        Dim tubePos As Integer
        Dim RackIndex As Integer
        Dim EmptyRackCount = 0
        ' Holds indexes 0 to 22. A rack index above 22 throws, and the empty Catch ends the walk.
        Dim racksChecked(22) As Boolean

        If IsNothing(deckGroup) Then
            Exit Sub
        End If

        Dim debg As Boolean = True
        Dim TubeData As New Declarations.ObjectData

        Try

            If Not IsNothing(deckGroup) Then     'worry abou the error check later deckgroup is a db object
                If Not deckGroup.StrGroupIndex = "" Then

                    Dim ObjNo As Integer = -1
                    RackIndex = deckGroup.StartRack
                    racksChecked(RackIndex) = True
                    ' Starts one before StartPos because the loop increments first.
                    tubePos = deckGroup.StartPos - 1

                    Do

                        tubePos += 1

                        If (IsNothing(racks(RackIndex)) = False) Then

                            ' MaxObjects is the last valid position, so rollover happens after it,
                            ' to position 0 of the next present rack.
                            If tubePos > racks(RackIndex).MaxObjects Then
                                RackIndex = GetNextRackIndex(RackIndex, racks)
                                If RackIndex = -1 Then
                                    Exit Do
                                End If
                                racksChecked(RackIndex) = True
                                tubePos = 0
                            End If

                            ObjNo = racks(RackIndex).Objects(tubePos).Number

                            ' The position is stored zero-based here, while PaintRange stores
                            ' objpos + 1.
                            TubeData.ObjPos = CStr(tubePos)   ' Display objectPosition + 1
                            TubeData.ObjNo = ObjNo   ' Display object number
                            TubeData.objTag = racks(RackIndex).Objects(tubePos).TubeTag   ' Display object number

                            Check_TubeGraphicObject(graphic, RackIndex, tubePos, Reset:=False)
                            graphic(RackIndex)(tubePos).Tag = TubeData  'assign the group number to the buttons tag for later ID

                            racks(RackIndex).Objects(tubePos).GroupNo = deckGroup.GroupIndex
                        End If

                    Loop Until RackIndex = deckGroup.EndRack And tubePos = deckGroup.EndPos

                End If
            End If

        Catch ex As Exception
            SysDebug.WriteDebugError(ex)

        Finally


            TubeData = Nothing

        End Try

    End Sub


    ''' <summary>
    ''' Makes sure graphic(MatIndex)(TubePos) holds a button. It returns True only when a button was
    ''' already there and Reset is False, and callers use a False result to run one-time setup such
    ''' as parenting and AddHandlers. Missing rack lists are added as empty lists, and positions
    ''' before TubePos are padded with Nothing, so list indexes always equal rack index and tube
    ''' position. Because graphic is ByRef, a Nothing list is replaced for the caller.
    ''' </summary>
    Public Function Check_TubeGraphicObject(ByRef graphic As List(Of List(Of but_TubeButton)), MatIndex As Integer, TubePos As Integer, Optional Reset As Boolean = False) As Boolean
        Dim i As Integer
        Dim Check As Boolean = True
        If IsNothing(graphic) Then
            graphic = New List(Of List(Of but_TubeButton))
            Check = False
        End If

        If MatIndex > graphic.Count - 1 Then
            For i = graphic.Count To MatIndex
                graphic.Insert(i, New List(Of but_TubeButton))
            Next
            Check = False
        End If

        If (TubePos > graphic(MatIndex).Count - 1) OrElse graphic.ElementAt(MatIndex) Is Nothing Then

            'insert blank tubes to TubePos
            For i = graphic(MatIndex).Count To TubePos - 1
                graphic(MatIndex).Insert(i, Nothing)
            Next

            graphic(MatIndex).Insert(TubePos, New but_TubeButton)
            Check = False
        ElseIf IsNothing(graphic(MatIndex)(TubePos)) Then
            graphic(MatIndex)(TubePos) = New but_TubeButton
            Check = False
        ElseIf Reset Then
            graphic(MatIndex)(TubePos).Dispose()
            graphic(MatIndex)(TubePos) = Nothing
            graphic(MatIndex)(TubePos) = New but_TubeButton
            Check = False
        End If


        Return Check
    End Function


    ''' <summary>
    ''' Rebuilds DeckObjects with one entry per position from StartPos to EndPos inclusive. Group
    ''' numbers are not touched.
    ''' </summary>
    Public Sub Create_DeckGroupObjects(ByRef deckGroup As Sampler.wfDeckGroup, Optional racks As List(Of Database.DbRack) = Nothing)
        ' call SetDeckGroup_Objects( Deckgroup, GroupIndex )
        ' to assign the group number to the deckobjects
        Dim rackIndex As Integer
        Dim tubePos As Integer
        Dim groupObjType As String = deckGroup.GroupObjType
        Dim groupObjLength As Single = 0.0
        Dim createObjects As Boolean = Not groupObjType.Contains("TUBE")

        If IsNothing(deckGroup) Then
            Exit Sub
        End If

        If IsNothing(racks) Then
            racks = gWFRacks
        End If

        ' The length must be read before the Clear below, because it comes from the first existing
        ' object. With no objects it stays 0.
        If Not IsNothing(deckGroup.DeckObjects.FirstOrDefault) Then
            groupObjLength = deckGroup.DeckObjects.FirstOrDefault.ObjLength
        End If

        ' create a group object array to set the griup number and size of for later group building
        deckGroup.DeckObjects.Clear()

        rackIndex = deckGroup.StartRack
        tubePos = deckGroup.StartPos - 1

        ' Errors inside the walk are skipped statement by statement instead of ending the call.
        On Error Resume Next
        Do

            tubePos += 1 ' sets to 0 on first itteration

            If tubePos > racks(rackIndex).MaxObjects Then
                rackIndex = GetNextRackIndex(rackIndex, racks)
                tubePos = 0
                If rackIndex = -1 Then
                    Exit Do
                End If
            End If

            ' Non-tube groups keep that length on every entry, and TUBE groups get default
            ' objects.
            If createObjects Then
                ' if we are a TIP object type then just put an 
                ' empty object in the array with the size of the object
                ' so we can display the correct number of tips on the tipper
                Dim obj As New Sampler.wfObj With {.ObjLength = groupObjLength}
                deckGroup.DeckObjects.Add(obj)
            Else
                deckGroup.DeckObjects.Add(New Sampler.wfObj)
            End If
            ' Exit sub when rack, pos = deckgroup end pos
        Loop Until rackIndex = deckGroup.EndRack And tubePos = deckGroup.EndPos

    End Sub

    ''' <summary>
    ''' Rewrites GroupNo over the extended range of objGrp. Tubes from StartPos to EndPos get
    ''' +GroupIndex. Tubes inside GroupStart..GroupEnd but outside that span get -GroupIndex: they
    ''' belong to the group, but sampling skips them. Example on one rack: GroupStartPos 2, StartPos
    ''' 4, EndPos 6 and GroupEndPos 8 give positions 2-3 negative, 4-6 positive and 7-8 negative,
    ''' while 0-1 are left untouched.
    ''' </summary>
    Public Sub SetDeckGroup_Objects(ByRef objGrp As Sampler.wfDeckGroup, GroupIndex As Integer, Optional racks As List(Of Database.DbRack) = Nothing)
        'set the groupNo to the deck objects
        Dim stackobjects As Integer
        Dim rackIndex As Integer
        Dim i As Integer
        Dim RackGroup As RackGroup
        Dim Debg As Boolean = True
        Dim tubeNo As Integer
        Dim TubeData As New Declarations.ObjectData
        Dim deckGroupStart As Boolean
        Dim objectGroupStart As Boolean

        If IsNothing(objGrp) Then Exit Sub

        If IsNothing(racks) Then racks = gWFRacks

        For i = 1 To 1

            stackObjects = True

            If (IsNothing(objGrp) = False) AndAlso (objGrp.StrGroupIndex <> "") Then

                tubeNo = -1
                ' The walk starts at position 0 of GroupStartRack. Nothing is written until
                ' GroupStartPos is reached.
                rackIndex = objGrp.GroupStartRack ' pointer to current deckobjects rack index
                Dim ObjNo As Integer = -1

                RackGroup = FindRackCluster(racks, rackIndex)

                Dim tubePos As Integer = -1

                ' Errors inside the walk are skipped statement by statement instead of ending the
                ' call.
                On Error Resume Next
                Do
                    tubePos += 1 ' sets to 0 on first itteration

                    If tubePos > racks(rackIndex).MaxObjects Then
                        rackIndex = GetNextRackIndex(rackIndex, racks)
                        If rackIndex = -1 Then
                            Exit Do
                        End If
                        tubePos = 0
                    End If

                    If rackIndex = objGrp.GroupStartRack And tubePos = objGrp.GroupStartPos Then objectGroupStart = True
                    If rackIndex = objGrp.StartRack And tubePos = objGrp.StartPos Then deckGroupStart = True
                    ' what to do on a group off stack
                    ' can have objects from anotherg have to make it so the first off stack star takes the number of the group whose run it is running
                    If objectGroupStart Then

                        If deckGroupStart Then
                            ' this is the start of a group
                            racks(rackIndex).Objects(tubePos).GroupNo = GroupIndex
                        Else
                            ' This tube lies before StartPos or after EndPos, so it is marked as a
                            ' skipped tube of this group.
                            racks(rackIndex).Objects(tubePos).GroupNo = GroupIndex * -1
                        End If


                    End If
                    ' if we are in a off Stack group and at start rack pos set to -groupIndex
                    If rackIndex = objGrp.EndRack And tubePos = objGrp.EndPos Then            ' if we hit end rack end pos turn everything subsequent to the negative number
                        ' Once EndPos is passed, deckGroupStart stays False, so every later tube
                        ' in the range is written negative.
                        deckGroupStart = False
                    End If

                Loop Until rackIndex = objGrp.GroupEndRack And tubePos = objGrp.GroupEndPos

            End If

        Next

        TubeData = Nothing

    End Sub

#Region "Operator Viws"

    ''' <summary>
    ''' Buttons are looked up by rack.Position, not by list index, and must already exist for
    ''' positions 0 to MaxObjects.
    ''' </summary>
    Public Sub ReDrawDeckObjects(frm As iDS, ByRef graphic As List(Of List(Of but_TubeButton)), rack As Database.DbRack)
        Dim objPos As Integer
        Dim pos As Integer = rack.Position

        For objPos = 0 To rack.MaxObjects

            With graphic(pos)(objPos)
                .Visible = rack.Objects(objPos).Compatible
                .Enabled = rack.Objects(objPos).Compatible
                .BringToFront()

            End With

        Next
    End Sub


    ''' <summary>
    ''' Only deck racks (Zones "D") whose ClassID does not start with "A" are drawn here, and the
    ''' rest go to DrawAccObjects. sections limits which layers show: objects with a Section above
    ''' it are skipped, and MatSegments "A" shows all of them.
    ''' </summary>
    Public Sub DrawDeckObjects(frm As iDS, ByRef graphicRack() As pnl_SimplePanel, ByRef graphic As List(Of List(Of but_TubeButton)),
                               index As Integer, ByRef rack As Database.DbRack, Optional ShowLayers As Boolean = False, Optional sections As Integer = -1,
                               Optional fromEditorGroup As Boolean = False)
        If (rack.RackClass.Zones <> "D" Or rack.ClassID.StartsWith("A")) Then
            DrawAccObjects(frm, graphicRack, graphic, index, rack)
        Else


            Dim tb As New but_TubeButton
            Dim objNo As Integer = 0
            Dim sectionSize As Integer = 1
            Dim StackOffset As Integer = 0
            Dim i As Integer = 0

            Dim objLayer As Integer = 0
            ' With ShowLayers, each layer is shifted right by an equal share of the rack panel.
            ' Example: a panel 300 wide with MatSegments "3" gives a StackOffset of 100, so a
            ' section-3 tube moves 200 to the right.
            If ShowLayers Then
                sectionSize = Val(rack.RackClass.MatSegments)
                If sectionSize > 0 Then
                    StackOffset = graphicRack(index).Width / sectionSize
                End If

            End If
            Try
                Dim x As Single
                Dim y As Single
                Dim Left As Integer = rack.RackClass.OffsetX
                Dim Top As Integer = rack.RackClass.OffsetY
                Dim objDiameter As Integer = rack.RackClass.DefaultObjectDiameter
                Dim Objects As List(Of Database.DbObject) = rack.Objects

                If sections = -1 Then
                    Try
                        If rack.RackClass.MatSegments = "A" Then
                            sections = -1
                        Else
                            sections = New eVal(rack.RackClass.MatSegments).ToInt16
                        End If

                    Catch ex As Exception
                        SysDebug.WriteException("DrawDeckObjects() Exception:\n" & ex.Message)
                    End Try

                End If
                For i = 0 To rack.MaxObjects
                    If Objects(i).Section <= sections Or rack.RackClass.MatSegments = "A" Then
                        ' Buttons are indexed by the one-based object Number minus 1, not by the
                        ' loop index i.
                        objNo = Objects(i).Number - 1
                        ' Check_TubeGraphicObject returns FALSE on no button exists
                        ' it then creates the tubeButton object
                        If Not Check_TubeGraphicObject(graphic, index, objNo) Then       'this creates array of TubeButtons if it does not exist

                            ' i.e the object does not exists in the group
                            With graphic(index)(objNo)
                                ' This one-time setup runs only for newly created buttons, so
                                ' handlers are added once per button.
                                Button_Settings.Set_TubeButton(graphic(index)(objNo))
                                .Parent = graphicRack(index)
                                .Name = "OBJ"
                                .SendToBack()
                                If fromEditorGroup Then
                                    .AuthTask = eTask.ModifyGroup
                                Else
                                    .AuthTask = eTask.ViewModRun
                                End If

                                frm.AddHandlers(index, objNo)
                            End With

                        End If

                        ' sectionSize is reused here as the zero-based layer of this object.
                        sectionSize = Objects(objNo).Section - 1

                        '.ObjDiameter was changed to average of X and Y sizes
                        With graphic(index)(objNo)

                            x = Objects(objNo).X
                            y = Objects(objNo).Y

                            .Height = frm.ds(objDiameter)
                            .Width = .Height

                            ' This should start with a blank tube in the Editor. The Group Definition 
                            ' should then define which Objects to which start hit when reading db
                            If fromEditorGroup Then
                                .Text = String.Empty
                                .AuthTask = eTask.ModifyGroup
                            Else
                                .Text = Objects(objNo).TubeTag
                                .AuthTask = eTask.ViewModRun
                            End If
                            Dim fontSize As Integer = (sn(8) * .Height) / sn(23) ' 9 pt font size at .Height-- 23
                            .Font = eFont.Font("Calibri", CSng(fontSize), FontStyle.Regular)

                            ' x and y are the object centre in unscaled rack units, so half the
                            ' diameter is taken off to reach the corner before scaling. The layer
                            ' shift is added after scaling, because StackOffset is already in
                            ' panel pixels. Example: OffsetX 10, x 40 and diameter 12 give 44
                            ' before scaling.
                            .Left = frm.ds(Left + x - objDiameter / 2) + sectionSize * StackOffset
                            .Top = frm.ds(Top + y - objDiameter / 2)

                            .BringToFront()
                            .AuthDisabled = True
                            .AuthShowWarn = False
                        End With

                    End If
                Next

            Catch ex As Exception
                SysDebug.WriteDebugError(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Draws every position of an accessory rack, with no section filter.
    ''' </summary>
    Public Sub DrawAccObjects(frm As iDS, ByRef graphicAcc() As pnl_SimplePanel, ByRef graphic As List(Of List(Of but_TubeButton)),
                              index As Integer, ByRef rack As Database.DbRack)

        Try
            Dim x As Single
            Dim y As Single
            Dim Left As Integer = 220 + rack.RackClass.OffsetX                       'set up coordinates UTUBE virtual matrix starts to right of deck table
            Dim Top As Integer = rack.RackClass.OffsetY
            Dim objDiameter As Integer = rack.RackClass.DefaultObjectDiameter

            For i As Integer = 0 To rack.MaxObjects


                If Not Check_TubeGraphicObject(graphic, index, i) Then
                    With graphic(index)(i)
                        Button_Settings.Set_TubeButton(graphic(index)(i))
                        frm.AddHandlers(index, i)
                    End With
                End If
                'boundary for both matrices and relative coordinates.

                With graphic(index)(i)
                    Button_Settings.Set_TubeButton(graphic(index)(i))
                    .Parent = CType(graphicAcc(index), Control) 'place object(I) on deck as a child of deck canvas
                    .BorderFillBlend = New DaltaraControlClass({Color.Red, Color.Red}, {0.0F, 1.0F})
                    .Text = rack.Objects(i).TubeTag 'setup bitmap to use for background.
                    .Name = "OBJ"
                    .SendToBack()
                    .AuthTask = eTask.ViewModRun  'Tube Status solid color when selected.  Definitely activate mouse events.
                    x = rack.Objects(i).X
                    y = rack.Objects(i).Y

                    .Height = frm.ds(objDiameter)
                    .Width = .Height

                    Dim fontSize As Integer = (sn(8) * .Height) / sn(23) ' 9 pt font size at .Height-- 23
                    .Font = eFont.Font("Calibri", CSng(fontSize), FontStyle.Regular)

                    ' 2.26.2019
                    .Left = frm.ds(Left + x - objDiameter / 2)      'LOCATE tubeButton on DeckDraw virtual matix.
                    .Top = frm.ds(Top + y - objDiameter / 2)        'leverage base values stored as properties.

                    .BringToFront()
                    ' This overrides the ViewModRun set above, so accessory buttons end with
                    ' ModifyGroup.
                    .AuthTask = eTask.ModifyGroup
                    .AuthDisabled = True
                    .AuthShowWarn = False

                End With
            Next i

        Catch ex As Exception
            SysDebug.WriteDebugError(ex)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Draws and tags only the tubes from StartPos to EndPos of ActiveWorkFlow.DeckGroups(index).
    ''' It colours them by index and writes index as their GroupNo.
    ''' </summary>
    Public Sub DrawConfirmDeckObjects(frm As iDS, graphicRack() As pnl_SimplePanel, graphicTube As List(Of List(Of but_TubeButton)),
                                      index As Integer, Optional racks As List(Of Database.DbRack) = Nothing)

        Try

            Dim x As Single
            Dim y As Single
            Dim rackIndex As Integer
            Dim objectPosition As Integer
            Dim objectNo As Integer
            Dim tubeData As Declarations.ObjectData = New Declarations.ObjectData

            rackIndex = ActiveWorkFlow.DeckGroups(index).StartRack
            objectPosition = ActiveWorkFlow.DeckGroups(index).StartPos - 1

            Do

                objectPosition += 1
                If objectPosition > racks(rackIndex).MaxObjects Then
                    rackIndex = GetNextRackIndex(rackIndex, racks)

                    If rackIndex > ActiveWorkFlow.DeckGroups(index).EndRack Then
                        Exit Do
                    End If
                    objectPosition = 0
                End If

                Dim Left As Integer = racks(rackIndex).RackClass.OffsetX
                Dim Top As Integer = racks(rackIndex).RackClass.OffsetY
                Dim objDiameter As Integer = racks(rackIndex).RackClass.DefaultObjectDiameter

                ' Reset is True, so each tube gets a new button and the setup below runs every
                ' time. The second call further down then finds that button and returns True.
                Check_TubeGraphicObject(graphicTube, rackIndex, objectPosition, True)

                x = racks(rackIndex).Objects(objectPosition).X
                y = racks(rackIndex).Objects(objectPosition).Y

                With graphicTube(rackIndex)(objectPosition)
                    Button_Settings.Set_TubeButton(graphicTube(rackIndex)(objectPosition))
                    .Parent = graphicRack(rackIndex)
                    .Height = frm.ds(objDiameter)
                    .Width = .Height
                    .Text = ""
                    .Name = "OBJ"
                    Dim fontSize As Integer = (sn(8) * .Height) / sn(23)  ' 9 pt font size at .Height-- 23
                    .Font = eFont.Font("Calibri", CSng(fontSize), FontStyle.Regular)
                    ' Racks above index 15 are placed one rack-panel width further right.
                    If rackIndex <= 15 Then

                        .Left = frm.ds(Left + x - objDiameter / 2)
                        .Top = frm.ds(Top + y - objDiameter / 2)
                    Else
                        .Left = graphicRack(rackIndex).Width + frm.ds(Left + x - objDiameter / 2)
                        .Top = frm.ds(Top + y - objDiameter / 2)


                    End If
                    .ColorFillSolid = GroupColors.GetGroupColor(index)

                    ' The displayed number is the object Number.
                    objectNo = racks(rackIndex).Objects(objectPosition).Number
                    tubeData.ObjPos = CStr(objectPosition)
                    tubeData.ObjNo = CStr(objectNo)
                    Check_TubeGraphicObject(graphicTube, rackIndex, objectPosition, False)
                    graphicTube(rackIndex)(objectPosition).Tag = tubeData
                    racks(rackIndex).Objects(objectPosition).GroupNo = index
                    .AuthTask = eTask.ViewModRun
                    frm.AddHandlers(rackIndex, objectPosition)
                    .Visible = True

                End With

                ' exit sub when rackIndex = End Rack and Pos = End Pos
            Loop Until rackIndex = ActiveWorkFlow.DeckGroups(index).EndRack And objectPosition = ActiveWorkFlow.DeckGroups(index).EndPos

        Catch ex As Exception

            SysDebug.WriteDebugError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Clears GroupNo of the selected group's skipped tubes (-SelectedGroupIndex), and of its
    ''' sampled tubes as well when IncludeSelected is set. Starting at GroupStart, it passes over
    ''' tubes of any positive group, including the selected one when IncludeSelected is False. It
    ''' stops at the first tube that is 0 or another group's skipped tube, or at groupEndPos on the
    ''' cluster's last rack.
    ''' </summary>
    Public Sub ReSet_GroupObjects(SelectedGroupIndex As Integer, Optional racks As List(Of Database.DbRack) = Nothing, Optional IncludeSelected As Boolean = False)
        ' works on RackDefinitions
        ' starts at group start and resets the old group no to zero
        Try

            If IsNothing(racks) Then racks = gWFRacks
            Dim groupStartRack As Integer = Declarations.EditWorkFlow.DeckGroups(SelectedGroupIndex).GroupStartRack
            Dim groupEndRAck As Integer = Declarations.EditWorkFlow.DeckGroups(SelectedGroupIndex).GroupEndRack
            Dim groupStartPos As Integer = Declarations.EditWorkFlow.DeckGroups(SelectedGroupIndex).GroupStartPos
            Dim groupEndPos As Integer = Declarations.EditWorkFlow.DeckGroups(SelectedGroupIndex).GroupEndPos
            Dim RackIndex As Integer
            Dim TubePos As Integer
            Dim RackGroup = DeckDisplay.FindRackCluster(racks, groupStartRack)

            TubePos = groupStartPos - 1

            RackIndex = groupStartRack

            Do

                TubePos += 1

                If TubePos > racks(RackIndex).MaxObjects Then
                    RackIndex = DeckDisplay.GetNextRackIndex(RackIndex, racks)
                    ' Stops when no further rack is present or the next one lies past
                    ' GroupEndRack.
                    If RackIndex = -1 Or RackIndex > groupEndRAck Then
                        Exit Do
                    End If
                    TubePos = 0

                End If

                If racks(RackIndex).Objects(TubePos).GroupNo = SelectedGroupIndex * -1 Then
                    racks(RackIndex).Objects(TubePos).GroupNo = 0
                ElseIf IncludeSelected And racks(RackIndex).Objects(TubePos).GroupNo = SelectedGroupIndex Then
                    racks(RackIndex).Objects(TubePos).GroupNo = 0
                ElseIf racks(RackIndex).Objects(TubePos).GroupNo > 0 Then
                    ' we are on anotyher group already
                    Continue Do
                Else
                    Exit Do
                End If

            Loop Until RackIndex = RackGroup.RackGroupEnd And TubePos = groupEndPos

        Catch ex As Exception
            SysDebug.WriteDebugError(ex)

        End Try

    End Sub

#End Region

#Region "SetDeck"
#Region "EditorGroup"

    ''' <summary>
    ''' Scales by the module-level DeckScaling set by DrawDeck. Before any DrawDeck call it is 0, so
    ''' every result is 0. CInt runs before scaling, so fractions are rounded first: ds(16.53) at
    ''' 1.1 gives CInt(17 * 1.1) = 19.
    ''' </summary>
    Private Function ds(ByVal value As Object) As Integer
        If TypeOf value Is String Then value = Val(value)

        Return CInt(CInt(value) * DeckScaling)

    End Function


    ''' <summary>
    ''' Picks layout values for the page and passes them positionally to the other overload.
    ''' secondLTop becomes its deckTop, deckTop the holder height, secondblock the border and deckwd
    ''' the holder width. DeckPage.Run matches no case, so holder height and width stay -1.
    ''' </summary>
    Public Sub DrawDeck(MyPageBase As Form, ByRef deckholder As pnl_SimplePanel,
                            ByRef DeckFrame As pnl_SimplePanel, ByRef AccDeck As pnl_SimplePanel, ByRef Deck As pnl_SimplePanel,
                            ByRef wash As pnl_SimplePanel, ByRef deckindex As TableLayoutPanel, ByRef pos() As pnl_SimplePanel,
                            Optional PageDisplay As DeckPage = DeckPage.Editor_Groups, Optional deck_scaling As Double = 1.1)

        ' set scaling in case
        DeckScaling = deck_scaling
        ' deckTop: value expected from native frm (operator/selectW)  compatible


        Dim deckTop As Single = -1


        Dim secondblock As Single = ds(5) 'locally sets spacing border between racks
        Dim secondLTop As Single = ds(70)

        Dim deckwd As Single = -1


        Dim showacc As Boolean = True

        secondblock = ds(5)
        secondLTop = ds(50)

        ''''''''''''''''' draw deck code modification from SelectW context MODIFIES above local vars.
        Select Case PageDisplay

            Case DeckPage.Editor_Groups
                deckTop = ds(430)
                deckwd = ds(1060)
                secondblock = ds(4)
                secondLTop = ds(50)

            Case DeckPage.Confirm
                deckTop = ds(420)
                deckwd = ds(1060)
                secondblock = ds(4)
                '7.11.2018
                secondLTop = ds(45)

            Case DeckPage.DeckView
                deckTop = ds(410)
                deckwd = ds(1060)
                secondblock = ds(5)
                secondLTop = ds(35)

        End Select

        'Create and add deck and others to deckholder for maint the editor panel
        DrawDeck(MyPageBase, deckholder, DeckFrame, AccDeck, Deck, wash, deckindex, pos,
                 secondLTop, deckTop, secondblock, deckwd, showacc, deck_scaling)

    End Sub

    ''' <summary>
    ''' deckTop is the Deck panel's top inside DeckFrame, and DeckFrame sits border in from each
    ''' edge of deckholder. Panels passed in are reused and restyled, and Nothing ones are created.
    ''' </summary>
    Public Sub DrawDeck(MyPageBase As Form, ByRef deckholder As pnl_SimplePanel,
                            ByRef DeckFrame As pnl_SimplePanel, ByRef AccDeck As pnl_SimplePanel, ByRef Deck As pnl_SimplePanel,
                            ByRef wash As pnl_SimplePanel, ByRef deckindex As TableLayoutPanel, ByRef pos() As pnl_SimplePanel, ByRef deckTop As Integer,
                            ByRef deckHolderHeight As Integer, ByRef border As Integer, ByRef deckholderWidth As Integer, Optional ByVal ShowAcc As Boolean = True,
                            Optional deck_scaling As Double = 1.1)


        ' Set before any ds call below, and it stays in force for later ds calls from this module.
        DeckScaling = deck_scaling
        'If something is passed to deck panel reuse it
        If IsNothing(deckholder) Then deckholder = New pnl_SimplePanel


        With deckholder
            .Parent = MyPageBase

            Set_SimplePanel_New(deckholder)


            .ColorFillSolid = Color.Transparent
            .BorderShow = True
            .Corners = New CornersProperty(CShort(sn(30)))
            .BorderWidth = sn(1)
            .BorderFillBlend = New DaltaraControlClass({Color.Black, Color.Black}, {0.0F, 1.0F})
            .Size = New Size(deckholderWidth, deckHolderHeight)

            .TextAlign = ContentAlignment.BottomCenter
            .Visible = True
        End With


        If IsNothing(DeckFrame) Then DeckFrame = New pnl_SimplePanel

        With DeckFrame
            .Parent = deckholder
            Set_SimplePanel_New(DeckFrame)
            .ColorFillSolid = Skin.DeckGraphics.Deck_Monument_Offset
            .BorderShow = True
            .Corners.All = deckholder.Corners.All
            .BorderWidth = 0
            .BorderFillBlend = New DaltaraControlClass({Color.White, Color.WhiteSmoke}, {0.0F, 1.0F})
            .Size = New Size(deckholderWidth - border * 2, deckHolderHeight - border * 2)
            .TextAlign = ContentAlignment.BottomCenter
            .Top = border
            .Left = border
            .Font = eFont.Font("Calibri", sn(16), FontStyle.Bold)
            .TextMargin = New Padding(0, sn(12), 0, sn(12))
            .ForeColor = Color.White

            .Visible = True
        End With


        ' All code for showing accessory tubes should only be used in the Workflow Editor
        ' Nowhere else
        If IsNothing(Deck) Then Deck = New pnl_SimplePanel


        With Deck
            .Parent = DeckFrame
            .Size = New Size(ds(880), ds(330))
            ' Deck is right-aligned in the frame. AccDeck is placed directly to its left with the
            ' same top and height.
            .Location = New Point(DeckFrame.Width - .Width, deckTop)
            .ColorFillSolid = Skin.DeckGraphics.Deck_Monument
            .BorderShow = False
            .Corners.All = 0
            .TextAlign = ContentAlignment.MiddleCenter
            .Font = eFont.Font("Calibri", sn(13), FontStyle.Regular)
            .BringToFront()
            .Visible = True
        End With


        If ShowAcc Then
            If IsNothing(AccDeck) Then AccDeck = New pnl_SimplePanel

            With AccDeck
                .Parent = DeckFrame
                .Top = deckTop
                .Width = ds(220)
                .Left = Deck.Left - .Width
                .Height = ds(330)
                .ColorFillSolid = Skin.DeckGraphics.Deck_Monument
                .BorderShow = False
                .Corners.All = 0
            End With
        End If
        '4/3/18
        If IsNothing(wash) Then wash = New pnl_SimplePanel

        With wash
            .Parent = DeckFrame
            Set_SimplePanel_New(wash)
            .Width = ds(32)
            .Height = ds(32)
            ' The wash panel is centred on a point ds(16.53) left of and ds(31.5) above Deck's
            ' top-left corner.
            .Left = Deck.Left - ds(16.53) - (.Width / 2)
            .Top = Deck.Top - ds(31.5) - (.Height / 2)
            .Corners.All = ds(6)
            .BorderFillBlend = New DaltaraControlClass({Skin.Orange, Skin.Orange}, {0.0F, 1.0F})
        End With

        Dim tableLayoutWidth As Integer
        If IsNothing(deckindex) Then deckindex = New TableLayoutPanel

        ' 16 columns of 55 unscaled units match Deck's 880 width, with one label per rack position
        ' 1 to 16.
        tableLayoutWidth = ds(55)

        With deckindex
            .Parent = DeckFrame
            .Dock = DockStyle.None
            .Left = Deck.Left
            .Top = Deck.Top + Deck.Height + sn(1)
            .Width = Deck.Width
            .Height = DeckFrame.Height - .Top - sn(4)
            .RowCount = 1
            .ColumnCount = 16
            .CellBorderStyle = TableLayoutPanelCellBorderStyle.None

            For Each oldLabel As Control In .Controls.Cast(Of Control)().ToList()
                oldLabel.Dispose()
            Next
            .RowStyles.Clear()
            .ColumnStyles.Clear()

            .RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            For i As Integer = 0 To 15      ' add rack disp label
                .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, CSng(tableLayoutWidth)))
            Next

            .BackColor = Color.Transparent
            .Visible = True
        End With
        ' pos must hold at least 16 elements. New label panels replace any already there.
        For i As Integer = 0 To 15      ' add rack disp label
            pos(CInt(i)) = New pnl_SimplePanel
            With pos(CInt(i))
                Set_SimplePanel_New(pos(CInt(i)))
                .TextAlign = ContentAlignment.MiddleLeft
                .Font = eFont.Font("Arial", CSng(sn(8)), FontStyle.Regular)
                .Text = (CInt(i) + 1).ToString
                .ForeColor = Skin.Gray
                .Margin = New Padding(0, sn(5), 0, 0)
                .TextMargin = New Padding(sn(1), 0, 0, 0)
            End With
            deckindex.Controls.Add(pos(CInt(i)), CInt(i), 0)
        Next


    End Sub

    Private Sub CellPaint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TableLayoutCellPaintEventArgs)

    End Sub


    Public Sub Search_Set_DeckGroup(ByRef deckGroup As Sampler.wfDeckGroups, ByRef graphic As List(Of List(Of but_TubeButton)), Optional GroupIndex As Integer = -1, Optional SetGroup As Boolean = True, Optional racks As List(Of Database.DbRack) = Nothing, Optional HideGroup As Integer = 0)
        ' this function takes the x, y,  coordinates 
        ' from the first  to the last object and 
        ' builds the group of object in the deckGroup object
        ' usually creates a lot more than the original creating of the group
        ' as it adds any tubes overlapped by the group drawing dimensions

        ' Building a sampling group
        ' I added a groupNo property to the wfObj to allow different groups to be built on the 
        ' off stack rack or on the decklab
        Dim RackIndex As Integer
        Dim RackStartIndex As Integer
        Dim tubePos As Integer
        Dim RackGroup As RackGroup
        Dim TubeData As New Declarations.ObjectData
        Dim eoh As Integer = 0
        If racks Is Nothing Then racks = gWFRacks

        Try

            ' Get the DeckGroupToSet
            If GroupIndex = -1 Then GroupIndex = Declarations.SelectedGroup        'if index msg = -1 refreshing currently selected group.

            ' GroupIndex -1 means the currently selected group. deckGroup must hold an entry at
            ' that index, or the handler below only logs and ends the call.
            Dim deckGroupToSet = deckGroup(GroupIndex)


            RackIndex = deckGroupToSet.GroupStartRack
            tubePos = deckGroupToSet.GroupStartPos - 1
            eoh = -1
            Dim ObjNo As Integer


            ' Walks from the stored GroupStart and stops at EndPos of EndRack. It also stops when
            ' no rack follows or the next rack lies past GroupEndRack. eoh counts the visited
            ' positions from 0 and is stored as the object number.
            Do
                tubePos += 1

                If tubePos > racks(RackIndex).Objects.Count - 1 Then
                    RackIndex = GetNextRackIndex(RackIndex, racks)
                    If RackIndex = -1 Or RackIndex > deckGroupToSet.GroupEndRack Then
                        Exit Do
                    End If
                    tubePos = 0
                End If
                eoh += 1
                ' HideGroup is an Integer, so any nonzero value takes the clearing branch. Only
                ' tubes whose GroupNo is plus or minus GroupIndex are cleared, so other groups'
                ' tubes in the range keep their numbers.
                If HideGroup Then
                    ' resetting a rack after editing the rack in the group property grid
                    If Math.Abs(racks(RackIndex).Objects(tubePos).GroupNo) = GroupIndex Then
                        TubeData.ObjPos = CStr(tubePos)   ' Display objectPosition + 1
                        TubeData.ObjNo = eoh   ' Display object number
                        TubeData.GroupIndex = 0
                        Check_TubeGraphicObject(graphic, RackIndex, tubePos, False)

                        graphic(RackIndex)(tubePos).Tag = TubeData  'assign the group number to the buttons tag for later ID
                        racks(RackIndex).Objects(tubePos).GroupNo = 0
                    End If
                Else

                    TubeData.ObjPos = CStr(tubePos)   ' Display objectPosition + 1
                    TubeData.ObjNo = eoh   ' Display object number
                    TubeData.GroupIndex = GroupIndex

                    Check_TubeGraphicObject(graphic, RackIndex, tubePos, False)
                    graphic(RackIndex)(tubePos).Tag = TubeData  'assign the group number to the buttons tag for later ID
                    racks(RackIndex).Objects(tubePos).GroupNo = GroupIndex
                End If
            Loop Until RackIndex = deckGroupToSet.EndRack And tubePos = deckGroupToSet.EndPos

            ' The walk above used the old extended range. From here the range is reset to the
            ' sampled span, and the extension loops below rebuild it.
            deckGroupToSet.GroupStartRack = deckGroupToSet.StartRack
            deckGroupToSet.GroupStartPos = deckGroupToSet.StartPos
            deckGroupToSet.GroupEndRack = deckGroupToSet.EndRack
            deckGroupToSet.GroupEndPos = deckGroupToSet.EndPos


            If SetGroup Then
                ' finds if this object is the last in the group on the rack
                'If it is set the start and end positions in the group
                ' properties.

                RackStartIndex = deckGroupToSet.StartRack
                RackIndex = RackStartIndex
                RackGroup = FindRackCluster(racks, RackIndex)

                ' Walking backwards from StartPos, every tube in the cluster that is free (0) or
                ' already a skipped tube of this group is claimed as a skipped tube (-GroupIndex)
                ' and becomes the new GroupStart. The walk stops at the first tube of another
                ' group, or after position 0 of the cluster's first rack. Example: a cluster of
                ' racks 3 and 4, a sampled span on rack 3 from position 5 to 7, and positions 0 to
                ' 4 free. Those five tubes become -GroupIndex and GroupStart becomes rack 3
                ' position 0.
                tubePos = deckGroupToSet.StartPos

                ' extend starting backwards to include all objects from the rack cluster
                ' that belong to a group that were bypassed in sampling
                Do
                    tubePos -= 1
                    If tubePos < 0 Then
                        ObjNo = RackIndex
                        RackIndex = GetPrevRackIndex(RackIndex, racks)
                        ' Leaving the cluster pins the start to position 0 of the last rack
                        ' visited inside it, whose index is held in ObjNo.
                        If RackIndex = -1 Or RackIndex < RackGroup.RackGroupStart Or RackIndex > RackGroup.RackGroupEnd Then
                            deckGroupToSet.GroupStartPos = 0
                            deckGroupToSet.GroupStartRack = ObjNo
                            Exit Do
                        End If

                        tubePos = racks(RackIndex).MaxObjects
                    End If
                    If racks(RackIndex).Objects(tubePos).GroupNo = GroupIndex Then
                        ' do nothing this tube is in the group
                    ElseIf racks(RackIndex).Objects(tubePos).GroupNo = 0 _
               Or racks(RackIndex).Objects(tubePos).GroupNo = GroupIndex * -1 Then
                        ' we Are after the last object in the current group
                        '8.3.2018 if this is an acc tube that is bypassed set that tubes group no to -1 * index to indicate that it belongs to  the sampling group
                        ' but its turn hasn't come up.
                        racks(RackIndex).Objects(tubePos).GroupNo = GroupIndex * -1
                        deckGroupToSet.GroupStartPos = tubePos
                        deckGroupToSet.GroupStartRack = RackIndex


                    Else
                        Exit Do
                    End If

                Loop Until RackIndex = RackGroup.RackGroupStart And tubePos = 0

                ' The forward walk works like the backward one. It claims free or own-skipped
                ' tubes as -GroupIndex and moves GroupEnd, until it meets another group's tube or
                ' the last position of the cluster's last rack.
                RackStartIndex = deckGroupToSet.EndRack
                RackIndex = RackStartIndex
                tubePos = deckGroupToSet.EndPos

                ' extend the end forwards to include all objects from the rack cluster
                ' that belong to a group that were bypassed in sampling
                Do
                    tubePos += 1
                    If tubePos > racks(RackIndex).Objects.Count - 1 Then
                        ObjNo = RackIndex
                        RackIndex = GetNextRackIndex(RackIndex, racks)
                        ' Leaving the cluster pins the end to the last position of the last rack
                        ' visited inside it.
                        If RackIndex = -1 Or RackIndex < RackGroup.RackGroupStart Or RackIndex > RackGroup.RackGroupEnd Then
                            deckGroupToSet.GroupEndPos = racks(ObjNo).Objects.Count - 1
                            deckGroupToSet.GroupEndRack = ObjNo
                            Exit Do
                        End If

                        tubePos = 0
                    End If
                    If racks(RackIndex).Objects(tubePos).GroupNo = GroupIndex Then
                        ' do nothing this tube is in the group
                    ElseIf racks(RackIndex).Objects(tubePos).GroupNo = 0 _
               Or racks(RackIndex).Objects(tubePos).GroupNo = GroupIndex * -1 Then
                        ' we are after the last object in the current group
                        racks(RackIndex).Objects(tubePos).GroupNo = GroupIndex * -1
                        deckGroupToSet.GroupEndPos = tubePos
                        deckGroupToSet.GroupEndRack = RackIndex


                    Else
                        Exit Do
                    End If

                Loop Until RackIndex = RackGroup.RackGroupEnd And tubePos = racks(RackIndex).Objects.Count - 1
            End If


        Catch ex As Exception
            ' Any failure is only logged. Group numbers written before it stay in place.
            SysDebug.WriteDebugError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Numbers rack clusters from 1 over indexes 0 to 15. A rack joins the previous present rack's
    ''' cluster only when that rack's Position plus its MatSpan equals this index and both have the
    ''' same ClassID. Example: a rack at Position 2 with MatSpan 2 and a rack of the same ClassID at
    ''' index 4 share a cluster, while a gap or a different class starts a new one. Absent racks
    ''' keep their old ClusterNo.
    ''' </summary>
    Public Sub SetRackClusters(ByRef racks As List(Of Database.DbRack))
        If IsNothing(racks) Then Exit Sub

        Dim RackIndex As Integer
        Dim prevObject As Database.DbRack = Nothing
        Dim rackNo As Integer = 1

        For RackIndex = 0 To 15

            If RackExists(RackIndex, racks) Then

                If IsNothing(prevObject) Then
                    ' do nothing this is the first rack
                Else

                    If (prevObject.Position + prevObject.RackClass.MatSpan = RackIndex) And prevObject.ClassID = racks(RackIndex).ClassID _
                   Then
                        ' this rack and the prior rack are multispan and are adjacent positions
                    Else
                        ' this rack is not the start of a spanned rack 
                        rackNo += 1
                    End If
                End If

                racks(RackIndex).ClusterNo = rackNo
                prevObject = racks(RackIndex)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns the first and last present rack index sharing startRack's ClusterNo, scanning
    ''' outward from startRack. Absent racks are skipped, not treated as a break. racks(startRack)
    ''' must not be Nothing.
    ''' </summary>
    Public Function FindRackCluster(racks As List(Of Database.DbRack), startRack As Integer) As RackGroup

        ' find where the cluster starts and stops
        Dim RackRange As New RackGroup
        Dim rackNo As Integer = racks(startRack).ClusterNo
        Dim index As Integer

        index = startRack
        For RackIndex = index To 0 Step -1
            If RackExists(RackIndex, racks) Then

                If racks(RackIndex).ClusterNo = rackNo Then
                    ' do nothing this is  in current cluster
                Else
                    ' this object does not belong to the same rack cluster
                    ' Exit the loop
                    Exit For
                End If
                RackRange.RackGroupStart = RackIndex
            End If
        Next

        For RackIndex = startRack To 15
            If RackExists(RackIndex, racks) Then

                If racks(RackIndex).ClusterNo = rackNo Then
                    ' do nothing this is  in current cluster
                Else
                    ' this object does not belong to the same rack cluster
                    ' Exit the loop
                    Exit For
                End If
                RackRange.RackGroupEnd = RackIndex
            End If
        Next

        Return RackRange

    End Function

    ''' <summary>
    ''' Returns the next index up to 15 whose rack is not Nothing and has a Position above -1, or -1
    ''' when there is none. ClassID is not checked. The walk loops rely on -1 to stop.
    ''' </summary>
    Public Function GetNextRackIndex(refRackindex As Integer, Optional racks As List(Of Database.DbRack) = Nothing) As Integer      'earlier known as rack increment
        If racks Is Nothing Then racks = gWFRacks

        For nextRackindex As Integer = refRackindex + 1 To 15 ' 'start spanning from current rack
            ' if the rack has been removed from deck objects leftover
            ' So check to see if the position is also -1
            If (Not IsNothing(racks(nextRackindex))) AndAlso (racks(nextRackindex).Position > -1) Then
                Return nextRackindex
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Same search downwards to 0, which also requires a ClusterNo above -1.
    ''' </summary>
    Private Function GetPrevRackIndex(refRackIndex As Integer, Optional racks As List(Of Database.DbRack) = Nothing) As Integer
        If racks Is Nothing Then racks = gWFRacks

        Dim i As Integer

        For i = refRackIndex - 1 To 0 Step -1 ' 'start spanning from current rack
            ' if the rack has been removed from deck objects leftover
            ' So check to see if the position is also -1
            If (Not IsNothing(racks(i))) AndAlso (racks(i).Position > -1) AndAlso racks(i).ClusterNo > -1 Then
                'should be careful here can be a rack position 0 if this is a multi span rack
                ' 12.8.2017
                Return i
            End If
        Next
        Return -1
    End Function

#End Region
#End Region

    ''' <summary>
    ''' Always writes to gWFRacks, never to a passed rack list.
    ''' </summary>
    Public Sub SetgroupNumber(rackIndex As Integer, objPos As Integer, value As Integer)
        gWFRacks(rackIndex).Objects(objPos).GroupNo = value
    End Sub

    Public Enum DeckPage
        Editor_Groups
        Confirm
        DeckView
        Run

    End Enum

#Region "Getters"

    ''' <summary>
    ''' MaxObjects is the highest valid position, not a count.
    ''' </summary>
    Public Function GetMaxObjects(rackIndex As Integer, Optional racks As List(Of Database.DbRack) = Nothing) As Integer
        If IsNothing(racks) Then racks = gWFRacks

        Return racks(rackIndex).MaxObjects
    End Function

    ''' <summary>
    ''' False for a Nothing rack or for a ClassID that is Nothing, empty or "0000". Position is not
    ''' checked.
    ''' </summary>
    Public Function RackExists(x As Integer, Optional racks As List(Of Database.DbRack) = Nothing) As Boolean
        If racks Is Nothing Then racks = gWFRacks

        If IsNothing(racks(x)) Then Return False

        If Not (Not IsNothing(racks(x).ClassID) AndAlso Not racks(x).ClassID = "0000") OrElse racks(x).ClassID = String.Empty Then
            Return False
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Unlike RackExists, this also requires Position &lt;&gt; -1.
    ''' </summary>
    Public Function RackExistsOnDeck(x As Integer, Optional racks As List(Of Database.DbRack) = Nothing) As Boolean
        If racks Is Nothing Then racks = gWFRacks

        If (Not IsNothing(racks(x))) AndAlso racks(x).Position <> -1 _
           AndAlso Not IsNothing(racks(x).ClassID) AndAlso Not racks(x).ClassID = "0000" Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

End Module
