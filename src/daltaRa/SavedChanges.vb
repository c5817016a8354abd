Module SavedChanges
    Public deckGroupEditor_changesWereMade As Boolean = False
End Module

''' <summary>
''' Holds the relationship rows kept for saving with the workflow. A group index of -1 marks a side
''' as unset, as in SampleGroupRelationship.
''' </summary>
Public Class SavedRelationships


    Public relationships As Collections.Generic.List(Of Editor_SampleGroups.RelationshipData) = Nothing

    Private Shared m_instance As SavedRelationships = Nothing

    ''' <summary>
    ''' Created on first access; every caller gets the same object.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As SavedRelationships
        Get
            ' If the only instance of the class has not been created ...
            If IsNothing(m_instance) Then
                ' ... create it
                m_instance = New SavedRelationships()
            End If
            ' return the instance
            Return m_instance
        End Get
    End Property


    ''' <summary>
    ''' The list itself is copied, so later adds or removes on the caller's list do not affect it.
    ''' The RelationshipData objects are shared, though, so edits to them show in both lists.
    ''' Passing Nothing throws.
    ''' </summary>
    Public Sub Set_(ByRef listOfRelationships As Generic.List(Of Editor_SampleGroups.RelationshipData))

        Helpers.SafeDisposeList(relationships)
        relationships = New Generic.List(Of Editor_SampleGroups.RelationshipData)(listOfRelationships)

    End Sub

    Public Function Get_() As Collections.Generic.List(Of Editor_SampleGroups.RelationshipData)
        ' Returns the stored list itself, not a copy. It is Nothing before the first Set_.
        Return relationships
    End Function

    Public Function Get_AsListOfStringsForWorkflowXmlSave() As Collections.Generic.List(Of String)

        ' Returns Nothing, never an empty list, when nothing is stored.
        If Not IsNothing(relationships) Then
            If relationships.Count <> 0 Then
                Dim listForSave As New Collections.Generic.List(Of String)

                ' One entry per relationship in list order. Input 2 and output 5 give "2,5", and
                ' an unset side writes -1, as in "-1,5".
                For i As Integer = 0 To relationships.Count - 1
                    ' in_index, out_index
                    listForSave.Add(relationships.Item(i).m_groupIndex_in & "," & relationships.Item(i).m_groupIndex_out)
                Next

                Return listForSave

            End If

            Return Nothing

        Else
            Return Nothing

        End If
    End Function

    ''' <summary>
    ''' This function is called from editor_samplegroups.
    ''' It is called when a sample group is removed (deleted).
    ''' This function removes the group from the SavedRelationships.relationships list (if it exists. 
    ''' Remember, it doesn't exist in the list until it is associated with an input or output group.  
    ''' It comes in as part of save, and it goes out as part of save.
    ''' </summary>
    ''' <param name="groupIndex"></param>
    ''' <remarks></remarks>
    Public Sub RemoveGroupsWithGroupIndex(ByVal groupIndex As Integer)

        If Not IsNothing(relationships) Then

            If relationships.Count > 0 Then

                ' Entries are never removed; only the matching side is cleared, so Count and
                ' positions stay the same. A row that uses the group on both sides ends with both
                ' indexes at -1.
                For i As Integer = 0 To relationships.Count - 1

                    ' if the input group index is the group that was removed reset this component of the relationship
                    If relationships.Item(i).m_groupIndex_in = groupIndex Then

                        ' THIS IS HACKED UP: This is made to mimic what is in SampleGroupRelationships.Reset_InputButton().
                        relationships.Item(i).m_groupName_in = ""
                        relationships.Item(i).m_groupIndex_in = -1               ' this is a hold over
                        relationships.Item(i).m_groupColor_in = Color.Transparent

                    End If

                    ' if the output group index is the group that was removed reset this component of the relationship
                    If relationships.Item(i).m_groupIndex_out = groupIndex Then

                        ' THIS IS HACKED UP: This is made to mimic what is in SampleGroupRelationships.Reset_OutputButton().
                        relationships.Item(i).m_groupName_out = ""
                        relationships.Item(i).m_groupIndex_out = -1               ' this is a hold over
                        relationships.Item(i).m_groupColor_out = Color.Transparent

                    End If

                Next

            End If

        End If

    End Sub


    ''' <summary>
    ''' Renames both sides wherever the index matches. Indexes and colors stay as they are.
    ''' </summary>
    Public Sub UpdateGroupNameByGroupIndex(ByVal groupIndex As Integer, ByVal newName As String)

        If Not IsNothing(relationships) Then

            If relationships.Count > 0 Then

                For i As Integer = 0 To relationships.Count - 1

                    ' if the input group index is the group that was renamed update the name of this component of the relationship
                    If relationships.Item(i).m_groupIndex_in = groupIndex Then
                        relationships.Item(i).m_groupName_in = newName
                    End If

                    ' if the output group index is the group that was renamed update the name of this component of the relationship
                    If relationships.Item(i).m_groupIndex_out = groupIndex Then
                        relationships.Item(i).m_groupName_out = newName
                    End If

                Next

            End If

        End If

    End Sub

    Public Sub Clear()

        Helpers.SafeDisposeList(relationships)

    End Sub

    Public Function HasData() As Boolean
        If Not IsNothing(relationships) Then
            If relationships.Count > 0 Then
                Return True
            End If
        End If
        Return False
    End Function

End Class
