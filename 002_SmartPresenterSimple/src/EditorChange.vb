' Records one undoable edit as the keyed Data dictionary inherited from ChangeParams, with the
' "Action" entry choosing how the edit is replayed. Do, UnDo and ReleaseData all funnel into
' SetAction, which reads that case's stored before and after values from Data and writes one side
' of them back into the document's children, the animation pane, the ribbon settings, or the
' edited item itself. Each Action expects its own fixed set of keys and value types, so the code
' that builds an EditorChange must fill Data to match the case. Within a case, undo and redo
' usually run the same steps on the opposite snapshot, so every mutation is reversible as long as
' both snapshots were stored.
Imports System.Windows

Public Class EditorChange
    Inherits ChangeParams
    ''' <summary>
    ''' Target of every replay; the document's child collection and insert, remove and friend
    ''' helpers live on Editor.Editor, while APane, Ribbon, PropertiesEditor and AnimationSettings
    ''' are also reached through this reference.
    ''' </summary>
    Public ReadOnly Editor As Editor
    ''' <summary>
    ''' All three constructors differ only in how the base ChangeParams fills Data (an existing
    ''' dictionary, nothing, or the paired key/value argument list); the editor reference is stored
    ''' the same way in each.
    ''' </summary>
    Public Sub New(ByVal editor As Editor, ByVal dictionary As Dictionary(Of String, Object))
        MyBase.New(dictionary)
        Me.Editor = editor

    End Sub
    Public Sub New(ByVal editor As Editor)
        MyBase.New()
        Me.Editor = editor

    End Sub
    Public Sub New(ByVal editor As Editor, ByVal ParamArray keyObjectpair As Object())
        MyBase.New(keyObjectpair)
        Me.Editor = editor
    End Sub
    ''' <summary>
    ''' Read on every SetAction call to pick the Select Case branch; a missing or non-string value
    ''' yields Nothing, which matches no named case.
    ''' </summary>
    Public ReadOnly Property Action() As String
        Get
            Return TryCast(Data("Action"), String)
        End Get
    End Property
