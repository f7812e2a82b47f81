''' <summary>
''' Holds the presentation header: an identifier, description, thumbnail, aspect, last frame, start
''' frame and, in editable files only, the editor settings. WriteData writes the export or editable
''' identifier, then encodes StartFrame with a tag byte: 0 for nothing or an unrecognised string, 1
''' for "Overview", 2 for an inline custom transition frame, and 3 for a child index, taken from the
''' editor's children for an EditItem. ReadData throws when the identifier doesn't match the
''' requested mode and returns tag 3 as an Integer, which Apply maps back to a child. FromEditor
''' builds a 160×90 thumbnail.
''' </summary>
Public Structure ZPPHeader
    Public Editor As Editor
    Public Export As Boolean
    Public Const Identifier As String = "BRANONOR EDITABLE FILE BRANONOR"
    Public Const ExportIdentifier As String = "BRANONOR Export FILE NOTZYX"
    Public Description As String

    Public Thumbnail As System.Windows.Media.Imaging.BitmapSource

    Public LastFrame As AnimationFrame
    Public EditorSettings As EditorSettings
    Public StartFrame As Object
    Public Aspect As Byte

    Public Sub New(editor As Editor)
        Me.Editor = editor
    End Sub
    Public Sub New(editor As Editor, description As String, thumbnail As System.Windows.Media.Imaging.BitmapSource,
                   lastFrame As AnimationFrame, startFrame As Object, aspect As Byte, settings As EditorSettings)
        Me.New(editor)
        Me.Description = description
        Me.Thumbnail = thumbnail
        Me.LastFrame = lastFrame
        Me.StartFrame = startFrame
        Me.EditorSettings = settings
        Me.Aspect = aspect
    End Sub

    Public Sub WriteData(s As IO.Stream)
        FileIO.WriteString(s, If(Export, ExportIdentifier, Identifier))
        FileIO.WriteString(s, Description)

        FileIO.WriteBitmap(s, Thumbnail)
        FileIO.WriteByte(s, Aspect)
        FileIO.WriteAnimationFrame(s, LastFrame)
        If StartFrame Is Nothing Then
            FileIO.WriteByte(s, 0)
        ElseIf TypeOf StartFrame Is String Then
            If DirectCast(StartFrame, String) = "Overview" Then
                FileIO.WriteByte(s, 1)
            Else
                FileIO.WriteByte(s, 0)
            End If
        ElseIf TypeOf StartFrame Is CustomTransitionFrame Then
            FileIO.WriteByte(s, 2)
            FileIO.WriteCustomTransitionFrame(s, DirectCast(StartFrame, CustomTransitionFrame))
        ElseIf TypeOf StartFrame Is EditItem Then
            FileIO.WriteByte(s, 3)
            FileIO.WriteInt32(s, Editor.Editor.Children.IndexOf(DirectCast(StartFrame, EditItem)))

        ElseIf TypeOf StartFrame Is Integer Then
            FileIO.WriteByte(s, 3)

            FileIO.WriteInt32(s, StartFrame)

        End If

        If Export = False Then
            EditorSettings.WriteData(s)
        End If
    End Sub

    Public Shared Function ReadData(s As IO.Stream, Optional Export As Boolean = False) As ZPPHeader
        Dim fileIdentifier = FileIO.ReadString(s)
        If fileIdentifier <> (If(Export, ExportIdentifier, Identifier)) Then
            Throw New Exception
        End If
        Dim hd As New ZPPHeader
        hd.Export = Export
        hd.Description = FileIO.ReadString(s)
        hd.Thumbnail = FileIO.ReadBitmap(s)
        hd.Aspect = FileIO.ReadByte(s)
        hd.LastFrame = FileIO.ReadAnimationFrame(s)
        Dim mt As Byte = FileIO.ReadByte(s)
        If mt = 0 Then
            hd.StartFrame = Nothing
        ElseIf mt = 1 Then
            hd.StartFrame = "Overview"
        ElseIf mt = 2 Then
            hd.StartFrame = FileIO.ReadCustomTransitionFrame(s)
        ElseIf mt = 3 Then
            hd.StartFrame = FileIO.ReadInt32(s)
        End If

        If Export = False Then
            hd.EditorSettings = EditorSettings.ReadData(s)
        End If

        Return hd
    End Function
    Public Shared Function FromEditor(editor As Editor) As ZPPHeader

        Dim header As New ZPPHeader(editor, editor._PresentationDescription, editor.Overview.GetOverviewImage(New Windows.Size(160, 90)),
                                    editor.GetActiveRenderFrame, editor.Ribbon._Quicks.StartFrame, editor.Ribbon._Quicks.Aspect,
                                    EditorSettings.FromEditor(editor))
        Return header
    End Function
    Public Sub Apply(editor As Editor, isNewWindow As Boolean)
        editor.PresentationDescription = Description
        editor.Editor.SetCurrentFrame(LastFrame)
        editor.PRenderer.SetCurrentFrame(LastFrame)
        If TypeOf StartFrame Is Integer Then
            editor.Ribbon._Quicks.SetStartFrame(editor.Editor.Children(StartFrame), Nothing)
        Else
            editor.Ribbon._Quicks.SetStartFrame(StartFrame, Nothing)

        End If
        editor.Ribbon._Quicks.SetAspect(Aspect, Nothing)
        EditorSettings.ApplyToEditor(EditorSettings, editor, isNewWindow)
    End Sub
    Public Sub Apply(presenter As RunRenderer)
        presenter.Aspect = Aspect

    End Sub
End Structure
