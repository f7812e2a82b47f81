' Serializes an editor's presentation to a stream and loads it back either into an editor for
' editing or into a RunRenderer for playback. The layout is: header, background flag plus optional
' background data, background sound path, child count and each child's data, parent-friend
' indices, effect targets, effects, and finally the string "End". SaveTo defines this order, and
' LoadTo and LoadEditDataToPresenter read it identically. Both loaders return False on count or
' index mismatches. Children and effect targets refer to each other by position in the editor's
' children list, so children are read first and indices are resolved afterwards.
Imports System.Windows.Media

''' <summary>
''' MustInherit with a private constructor means no instance can exist. Only the Shared members are
''' used.
''' </summary>
Public MustInherit Class FileZPP


    Private Sub New()

    End Sub

    ''' <summary>
    ''' This reads only the header, in editable mode, and leaves the stream positioned just after
    ''' it.
    ''' </summary>
    Public Shared Function LoadHeader(s As System.IO.Stream) As ZPPHeader
        Dim hdr = ZPPHeader.ReadData(s)
        Return hdr
    End Function

    ''' <summary>
    ''' Returns True once everything is written. Exceptions from the writers propagate to the
    ''' caller.
    ''' </summary>
    Public Shared Function SaveTo(s As IO.Stream, header As ZPPHeader, editor As Editor) As Boolean
        'First write the header
        header.WriteData(s)

        'write background info
        If editor._CurrentBackground Is Nothing Then
            FileIO.WriteBool(s, False)
        Else
            FileIO.WriteBool(s, True)
            Dim br = editor._CurrentBackground.GetData()
            br.WriteBackgroundData(s)
        End If
        'Write the sound
        Dim mcount As Integer = 0
        Dim msound As String = editor.BackSound
        ' When exporting, an existing sound file is referenced by a relative name such as
        ' "media\0.mp3" instead of its full path. If the path check or extension lookup throws,
        ' the original path is kept.
        If header.Export = True Then
            Try
                If IO.File.Exists(msound) Then
                    msound = "media\" & mcount & IO.Path.GetExtension(msound)
                End If
            Catch ex As Exception
            End Try
        End If
        ' mcount is incremented whether or not a sound exists, so exported videos are numbered
        ' from 1 upward.
        mcount += 1
        FileIO.WriteString(s, msound)
        
        'Then write all children(objects,images)
        Dim count As Double = editor.Editor.Children.Count
        FileIO.WriteInt32(s, count)
        For i As Integer = 0 To count - 1
            ' When exporting, each video writes its data with the next media index and each shape
            ' writes in export form. Every other child, and every child when not exporting, uses
            ' WriteEditData.
            If header.Export AndAlso (TypeOf editor.Editor.Children(i) Is EditVideo) Then
                DirectCast(editor.Editor.Children(i), EditVideo).GetEditByteData(s, True, mcount)
                mcount += 1

            ElseIf header.Export AndAlso (TypeOf editor.Editor.Children(i) Is EditShape) Then
                DirectCast(editor.Editor.Children(i), EditShape).GetEditByteData(s, True)

            Else
                DirectCast(editor.Editor.Children(i), IChild).WriteEditData(s)
            End If
        Next
        ' Each entry is the position of that child's ParentFriend in the children list. A value of
        ' -1 means no parent, and the loaders skip it.
        Dim parents As New List(Of Integer)
        For i As Integer = 0 To count - 1
            parents.Add(editor.Editor.Children.IndexOf(DirectCast(editor.Editor.Children(i), EditItem).ParentFriend))
        Next
        'Write the indices of the parent friends in the list children
        count = parents.Count
        FileIO.WriteInt32(s, count)
        For i As Integer = 0 To count - 1
            FileIO.WriteInt32(s, parents(i))
        Next

        'Then Write animation effects

        Dim mtargetObjects As New List(Of Object)
        Dim mEffectComponents As New List(Of IAnimationPanelItem)
        'First get the originals
        count = editor.APane.Panel.Children.Count
        For i As Integer = 0 To count - 1
            mEffectComponents.Add(DirectCast(editor.APane.Panel.Children(i), IAnimationPanelItem))
            mtargetObjects.Add(DirectCast(editor.APane.Panel.Children(i), IAnimationPanelItem).Target)
        Next
        count = mtargetObjects.Count
        FileIO.WriteInt32(s, count)
        For i As Integer = 0 To count - 1
            ' Tag 0 is followed by an inline custom transition frame, and tag 1 by the target's
            ' index among the children.
            If TypeOf mtargetObjects(i) Is CustomTransitionFrame Then
                FileIO.WriteByte(s, 0)
                FileIO.WriteCustomTransitionFrame(s, DirectCast(mtargetObjects(i), CustomTransitionFrame))

            ElseIf TypeOf mtargetObjects(i) Is EditItem Then
                FileIO.WriteByte(s, 1)
                FileIO.WriteInt32(s, editor.Editor.Children.IndexOf(mtargetObjects(i)))
            End If
        Next

        count = mEffectComponents.Count
        FileIO.WriteInt32(s, count)
        For i As Integer = 0 To count - 1
            ' Each effect is written as a type byte, the getter name, and then getter-specific
            ' data. The loader looks up the getter by type and name to parse that data.
            FileIO.WriteByte(s, mEffectComponents(i).Data.Getter.Type)
            FileIO.WriteString(s, mEffectComponents(i).Data.Getter.Name)

            mEffectComponents(i).Data.Getter.SaveData(s, mEffectComponents(i).Data)

        Next


        ' Both loaders check this closing marker to confirm the whole stream was consumed in step.
        FileIO.WriteString(s, "End")
        Return True
    End Function

    ''' <summary>
    ''' Unlike SaveTo, this loader returns False on malformed structure. Items read before a failure
    ''' stay in the editor.
    ''' </summary>
    Public Shared Function LoadTo(s As IO.Stream, editor As Editor, Optional exported As Boolean = False) As Boolean
        Dim header As ZPPHeader
        ' ZPPHeader.ReadData throws when the identifier doesn't match, which shows the message and
        ' returns False. Apply passes False, so window placement is not changed.
        Try
            header = ZPPHeader.ReadData(s)

            header.Apply(editor, False)
        Catch ex As Exception
            MsgBox("Oops,Unable to read file header.")
            Return False
        End Try
        ' The header was read in editable mode. Export is set only afterwards, on the in-memory
        ' header.
        header.Export = exported
        'Load background
        Dim mHasBackground = FileIO.ReadBool(s)
        If mHasBackground Then
            Dim bg = BackgroundData.ReadBackgroundData(s)
            editor.CurrentBackground = New EditBackground
            editor.CurrentBackground.SetData(bg)
        End If

        'Load background sound
        Dim msound = FileIO.ReadString(s)
        editor.BackSound = msound
        Dim count = FileIO.ReadInt32(s)
        Dim mchildren As New List(Of IChild)
        For i As Integer = 0 To count - 1
            'Then load that item
            Dim m As IChild = RR.GetEditItemFromByteData(s)
            mchildren.Add(m)
            ' Each item is added to the editor before its own data is read from the stream, and
            ' its layout is updated after that.
            editor.Editor.Add(mchildren(i), Nothing)

            mchildren(i).ReadEditData(s)
            DirectCast(m, EditItem).UpdateLayout()
        Next

        'Read the parent friends
        count = FileIO.ReadInt32(s)
        ' There must be exactly one parent index per child. Indices at or past the child count are
        ' rejected. Any negative value counts as no parent, because only values above -1 are
        ' linked.
        If count <> mchildren.Count Then
            Return False
        End If
        Dim ParentFriends(count - 1) As Integer
        For i As Integer = 0 To count - 1
            ParentFriends(i) = FileIO.ReadInt32(s)
            If ParentFriends(i) >= mchildren.Count Then
                Return False
            End If
        Next
        For i As Integer = 0 To ParentFriends.Count - 1
            If ParentFriends(i) > -1 Then
                editor.Editor.AddFriendToParent(mchildren(i), mchildren(ParentFriends(i)), Nothing)
            End If
        Next

        'Now read the animation effects
        count = FileIO.ReadInt32(s)
        ' Rejecting negative counts, or counts larger than the remaining bytes, prevents
        ' allocating a huge array from a corrupt value.
        If Not IsCountWithinStream(s, count) Then
            Return False
        End If
        Dim t(count - 1) As Object
        For i As Integer = 0 To count - 1
            Dim typ = FileIO.ReadByte(s)
            If typ = 0 Then
                t(i) = FileIO.ReadCustomTransitionFrame(s)
            ElseIf typ = 1 Then
                'Read the index of the target in the children
                Dim targetIndex = FileIO.ReadInt32(s)
                If targetIndex < 0 OrElse targetIndex >= mchildren.Count Then
                    Return False
                End If
                t(i) = mchildren(targetIndex)
            Else
                Return False
            End If


        Next

        Dim effects As IAnimationPanelItem()
        count = FileIO.ReadInt32(s)
        ' The effect count must equal the target count, because effect i is bound to t(i).
        If count <> t.Length OrElse Not IsCountWithinStream(s, count) Then
            Return False
        End If
        ReDim effects(count - 1)
        For i As Integer = 0 To count - 1
            Dim typ As EffectType = FileIO.ReadByte(s)
            Dim fname As String = FileIO.ReadString(s)
            Dim g As AnimationEffectGetter
            ' Transitions get a VTransitionEffect and every other type gets a VAnimationEffect.
            ' Motion uses the manager's single motion getter instead of a name lookup.
            Select Case typ
                Case EffectType.Enterance
                    g = editor.EffectsManager.EnteranceEffects(fname)
                    effects(i) = New VAnimationEffect
                Case EffectType.Leave
                    g = editor.EffectsManager.LeaveEffects(fname)
                    effects(i) = New VAnimationEffect
                Case EffectType.Emphasis
                    g = editor.EffectsManager.EmphasisEffects(fname)
                    effects(i) = New VAnimationEffect
                Case EffectType.Transition
                    g = editor.EffectsManager.TransitionEffects(fname)
                    effects(i) = New VTransitionEffect
                Case EffectType.Motion
                    g = editor.EffectsManager.MotionEffect
                    effects(i) = New VAnimationEffect
                Case Else
                    g = Nothing
            End Select
            'Load the animation data
            Dim data = g.LoadData(s)
            effects(i).SetData(data)

            effects(i).SetTarget(t(i), editor)

        Next
        ' Effects are added to the panel only after all of them are built, in file order, so the
        ' panel order matches the saved order.
        For i As Integer = 0 To effects.Count - 1
            editor.APane.Add(effects(i), CType(Nothing, ChangeCollection))
        Next
        ' The header's last frame is set again now that the children and effects exist.
        editor.Editor.SetCurrentFrame(header.LastFrame)

        Dim mend = FileIO.ReadString(s)
        If mend <> "End" Then
            MsgBox("Error Loading File")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Declared without a return type, so the True or False result is returned as Object. The
    ''' parsed effect data and their targets are handed back through animData and targetobjs.
    ''' </summary>
    Public Shared Function LoadEditDataToPresenter(s As IO.Stream, presenter As RunRenderer,
            fileName As String, export As Boolean, ByRef animData As List(Of AnimationEffectData),
            ByRef targetobjs As List(Of Object))

        ' Passing export selects which identifier is expected. Export files carry no editor
        ' settings, and a header failure throws instead of returning False.
        Dim header = ZPPHeader.ReadData(s, export)
        header.Apply(presenter)
        Dim mHasBackground = FileIO.ReadBool(s)

        If mHasBackground Then
            MainWindowManager.LoadRunnerBackground(s, presenter)
        Else
            presenter.CurrentBackground = Nothing
        End If
        Dim mBackSound = FileIO.ReadString(s)
        ' Exported files store the sound relative to the file's folder. For example, "media\0.mp3"
        ' next to a file in folder D becomes D\media\0.mp3.
        If export Then
            mBackSound = IO.Path.Combine(IO.Path.GetDirectoryName(fileName), mBackSound)
        End If
        ' Both forms are handed to the presenter.
        presenter.BackSound = mBackSound
        Dim count = FileIO.ReadInt32(s)
        Dim runObjects As New List(Of RunItem)
        Dim mruDatas As New List(Of EditToRunData)
        For i As Integer = 0 To count - 1
            ' Each run item is created and added to the presenter first. Its data is then parsed
            ' by its concrete type, and an unrecognised type throws.
            runObjects.Add(RunRenderer.GetRunItemFromEditByteData(s))
            Dim mm As RunItem = runObjects(i)
            presenter.Add(runObjects(i))
            'Then load that item
            If TypeOf mm Is RunRect Then
                mruDatas.Add(ByteToRunData.GetRectRunData(s))
            ElseIf TypeOf mm Is RunShape Then
                mruDatas.Add(ByteToRunData.GetShapeRunData(s))
            ElseIf TypeOf mm Is RunLine Then
                mruDatas.Add(ByteToRunData.GetLineRunData(s))
            ElseIf TypeOf mm Is RunVideo Then
                mruDatas.Add(ByteToRunData.GetVideoRunData(s, fileName, export))
            ElseIf TypeOf mm Is RunInvisible Then
                mruDatas.Add(ByteToRunData.GetInvisibleRunData(s))
            ElseIf TypeOf mm Is RunText Then
                mruDatas.Add(ByteToRunData.GetTextRunData(s))
            Else
                Throw New Exception()
            End If

            ' Caching keeps a bitmap of the item, which is reused while its scale stays between
            ' 0.33 and 3 times the cached size.
            RenderOptions.SetCacheInvalidationThresholdMaximum(mm, 3)
            RenderOptions.SetCacheInvalidationThresholdMinimum(mm, 0.33)
            RenderOptions.SetCachingHint(mm, CachingHint.Cache)
        Next
        'Read the parent friends
        count = FileIO.ReadInt32(s)
        If count <> runObjects.Count Then
            Return False
        End If
        Dim ParentFriends(count - 1) As Integer
        For i As Integer = 0 To count - 1
            ParentFriends(i) = FileIO.ReadInt32(s)
            If ParentFriends(i) >= runObjects.Count Then
                Return False
            End If
        Next

        ' Parents and friends are attached to the data objects before SetData, so each item
        ' receives its links together with the rest of its data.
        AssociateParents(runObjects, mruDatas, ParentFriends)
        For i As Integer = 0 To runObjects.Count - 1
            runObjects(i).SetData(mruDatas(i))
            runObjects(i).UpdateLayout()
        Next

        'Now read the animation effects
        count = FileIO.ReadInt32(s)
        If Not IsCountWithinStream(s, count) Then
            Return False
        End If
        Dim t(count - 1) As Object
        For i As Integer = 0 To count - 1
            Dim typ = FileIO.ReadByte(s)
            If typ = 0 Then
                t(i) = FileIO.ReadCustomTransitionFrame(s)
            ElseIf typ = 1 Then
                'Read the index of the target in the children
                Dim targetIndex = FileIO.ReadInt32(s)
                If targetIndex < 0 OrElse targetIndex >= runObjects.Count Then
                    Return False
                End If
                t(i) = runObjects(targetIndex)
            Else
                Return False
            End If
        Next

        Dim effects As AnimationEffectData()
        ' Effect getters come from the open editor's manager when one exists, otherwise from
        ' EffectsManager.Current.
        Dim effdata = If(MainWindowManager.Current.Editor IsNot Nothing, MainWindowManager.Current.Editor.EffectsManager, EffectsManager.Current)
        count = FileIO.ReadInt32(s)
        If Not IsCountWithinStream(s, count) Then
            Return False
        End If
        ReDim effects(count - 1)
        For i As Integer = 0 To count - 1
            Dim typ As EffectType = FileIO.ReadByte(s)
            Dim fname As String = FileIO.ReadString(s)
            Dim g As AnimationEffectGetter
            Select Case typ
                Case EffectType.Enterance
                    g = effdata.EnteranceEffects(fname)

                Case EffectType.Leave
                    g = effdata.LeaveEffects(fname)
                Case EffectType.Emphasis
                    g = effdata.EmphasisEffects(fname)

                Case EffectType.Transition
                    g = effdata.TransitionEffects(fname)

                Case EffectType.Motion
                    g = effdata.MotionEffect
                Case Else
                    g = Nothing
            End Select
            'Load the animation data
            effects(i) = g.LoadData(s)
        Next
        Dim trans As New List(Of Object)
        For i As Integer = 0 To t.Count - 1
            If TypeOf t(i) Is Integer Then
                trans.Add(runObjects(DirectCast(t(i), Integer)))
            Else
                trans.Add(t(i))
            End If
        Next
        ' Effect data and targets are returned to the caller rather than attached here.
        animData = effects.ToList
        targetobjs = trans
        presenter.UpdateLayout()
        ' The saved start frame is resolved by the presenter, and playback begins at the matching
        ' frame.
        presenter._LastStartFrame = presenter.GetCustomStartFrame(header.StartFrame)
        presenter.SetCurrentFrame(presenter.GetCustomFrame(presenter._LastStartFrame))

        Dim mend = FileIO.ReadString(s)
        If mend <> "End" Then
            MsgBox("Error Loading File")
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Each item's parent comes from its own index, and its friends are every item whose parent
    ''' index equals its position. For example, indices [-1, 0, 0] give item 0 friends 1 and 2, and
    ''' items 1 and 2 get item 0 as parent.
    ''' </summary>
    Friend Shared Sub AssociateParents(items As List(Of RunItem), datas As List(Of EditToRunData), ParentIndices() As Integer)
        Dim mtemp As New List(Of RunItem)
        For i As Integer = 0 To items.Count - 1
            mtemp.Clear()
            If ParentIndices(i) > -1 Then
                datas(i).ParentFriend = items(ParentIndices(i))
            End If
            For j As Integer = 0 To ParentIndices.Count - 1
                If ParentIndices(j) = i Then
                    mtemp.Add(items(j))
                End If
            Next
            datas(i).Friends = mtemp.ToArray
        Next
    End Sub

    ''' <summary>
    ''' Every element takes at least one byte, so on a seekable stream the count must not exceed the
    ''' remaining bytes. With length 100 and position 90, a count of 20 fails. Non-seekable streams
    ''' accept any non-negative count.
    ''' </summary>
    Private Shared Function IsCountWithinStream(s As IO.Stream, count As Integer) As Boolean
        If count < 0 Then Return False
        If s.CanSeek Then Return count <= s.Length - s.Position
        Return True
    End Function


End Class
