' Copies, cuts and pastes the editor's selected items through the system clipboard under a custom
' data format, together with the items they depend on, their parent links, the animation frame
' current at copy time and the animation effects aimed at them. SetDataToClipBoard writes
' everything into one MemoryStream in a fixed order, and Paste reads it back in that same order,
' so a change to either side must be mirrored in the other. Cut and Copy both call
' SetDataToClipBoard, which reports the copied items' positions in the editor's Children through a
' ByRef list; Cut then removes those items, recording each removal in the supplied
' ChangeCollection.
Imports System.IO
Imports System.Windows.Media
Imports System.Windows
Public Class EditClipBoard
    Friend _Editor As Editor
    Public Property Editor As Editor
        Get
            Return _Editor
        End Get
        Set(ByVal value As Editor)
            _Editor = value
        End Set
    End Property

    ''' <summary>
    ''' Removes every copied item, which includes the requiring friends added during copying and not
    ''' just the selection, working from the highest Children index down.
    ''' </summary>
    Public Function Cut(ByVal changes As ChangeCollection) As Boolean
        Dim itemIndices As List(Of Integer) = Nothing ' stores all EditItem Children in pEditor.Children, if selection objects are copited to clip boards 
        SetDataToClipBoard(itemIndices)
        Editor.Selection.ClearSelection()
        If itemIndices IsNot Nothing Then
            ' Ascending, so removing from the end never shifts an index still to come.
            itemIndices.Sort()
            For i As Integer = itemIndices.Count - 1 To 0 Step -1
                Editor.Editor.Remove(Editor.Editor.Children(itemIndices(i)), False, changes)
            Next
        End If

        ' itemIndices stays Nothing when nothing visible was selected, and that case returns
        ' False, as does an empty list.
        If itemIndices Is Nothing OrElse itemIndices.Count <= 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Leaves the editor untouched; returns True exactly when SetDataToClipBoard produced a
    ''' non-empty index list.
    ''' </summary>
    Public Function Copy() As Boolean
        Dim itemIndices As List(Of Integer) = Nothing ' stores all EditItem Children in pEditor.Children, if selection objects are copited to clip boards 
        SetDataToClipBoard(itemIndices)

        If itemIndices Is Nothing OrElse itemIndices.Count <= 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Writes only when the selection is non-empty and visible; otherwise itemIndices keeps the
    ''' value passed in, which both callers set to Nothing. Stream layout: tag string, frame, item
    ''' count and items, parent count and parent indices, effect count and target indices, effect
    ''' count again, then per effect its type byte, name and data.
    ''' </summary>
    Friend Sub SetDataToClipBoard(ByRef itemIndices As List(Of Integer))
        If Editor.Selection.SelectedItems.Count > 0 AndAlso Editor.Selection.IsSelectionVisible Then 'Copy to superClipBoard

            Dim AnmDat As IEnumerable(Of IAnimationPanelItem)
            Dim pStream As New MemoryStream
            Dim copyFrinds As New List(Of IChild)
            copyFrinds.AddRange(Editor.Selection.SelectedItems) ' add all selection object to list
            ' getF is a fixed copy of the selection, so friends appended to copyFrinds inside the
            ' loop are not scanned for friends of their own; only one level is gathered.
            Dim getF As New List(Of IChild)
            getF.AddRange(copyFrinds) 'get all ref objects for each ref objects of selection object if it is not all ready in copyFriends
            Dim rFriends As List(Of IChild)
            For i As Integer = 0 To getF.Count - 1
                rFriends = CType(getF(i), EditItem).GetRequiringFriends ' get all objects that need frnd to diplay Selection object
                If rFriends IsNot Nothing Then
                    For j = 0 To rFriends.Count - 1
                        ' The Contains check keeps each item in the list once, so it is serialized
                        ' once and IndexOf gives it a single position.
                        If Not copyFrinds.Contains(rFriends(j)) Then copyFrinds.Add(rFriends(j))
                    Next j
                End If
            Next

            FileIO.WriteString(pStream, "SP_MULTIOBJECT_INTERNAL")

            FileIO.WriteAnimationFrame(pStream, Editor.Editor.GetcurrentFrame)

            FileIO.WriteInt32(pStream, copyFrinds.Count)
            For i As Integer = 0 To copyFrinds.Count - 1
                CType(copyFrinds(i), EditItem).WriteEditData(pStream)
            Next
            Dim ParentIndexes As New List(Of Integer)

            For i As Integer = 0 To copyFrinds.Count - 1
                ' A parent outside the copied set yields -1, which Paste skips. Example: copying A
                ' and B where B's parent is A and A's parent was not copied gives [-1, 0].
                ParentIndexes.Add(copyFrinds.IndexOf(CType(copyFrinds(i), EditItem).ParentFriend))
            Next

            FileIO.WriteInt32(pStream, ParentIndexes.Count)
            For I = 0 To ParentIndexes.Count - 1
                FileIO.WriteInt32(pStream, ParentIndexes(I))
            Next
            ' Each effect's Target is stored as a position in copyFrinds rather than as a
            ' reference, so Paste can rebind it to the newly created item.
            AnmDat = Editor.APane.GetEffectsRelativeTo(copyFrinds) 'get associated animations
            'write animation and relative IDs of EditItem
            FileIO.WriteInt32(pStream, AnmDat.Count)
            For I = 0 To AnmDat.Count - 1
                FileIO.WriteInt32(pStream, copyFrinds.IndexOf(AnmDat(I).Target))
            Next
            FileIO.WriteInt32(pStream, AnmDat.Count)
            For i = 0 To AnmDat.Count - 1
                'write effect type 
                FileIO.WriteByte(pStream, CByte(AnmDat(i).Data.Getter.Type))
                ' write effect name
                FileIO.WriteString(pStream, AnmDat(i).Data.Getter.Name)
                'write effect data
                AnmDat(i).Data.Getter.SaveData(pStream, AnmDat(i).Data)

            Next
            pStream.Flush()
            Clipboard.SetData("SP_MULTIOBJECT_INTERNAL", pStream)

            itemIndices = New List(Of Integer)
            For i As Integer = 0 To copyFrinds.Count - 1
                ' Records positions in the editor's Children, which Cut uses to remove the items.
                itemIndices.Add(Editor.Editor.Children.IndexOf(copyFrinds(i)))
            Next

        End If

    End Sub
    ''' <summary>
    ''' Gives Nothing without changing anything when the clipboard lacks the format or the stream
    ''' does not start with the expected tag.
    ''' </summary>
    Public Function Paste(ByVal changes As ChangeCollection)
        If Not Clipboard.ContainsData("SP_MULTIOBJECT_INTERNAL") Then Return Nothing

        Dim pStream As MemoryStream = CType(Clipboard.GetData("SP_MULTIOBJECT_INTERNAL"), MemoryStream)
        If FileIO.ReadString(pStream) <> "SP_MULTIOBJECT_INTERNAL" Then
            Beep()
            Return Nothing
        End If

        Dim original As AnimationFrame
        Dim newAnmDat() As IAnimationPanelItem
        Dim current As AnimationFrame
        Dim numFrinds As Double
        Dim type As EffectType
        Dim index As Integer
        Dim parentIndexes() As Integer
        Dim name As String
        Dim insertedFriends As List(Of IChild)
        original = FileIO.ReadAnimationFrame(pStream)
        current = Editor.Editor.GetcurrentFrame


        Editor.Selection.ClearSelection()
        Editor.APane.ClearSelection()

        numFrinds = FileIO.ReadInt32(pStream)
        insertedFriends = New List(Of IChild)
        ' Each item is built from the stream, added to the editor before its edit data is read,
        ' then renamed through BeginInsert.GetName starting from the stored name.
        For i As Integer = 0 To numFrinds - 1
            insertedFriends.Add(RR.GetEditItemFromByteData(pStream))
            Editor.Editor.Add(insertedFriends(i), changes)
            insertedFriends(i).ReadEditData(pStream)
            CType(insertedFriends(i), EditItem).Name = Editor.BeginInsert.GetName(CType(insertedFriends(i), EditItem).Name, False)
            CType(insertedFriends(i), EditItem).UpdateLayout()
        Next
        numFrinds = FileIO.ReadInt32(pStream)
        ReDim parentIndexes(numFrinds - 1)
        For I = 0 To numFrinds - 1
            parentIndexes(I) = FileIO.ReadInt32(pStream)
        Next
        ' Parent links are restored only after all items exist, because a parent index may refer
        ' to an item read later.
        For i = 0 To parentIndexes.Count - 1
            If parentIndexes(i) > -1 Then
                Editor.Editor.AddFriendToParent(insertedFriends(i), insertedFriends(parentIndexes(i)), changes)

            End If
        Next
        ' Moves each item from the stored frame's view into the current one: rotation shifts by
        ' the frame difference, scale by the frame ratio. Example: stored scale 2, current scale
        ' 1, no rotation or translation: item scale doubles and a center at (10,0) maps to (20,0).
        For i = 0 To insertedFriends.Count - 1
            With CType(insertedFriends(i), EditItem)
                .UpdateLayout()
                .Rotation += original.Rotation - current.Rotation
                .Scale *= original.Scale / current.Scale
                Dim c As Point = .GetCenter

                ' Applies the stored frame's scale, rotation and translation, then undoes the
                ' current frame's translation, rotation and scale in reverse order.
                Dim M As New TransformGroup
                M.Children.Add(New ScaleTransform(original.Scale, original.Scale))
                M.Children.Add(New RotateTransform(original.Rotation))
                M.Children.Add(New TranslateTransform(original.TransX, original.TransY))
                M.Children.Add(New TranslateTransform(-current.TransX, -current.TransY))
                M.Children.Add(New RotateTransform(-current.Rotation))
                M.Children.Add(New ScaleTransform(1 / current.Scale, 1 / current.Scale))


                c = M.Transform(c)

                ' Places the item so its center lands on the transformed point.
                .Location = c - .GetRelativeCenter
                CType(insertedFriends(i), EditItem).UpdateLayout()
            End With
        Next
        numFrinds = FileIO.ReadInt32(pStream)
        Dim receivers(numFrinds - 1) As Object
        ' receivers(I) is the target for the I-th effect read below; a -1 index shows a message
        ' box and leaves that slot Nothing.
        For I = 0 To numFrinds - 1
            index = FileIO.ReadInt32(pStream)
            If index > -1 Then
                receivers(I) = insertedFriends(index)
            Else
                MsgBox("error")
            End If
        Next
        numFrinds = FileIO.ReadInt32(pStream)
        ReDim newAnmDat(numFrinds - 1)
        Dim animdat As AnimationEffectData
        Dim animEffectGetter As AnimationEffectGetter
        ' The type byte selects which EffectsManager collection is looked up by name; Motion uses
        ' the single MotionEffect and ignores the name, and Transition alone gets a
        ' VTransitionEffect.
        For I = 0 To numFrinds - 1
            type = FileIO.ReadByte(pStream)
            name = FileIO.ReadString(pStream)
            Select Case type
                Case EffectType.Enterance
                    animEffectGetter = Editor.EffectsManager.EnteranceEffects(name)
                    newAnmDat(I) = New VAnimationEffect
                Case EffectType.Leave
                    animEffectGetter = Editor.EffectsManager.LeaveEffects(name)
                    newAnmDat(I) = New VAnimationEffect
                Case EffectType.Emphasis
                    animEffectGetter = Editor.EffectsManager.EmphasisEffects(name)
                    newAnmDat(I) = New VAnimationEffect
                Case EffectType.Transition
                    animEffectGetter = Editor.EffectsManager.TransitionEffects(name)
                    newAnmDat(I) = New VTransitionEffect
                Case EffectType.Motion
                    animEffectGetter = Editor.EffectsManager.MotionEffect
                    newAnmDat(I) = New VAnimationEffect
                Case Else : animEffectGetter = Nothing
            End Select
            animdat = animEffectGetter.LoadData(pStream)
            newAnmDat(I).SetData(animdat)
            newAnmDat(I).SetTarget(receivers(I), Editor)
        Next

        ' The pasted items become the new selection, then the effects are added to the animation
        ' pane in their saved order.
        Editor.Selection.Add(insertedFriends.ToArray)
        For I = 0 To newAnmDat.Count - 1
            Editor.APane.Add(newAnmDat(I), changes)
        Next


    End Function
End Class