#Region "undo and redo processes"
    ''' <summary>
    ''' Redo path: replays the stored "new" side of the change.
    ''' </summary>
    Public Overloads Overrides Sub [Do]()
        SetAction(False, False)
    End Sub
    ''' <summary>
    ''' Undo path: replays the stored "old" side of the change.
    ''' </summary>
    Public Overloads Overrides Sub UnDo()
        SetAction(True, False)
    End Sub
    ''' <summary>
    ''' Discards the recorded state by clearing Data; no Action branch runs.
    ''' </summary>
    Public Overloads Overrides Sub ReleaseData()
        SetAction(False, True)
    End Sub

    ''' <summary>
    ''' Single dispatcher for all three operations. releasedata wins over undo, so the clear happens
    ''' before Action is even read.
    ''' </summary>
    Public Sub SetAction(ByVal undo As Boolean, ByVal releasedata As Boolean)
        If releasedata Then
            Data.Clear()
            Exit Sub
        End If

        ' An Action string not listed below reaches Case Else and throws.
        Select Case Action
            Case "Reorder"
                Dim items = DirectCast(Data("Items"), List(Of IChild))
                Dim oldIndices = DirectCast(Data("old"), List(Of Integer))
                Dim newIndices = DirectCast(Data("new"), List(Of Integer))
                ' All moved items are removed first so the insert indices refer to the list
                ' without any of them. Indices are applied in list order, so they must be final
                ' positions listed ascending. Example: children [A,X,B,Y], Items [A,B], old [0,2],
                ' new [2,3]; after removal [X,Y], redo gives [X,Y,A,B] and undo gives [A,X,B,Y].
                For i = 0 To items.Count - 1
                    Editor.Editor.Children.Remove(items(i))
                Next
                If undo Then
                    For i = 0 To items.Count - 1
                        Editor.Editor.Children.Insert(oldIndices(i), items(i))
                    Next
                Else
                    For i = 0 To items.Count - 1
                        Editor.Editor.Children.Insert(newIndices(i), items(i))
                    Next
                End If

            Case "InsertObject"
                If undo Then
                    Editor.Editor.Remove(DirectCast(Data("Obj"), UIElement), False, Nothing)
                Else
                    ' Redo re-inserts the stored element at its recorded position; undo removes it
                    ' without needing the index.
                    Editor.Editor.Insert(DirectCast(Data("Obj"), UIElement), CInt(Data("Index")), Nothing)
                End If

            Case "RemoveObject"
                Dim friends = DirectCast(Data("Friends"), List(Of IChild))
                Dim obj = DirectCast(Data("Obj"), IChild)
                Dim index = CInt(Data("Index"))
                ' Undo puts the object back before reattaching its friends, the reverse of the
                ' redo order below, where friends are detached before the object is removed.
                If undo Then
                    Editor.Editor.Insert(obj, index, Nothing)
                    For i = 0 To friends.Count - 1
                        Editor.Editor.AddFriendToParent(friends(i), obj, Nothing)
                    Next
                Else
                    For i = 0 To friends.Count - 1
                        Editor.Editor.RemoveFriendParent(friends(i), Nothing)
                    Next
                    Editor.Editor.Remove(obj, False, Nothing)
                End If
            ' SetFriendParent and RemoveFriendParent are mirror images: each one's redo is the
            ' other's undo, using the same Obj and Parent entries.
            Case "SetFriendParent"
                If undo Then
                    Editor.Editor.RemoveFriendParent(DirectCast(Data("Obj"), IVisual), Nothing)
                Else
                    Editor.Editor.AddFriendToParent(DirectCast(Data("Obj"), IVisual), DirectCast(Data("Parent"), IVisual), Nothing)
                End If
            Case "RemoveFriendParent"
                If undo Then
                    Editor.Editor.AddFriendToParent(DirectCast(Data("Obj"), IVisual), DirectCast(Data("Parent"), IVisual), Nothing)
                Else
                    Editor.Editor.RemoveFriendParent(DirectCast(Data("Obj"), IVisual), Nothing)
                End If
            ' Panel_RemoveItems and Panel_InsertItems swap the same two calls; Indices and Items
            ' must line up element by element for Insert to restore the original order.
            Case "Panel_RemoveItems"
                If undo Then
                    Editor.APane.Insert(DirectCast(Data("Indices"), List(Of Integer)), DirectCast(Data("Items"), IAnimationPanelItem()), Nothing)
                Else
                    Editor.APane.RemoveItems(DirectCast(Data("Indices"), List(Of Integer)), Nothing)
                End If
            Case "Panel_InsertItems"
                If undo Then
                    Editor.APane.RemoveItems(DirectCast(Data("Indices"), List(Of Integer)), Nothing)
                Else
                    Editor.APane.Insert(DirectCast(Data("Indices"), List(Of Integer)), DirectCast(Data("Items"), IAnimationPanelItem()), Nothing)
                End If
            ' Replaces the item at Index with the stored Old or New item rather than editing it in
            ' place.
            Case "Panel_ChangeItem"
                Dim index = CInt(Data("Index"))
                If undo Then
                    Editor.APane.ChangeItem(index, DirectCast(Data("Old"), IAnimationPanelItem), Nothing)
                Else
                    Editor.APane.ChangeItem(index, DirectCast(Data("New"), IAnimationPanelItem), Nothing)
                End If

            Case "ChangeTransitionTarget"

                Dim OldTarget = DirectCast(Data("OldTarget"), EditItem)
                Dim NewTarget = DirectCast(Data("NewTarget"), EditItem)
                Dim TransitionForTargetChange = DirectCast(Data("Transition"), VTransitionEffect)
                ' The transition's indicator is moved from one target's IndicatorsList to the
                ' other before SetTarget, so at most one target lists it; indicators are refreshed
                ' after either direction.
                If undo Then
                    NewTarget.IndicatorsList.Remove(TransitionForTargetChange.Indicator)
                    OldTarget.IndicatorsList.Add(TransitionForTargetChange.Indicator)
                    TransitionForTargetChange.SetTarget(OldTarget)
                Else
                    OldTarget.IndicatorsList.Remove(TransitionForTargetChange.Indicator)
                    NewTarget.IndicatorsList.Add(TransitionForTargetChange.Indicator)
                    TransitionForTargetChange.SetTarget(NewTarget)

                End If
                Editor.Editor.RefreshIndicators()
            Case "ChangeBackground"
                ' Both snapshots are read up front; only one is applied, through the editor's own
                ' SetBackground.
                Dim newData = CType(Data("NewData"), BackgroundData)
                Dim oldData = CType(Data("OldData"), BackgroundData)

                If undo Then
                    Editor.SetBackground(oldData, Nothing)
                Else
                    Editor.SetBackground(newData, Nothing)
                End If
            Case "ChangeItemLock"
                Dim item = DirectCast(Data("Item"), EditItem)
                ' No old value is stored: undo writes the opposite of NewValue. For example,
                ' NewValue True locks on redo and unlocks on undo. The same pattern is used for
                ' ChangeLineCircular and EnableAnimation.
                Dim lock = CBool(Data("NewValue"))
                If undo Then
                    item.Locked = Not lock
                Else
                    item.Locked = lock
                End If

            ' Colour changes keep explicit old and new values, so undo restores the exact previous
            ' colour.
            Case "ChangeTextBackColor"
                Dim item = DirectCast(Data("Item"), EditText)
                Dim newC = CType(Data("NewValue"), System.Windows.Media.Color)
                Dim oldc = CType(Data("OldValue"), System.Windows.Media.Color)
                If undo Then
                    item.BackColor = oldc
                Else
                    item.BackColor = newC
                End If

            Case "ChangeLineCircular"
                Dim item = DirectCast(Data("Item"), EditLine)
                Dim lock = CBool(Data("NewValue"))
                If undo Then
                    item.IsCircular = Not lock
                Else
                    item.IsCircular = lock
                End If

            Case "EditLine"
                Dim item = DirectCast(Data("Item"), EditLine)

                ' Snapshot layout is positional: indices 0 to 2 are the three line points, 3 is
                ' Location and 4 is Size. Location and size are applied before SetPoints.
                Dim oldData = DirectCast(Data("OldData"), List(Of Object))
                Dim newData = DirectCast(Data("NewData"), List(Of Object))
                If undo Then
                    item.Location = CType(oldData(3), Point)
                    item.SetSize(CType(oldData(4), Size))
                    item.SetPoints(CType(oldData(0), Point), CType(oldData(1), Point), CType(oldData(2), Point))
                Else
                    item.Location = CType(newData(3), Point)
                    item.SetSize(CType(newData(4), Size))
                    item.SetPoints(CType(newData(0), Point), CType(newData(1), Point), CType(newData(2), Point))

                End If
            Case "EditVideo"
                Dim item = DirectCast(Data("Item"), EditVideo)

                ' The video's whole state round-trips as a dictionary handed back to SetData.
                Dim oldData = DirectCast(Data("OldData"), Dictionary(Of String, Object))
                Dim newData = DirectCast(Data("NewData"), Dictionary(Of String, Object))
                If undo Then
                    item.SetData(oldData)
                Else
                    item.SetData(newData)
                End If
            ' The transition takes the full AnimationEffectData snapshot, not single properties.
            Case "ChangeTransitionEffect"
                Dim transition = DirectCast(Data("Transition"), VTransitionEffect)
                Dim oldData = DirectCast(Data("OldData"), AnimationEffectData)
                Dim newData = DirectCast(Data("NewData"), AnimationEffectData)
                If undo Then
                    transition.SetData(oldData)
                Else
                    transition.SetData(newData)
                End If
            ' The aspect value is stored as a Byte and replayed through the ribbon's quick
            ' settings.
            Case "ChangeAspect"
                Dim OldValue = CByte(Data("OldValue"))
                Dim NewValue = CByte(Data("NewValue"))
                If undo Then
                    Editor.Ribbon._Quicks.SetAspect(OldValue, Nothing)
                Else
                    Editor.Ribbon._Quicks.SetAspect(NewValue, Nothing)
                End If
            Case "ChangeStartFrame"

                ' Start-frame values stay untyped Objects and are passed through unchanged.
                Dim OldValue = Data("OldValue")
                Dim NewValue = Data("NewValue")
                If undo Then
                    Editor.Ribbon._Quicks.SetStartFrame(OldValue, Nothing)
                Else
                    Editor.Ribbon._Quicks.SetStartFrame(NewValue, Nothing)
                End If
            Case "CompleteEditCustomShape"
                Dim item = DirectCast(Data("Item"), EditShape)
                ' Snapshot layout: 0 Location, 1 Size, 2 Scale, 3 Rotation, 4 ShapeData, 5 the
                ' special-shape number. Shape data and special shape are written to fields
                ' directly, then geometry is set, and Refresh plus UpdateLayout redraw with the
                ' restored values.
                Dim NewData = DirectCast(Data("NewData"), List(Of Object))
                Dim OldData = DirectCast(Data("OldData"), List(Of Object))

                If undo Then
                    item._ShapeData = CType(OldData(4), ShapeData)
                    item._SpecialShape = CInt(OldData(5))
                    item.Location = CType(OldData(0), Point)
                    item.SetSize(CType(OldData(1), Size))
                    item.SetScale(CDbl(OldData(2)))
                    item.SetRotation(CDbl(OldData(3)))
                    item.Refresh()
                    item.UpdateLayout()

                Else
                    item._ShapeData = CType(NewData(4), ShapeData)
                    item._SpecialShape = CInt(NewData(5))
                    item.Location = CType(NewData(0), Point)
                    item.SetSize(CType(NewData(1), Size))
                    item.SetScale(CDbl(NewData(2)))
                    item.SetRotation(CDbl(NewData(3)))
                    item.Refresh()
                    item.UpdateLayout()

                End If
            Case "CompleteEditText"
                Dim item = DirectCast(Data("Item"), EditText)
                ' Same positions 0 to 3 as the custom-shape case; position 4 holds the rich-text
                ' document, and the text box is laid out before the item.
                Dim NewData = DirectCast(Data("NewData"), List(Of Object))
                Dim OldData = DirectCast(Data("OldData"), List(Of Object))

                If undo Then

                    item.Location = CType(OldData(0), Point)
                    item.SetSize(CType(OldData(1), Size))
                    item.SetScale(CDbl(OldData(2)))
                    item.SetRotation(CDbl(OldData(3)))


                    item.SetRTBData(CType(OldData(4), SPTBox.DocumentData))
                    item.RTB.UpdateLayout()
                    item.UpdateLayout()

                Else
                    item.Location = CType(NewData(0), Point)
                    item.SetSize(CType(NewData(1), Size))
                    item.SetScale(CDbl(NewData(2)))
                    item.SetRotation(CDbl(NewData(3)))


                    item.SetRTBData(CType(NewData(4), SPTBox.DocumentData))
                    item.RTB.UpdateLayout()
                    item.UpdateLayout()


                End If
            Case "TransformByMouse"

                ' OldData and NewData are parallel to Items: entry i describes item i. Path
                ' entries pair an animation effect with the ShapeData to restore on it.
                Dim items = DirectCast(Data("Items"), List(Of IChild))
                Dim OldData = DirectCast(Data("OldData"), List(Of Selection.ItemSelectionData))
                Dim NewData = DirectCast(Data("NewData"), List(Of Selection.ItemSelectionData))
                Dim oldpaths = DirectCast(Data("oldPaths"), List(Of KeyValuePair(Of VAnimationEffect, ShapeData)))
                Dim newpaths = DirectCast(Data("NewPaths"), List(Of KeyValuePair(Of VAnimationEffect, ShapeData)))
                If undo Then
                    For i = 0 To items.Count - 1
                        Dim item = DirectCast(items(i), EditItem)
                        item.Rotation = OldData(i).Rotation
                        item.Scale = OldData(i).Scale
                        item.Width = OldData(i).Size.Width
                        item.Height = OldData(i).Size.Height
                        ' Snapshots store the centre, so the top-left Location is derived by
                        ' subtracting half the size. Example: centre (100,50) and size 40x20 give
                        ' Location (80,40).
                        item.Location = OldData(i).Center - New Point(OldData(i).Size.Width / 2, OldData(i).Size.Height / 2)
                    Next
                    For i = 0 To oldpaths.Count - 1
                        oldpaths(i).Key.SetShapeData(oldpaths(i).Value, False)
                    Next
                Else
                    For i = 0 To items.Count - 1
                        Dim item = DirectCast(items(i), EditItem)
                        item.Rotation = NewData(i).Rotation
                        item.Scale = NewData(i).Scale
                        item.Width = NewData(i).Size.Width
                        item.Height = NewData(i).Size.Height
                        item.Location = NewData(i).Center - New Point(NewData(i).Size.Width / 2, NewData(i).Size.Height / 2)
                    Next
                    For i = 0 To oldpaths.Count - 1
                        newpaths(i).Key.SetShapeData(newpaths(i).Value, False)
                    Next
                End If
            Case "TimingSttingsChange"
                ' prop is a property key written through the AnimationEffectData indexer;
                ' OldValues and NewValues are parallel to the Data array. Carriers is walked
                ' separately afterwards, so its length need not match.
                Dim prop = CStr(Data("prop"))
                Dim carriers = CType(Data("Carriers"), IAnimationEffectDataCarrier())
                Dim datas = CType(Data("Data"), AnimationEffectData())
                Dim oldvalues = CType(Data("OldValues"), List(Of Object))
                Dim newValues = CType(Data("NewValues"), List(Of Object))

                If undo Then
                    For i = 0 To datas.Count - 1
                        datas(i)(prop) = oldvalues(i)
                    Next
                Else
                    For i = 0 To datas.Count - 1
                        datas(i)(prop) = newValues(i)
                    Next
                End If
                ' After values change, each carrier re-submits its own Data to SetDataChanged,
                ' then the settings view and panel numbering are refreshed.
                For i = 0 To carriers.Count - 1
                    carriers(i).SetDataChanged(carriers(i).Data, Nothing)
                Next
                Editor.AnimationSettings.Refresh()
                Editor.APane.UpdateNumbers()

            Case "ShapevSet"
                If TypeOf Data("Item") Is EditVideo Then
                    ' A video records only its size, location, pen thickness and stroke.
                    Dim video = DirectCast(Data("Item"), EditVideo)
                    ' Keys are built from the prefix: "o" plus "Size" reads "oSize" on undo, "n"
                    ' plus "Size" reads "nSize" on redo. Exit Select keeps videos out of the shape
                    ' code below.
                    Dim p = If(undo, "o", "n")
                    video.SetSize(CType(Data(p & "Size"), Size))
                    video.Location = CType(Data(p & "Location"), Point)
                    video._Pen.Thickness = CDbl(Data(p & "PenThickness"))
                    video.EditorStroke = Data(p & "Stroke")
                    video.Refresh()
                    If video.IsSelected <> SelectionState.NotSelected AndAlso Editor.PropertiesEditor.IsVisible Then Editor.PropertiesEditor.Refresh()
                    Exit Select
                End If
                ' Shapes store more than videos: caps as integers cast to CapType, cap sizes,
                ' fill, stroke and ShapeData, all under the same o/n key prefixes.
                Dim item = DirectCast(Data("Item"), EditShape)
                If undo Then
                    item.SetSize(CType(Data("oSize"), Size))
                    item.Location = CType(Data("oLocation"), Point)
                    item._Pen.Thickness = CDbl(Data("oPenThickness"))
                    item._StartCap = CType(CInt(Data("oStartCap")), CapType)
                    item._EndCap = CType(CInt(Data("oEndCap")), CapType)
                    item._StartCapSize = CDbl(Data("oStartCapSize"))
                    item._EndCapSize = CDbl(Data("oEndCapSize"))
                    item.EditorFill = Data("oFill")
                    item.EditorStroke = Data("oStroke")
                    item.ShapeData = CType(Data("oShapeData"), ShapeData)
                    item.Refresh()
                Else
                    item.SetSize(CType(Data("nSize"), Size))
                    item.Location = CType(Data("nLocation"), Point)
                    item._Pen.Thickness = CDbl(Data("nPenThickness"))
                    item._StartCap = CType(CInt(Data("nStartCap")), CapType)
                    item._EndCap = CType(CInt(Data("nEndCap")), CapType)
                    item._StartCapSize = CDbl(Data("nStartCapSize"))
                    item._EndCapSize = CDbl(Data("nEndCapSize"))
                    item.EditorFill = Data("nFill")
                    item.EditorStroke = Data("nStroke")
                    item.ShapeData = CType(Data("nShapeData"), ShapeData)
                    item.Refresh()
                End If
                ' The properties editor is refreshed only when the changed shape is selected and
                ' the editor is showing.
                If item.IsSelected <> SelectionState.NotSelected AndAlso Editor.PropertiesEditor.IsVisible Then
                    Editor.PropertiesEditor.Refresh()
                End If

            ' The background sound is stored as its name string.
            Case "ChangeBackSound"
                Dim oldName = CStr(Data("OldValue"))
                Dim newName = CStr(Data("NewValue"))
                If undo Then
                    Editor.BackSound = oldName
                Else
                    Editor.BackSound = newName
                End If
            Case "EnableAnimation"

                Dim lock = CBool(Data("NewValue"))
                Dim transTarget = DirectCast(Data("Transition"), VTransitionEffect)
                If undo Then
                    transTarget.IsEnableAnimation = Not lock
                Else
                    transTarget.IsEnableAnimation = lock
                End If
                ' Re-applying the transition's current Data after the flag changes runs SetData
                ' with the updated flag, and UpdateNumbers renumbers the animation pane.
                transTarget.SetData(transTarget.Data)
                Editor.APane.UpdateNumbers()


            Case Else
                Throw New Exception
        End Select

    End Sub


#End Region
End Class
