' A WPF shape-picker panel that passes the user's choice to its owning Editor. Each click handler
' first hides the editor's drop-down and then starts an insert through Editor.BeginInsert. It
' passes either preset shape data from ShapeManager or ShapeEitherFrame, or calls a dedicated
' starter for lines, text, invisible elements or custom shapes. Image insertion is handled here:
' bitmaps are picked from disk, wrapped as rectangle EditShapes filled with an image brush,
' centred on the current frame and recorded as one undo step. Three option toggles are cleared
' each time the panel is shown, and the transition toggle controls whether the animation toggle is
' visible.
Imports System.Windows
Imports System.Windows.Media
Imports WPFControls

Public Class ShapesSelector
    ''' <summary>
    ''' The owning editor; every handler reaches the canvas (Editor.Editor), ribbon, drop-down,
    ''' insert starter and undo manager through this field.
    ''' </summary>
    Friend Editor As Editor
    ''' <summary>
    ''' The owning editor is stored before InitializeComponent runs, so it is already set while the
    ''' XAML loads.
    ''' </summary>
    Sub New(ByVal parentEditor As Editor)
        ' This call is required by the designer.
        Me.Editor = parentEditor
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Closes the picker before insert mode begins; every click handler below uses the same
    ''' two-step pattern with a different shape source.
    ''' </summary>
    Private Sub B1_Click(sender As System.Object, e As System.EventArgs) Handles B1.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetRect)
    End Sub

    Private Sub B2_Click(sender As System.Object, e As System.EventArgs) Handles B2.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetRectSnipSingleCorner)
    End Sub

    Private Sub B3_Click(sender As System.Object, e As System.EventArgs) Handles B3.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetTrapizoid)
    End Sub

    Private Sub B4_Click(sender As System.Object, e As System.EventArgs) Handles B4.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetFlowChartData)
    End Sub

    Private Sub B5_Click(sender As System.Object, e As System.EventArgs) Handles B5.Click
        Editor.DropDown.Hide()
        ' This handler, B6 and A1 to A5 pass values from ShapeEitherFrame instead of ShapeManager
        ' getters.
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeEitherFrame.frame)
    End Sub

    Private Sub B6_Click(sender As System.Object, e As System.EventArgs) Handles B6.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeEitherFrame.frameonscreen)
    End Sub

    Private Sub B7_Click(sender As System.Object, e As System.EventArgs) Handles B7.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetDocument)
    End Sub

    Private Sub B8_Click(sender As System.Object, e As System.EventArgs) Handles B8.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetSkewRect)
    End Sub

    Private Sub C1_Click(sender As System.Object, e As System.EventArgs) Handles C1.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetDiamond)
    End Sub

    Private Sub C2_Click(sender As System.Object, e As System.EventArgs) Handles C2.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetTriangle)
    End Sub

    Private Sub C3_Click(sender As System.Object, e As System.EventArgs) Handles C3.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetEllipse)
    End Sub

    Private Sub C4_Click(sender As System.Object, e As System.EventArgs) Handles C4.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetHalfCircle)
    End Sub

    Private Sub C5_Click(sender As System.Object, e As System.EventArgs) Handles C5.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetHeart)
    End Sub

    Private Sub C6_Click(sender As System.Object, e As System.EventArgs) Handles C6.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetPie)
    End Sub

    Private Sub C7_Click(sender As System.Object, e As System.EventArgs) Handles C7.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetMoon)
    End Sub

    Private Sub C8_Click(sender As System.Object, e As System.EventArgs) Handles C8.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetWaterDrop)
    End Sub

    Private Sub C9_Click(sender As System.Object, e As System.EventArgs) Handles C9.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetPower)
    End Sub

    Private Sub A1_Click(sender As System.Object, e As System.EventArgs) Handles A1.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeEitherFrame.sentence)
    End Sub

    Private Sub A2_Click(sender As System.Object, e As System.EventArgs) Handles A2.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeEitherFrame.sentenceonscreen)
    End Sub

    Private Sub A3_Click(sender As System.Object, e As System.EventArgs) Handles A3.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeEitherFrame.title)
    End Sub

    Private Sub A4_Click(sender As System.Object, e As System.EventArgs) Handles A4.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeEitherFrame.titleonscreen)
    End Sub

    Private Sub A5_Click(sender As System.Object, e As System.EventArgs) Handles A5.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeEitherFrame.subtitle)
    End Sub

    Private Sub A6_Click(sender As System.Object, e As System.EventArgs) Handles A6.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetChevron)
    End Sub

    Private Sub A7_Click(sender As System.Object, e As System.EventArgs) Handles A7.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetPentagon)
    End Sub

    ''' <summary>
    ''' L1 to L4 call dedicated BeginInsert starters that take no shape data.
    ''' </summary>
    Private Sub L1_Click(sender As System.Object, e As System.EventArgs) Handles L1.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.Line()
    End Sub

    Private Sub L2_Click(sender As System.Object, e As System.EventArgs) Handles L2.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.ArrowLine()
    End Sub

    Private Sub L3_Click(sender As System.Object, e As System.EventArgs) Handles L3.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.DoubleArrowLine()
    End Sub

    Private Sub L4_Click(sender As System.Object, e As System.EventArgs) Handles L4.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.CustomShape()
    End Sub

    Private Sub L5_Click(sender As System.Object, e As System.EventArgs) Handles L5.Click
        Editor.DropDown.Hide()
        ' Passes the same ellipse data as C3, but to PresetShapeStroke rather than PresetShape.
        Editor.BeginInsert.PresetShapeStroke(SmartPresenterSimple.ShapeManager.GetEllipse)
    End Sub

    Private Sub D1_Click(sender As System.Object, e As System.EventArgs) Handles D1.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetRectCallout)
    End Sub

    Private Sub D2_Click(sender As System.Object, e As System.EventArgs) Handles D2.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.PresetShape(SmartPresenterSimple.ShapeManager.GetCloud)
    End Sub

    ''' <summary>
    ''' Whenever the panel becomes visible, each of the three toggles that is still Checked is reset
    ''' to None, so choices from a previous opening don't carry over; toggles in any other state are
    ''' left as they are.
    ''' </summary>
    Private Sub ShapesSelector_IsVisibleChanged(sender As System.Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If e.NewValue = True Then
            If BInsertAsContainer.Checked = CheckValue.Checked Then
                BInsertAsContainer.Checked = CheckValue.None
            End If
            If BInsertTransition.Checked = CheckValue.Checked Then
                BInsertTransition.Checked = CheckValue.None
            End If
            If BEnableAnimation.Checked = CheckValue.Checked Then
                BEnableAnimation.Checked = CheckValue.None
            End If
        End If
    End Sub

    Private Sub InvisibleButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles InvisibleButton.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.InvisibleElement()
    End Sub

    Private Sub VideoButton_Click(sender As System.Object, e As System.EventArgs) Handles VideoButton.Click
        Editor.DropDown.Hide()
        BeginInsertVideo()
    End Sub

    ''' <summary>
    ''' VideoOpen is built with the editor and shown in its add mode; the insert itself happens
    ''' there.
    ''' </summary>
    Sub BeginInsertVideo()
        Dim open As New VideoOpen(Editor)
        open.ShowAdd()
    End Sub
    Private Sub TextButton_Click(sender As System.Object, e As System.EventArgs) Handles TextButton.Click
        Editor.DropDown.Hide()
        Editor.BeginInsert.Text()
    End Sub

    Private Sub ImageButton_Click(sender As System.Object, e As System.EventArgs) Handles ImageButton.Click
        Editor.DropDown.Hide()
        BeginInsertImage()
    End Sub
    ''' <summary>
    ''' Loads the chosen images and adds one rectangle per bitmap. A single image gets a shape half
    ''' the editor's size; several images are laid out in a square grid. If the dialog is cancelled
    ''' or fails, the method returns at once. If every file fails to load, the list is empty, the
    ''' grid loop runs zero times and no undo entry is made.
    ''' </summary>
    Sub BeginInsertImage()
        Dim b = SelectbitmapsFromfile()
        If b Is Nothing Then
            Return
        End If
        ' All Adds and reparenting go into this one collection, so the whole import is undone as a
        ' single step.
        Dim UndoCol As New ChangeCollection
        If b.Count = 1 Then
            Dim d1 As New ImageBrushData(b(0), Nothing, 100, Colors.White, 255, 127, 255)
            Dim e As New EditShape
            e.EditorFill = d1
            Dim dic As New Dictionary(Of String, Object)
            dic.Add("SpecialShape", 0)
            dic.Add("ShapeData", SmartPresenterSimple.ShapeManager.GetRect)
            ' The size is half the editor's actual size; for example, a 1200x800 editor gives a
            ' 600x400 image shape.
            Dim shapeSize As Size = New Size(Editor.Editor.ActualWidth / 2, Editor.Editor.ActualHeight / 2)
            dic.Add("Size", shapeSize)
            e.SetData(dic)
            e.Name = Editor.BeginInsert.GetName("Image")
            ' The shape gets the inverse of the view's current zoom and rotation.
            e.Scale = 1 / Editor.Editor.Scale
            e.Rotation = -Editor.Editor.Rotate
            ' Location is the top-left corner, so subtracting half the size centres the shape on
            ' the frame: a 600x400 shape is moved by (-300,-200).
            e.Location = Editor.Editor.getFrameCenter(Editor.Editor.GetcurrentFrame) + New Point(-shapeSize.Width / 2, -shapeSize.Height / 2)
            ' The shape is locked only when the container toggle is None; any other toggle state
            ' leaves it unlocked.
            e.Locked = Editor.Ribbon._ShapesSelector.BInsertAsContainer.Checked = CheckValue.None
            Editor.Editor.Add(e, UndoCol)
            ' Layout is brought up to date after adding, before GetAvailableFriendAt looks for a
            ' parent visual for the new shape.
            e.UpdateLayout()
            Dim f As Visual = Editor.Editor.GetAvailableFriendAt(e, True)
            ' The shape is reparented only when it may change parent and the visual found is a
            ' valid parent; the change goes into the same undo collection.
            If Editor.Editor.CanChangeParent(e) AndAlso Editor.Editor.IsValidFriendParentValue(f) Then
                Editor.Editor.AddFriendToParent(e, f, UndoCol)
            End If
        Else
            'Container will be square
            'To do that divide screen width into nth partitions. The partitions will vary accordingly. 
            Dim roottwo As Double = Math.Sqrt(b.Count)
            ' The grid has this many rows and columns. For 5 images, the square root is 2.236,
            ' which rounds up to 3, giving a 3x3 grid where row 0 holds images 0 to 2 and row 1
            ' holds images 3 and 4.
            roottwo = Math.Ceiling(roottwo)
            'Space will be 1/10th of the square size left/right
            Dim basesize As Double = Math.Min(Editor.Editor.Back.ActualWidth, Editor.Editor.Back.ActualHeight)
            ' The gap is stored as an Integer, so it is rounded: a 800-pixel base gives 0.1*800/2
            ' = 40.
            Dim space As Integer = 0.1 * basesize / 2
            ' The cells plus the gaps between them fill the base square: (800 - 2*40) / 3 = 240
            ' per cell.
            Dim divwidth As Double = (basesize - (roottwo - 1) * space) / roottwo
            Dim midpoint As Point = Editor.Editor.getFrameCenter(Editor.Editor.GetcurrentFrame)
            ' The top-left corner of a basesize square centred on the origin, for example
            ' (-400,-400).
            Dim minpoint As New Point(-basesize / 2, -basesize / 2)
            For i = 0 To b.Count - 1
                ' Integer division picks the row and the remainder picks the column: for i=4 with
                ' 3 columns, row = 1 and column = 1.
                Dim rowno As Integer = (i \ roottwo)
                Dim colno As Integer = i - (rowno * roottwo)
                ' Each step is one cell plus one gap. For i=4: (1.5*280, 1.5*280) + (-400,-400) =
                ' (20,20), measured from the frame centre.
                Dim offset As Point = minpoint + New Point((colno + 0.5) * (divwidth + space), (rowno + 0.5) * (divwidth + space))
                ' The offset is passed through Math2D.GetPointAt about the origin, using the same
                ' inverse rotation and scale that each shape receives.
                offset = Math2D.GetPointAt(New Point(), offset, -Editor.Editor.Rotate, 1 / Editor.Editor.Scale)
                Dim d1 As New ImageBrushData(b(i), Nothing, 100, Colors.White, 255, 127, 255)
                Dim e As New EditShape
                e.EditorFill = d1
                Dim dic As New Dictionary(Of String, Object)
                dic.Add("SpecialShape", 0)
                dic.Add("ShapeData", SmartPresenterSimple.ShapeManager.GetRect)
                Dim shapeSize As Size = New Size(divwidth, divwidth)
                dic.Add("Size", shapeSize)
                e.SetData(dic)
                e.Name = Editor.BeginInsert.GetName("Image")
                e.Scale = 1 / Editor.Editor.Scale
                e.Rotation = -Editor.Editor.Rotate
                ' Half the size is subtracted, then the cell offset is added, so each cell's
                ' centre becomes the shape's centre.
                e.Location = midpoint + New Point(-shapeSize.Width / 2, -shapeSize.Height / 2) + offset
                e.Locked = Editor.Ribbon._ShapesSelector.BInsertAsContainer.Checked = CheckValue.None
                Editor.Editor.Add(e, UndoCol)
                e.UpdateLayout()
                Dim f As Visual = Editor.Editor.GetAvailableFriendAt(e, True)
                If Editor.Editor.CanChangeParent(e) AndAlso Editor.Editor.IsValidFriendParentValue(f) Then
                    Editor.Editor.AddFriendToParent(e, f, UndoCol)
                End If
            Next
        End If
        ' An undo entry is recorded only when something was added.
        If UndoCol.Count > 0 Then
            Editor.ChangeManager.AddDone(UndoCol)
        End If
    End Sub
    ''' <summary>
    ''' Shows a multi-select image dialog. Returns Nothing if it is cancelled or throws (after a
    ''' beep); otherwise it returns the bitmaps that loaded. Files that fail are skipped, so the
    ''' list can be shorter than the selection, or empty.
    ''' </summary>
    Friend Function SelectbitmapsFromfile() As List(Of System.Windows.Media.Imaging.BitmapImage)
        Dim d As New Microsoft.Win32.OpenFileDialog
        d.Filter = "Image Files (*.bmp, *.png, *.jpg)|*.bmp;*.png;*.jpg"
        d.Multiselect = True
        Dim files As String()
        Try
            If d.ShowDialog = False Then
                Return Nothing
            End If
        Catch ex As Exception
            Beep()
            Return Nothing
        End Try
        files = d.FileNames

        Dim bitmaps As New List(Of System.Windows.Media.Imaging.BitmapImage)
        Dim IsError As Boolean = False
        For i = 0 To files.Count - 1
            Try
                ' Each file is loaded in its own Try, so one unreadable file doesn't stop the
                ' rest; one message is shown after the loop, however many failed.
                bitmaps.Add(New System.Windows.Media.Imaging.BitmapImage(New Uri(files(i))))
            Catch ex As Exception
                IsError = True
            End Try
        Next
        If IsError Then MsgBox("An error occured while importing images.")

        GC.SuppressFinalize(d)
        GC.Collect()
        Return bitmaps
    End Function
    ''' <summary>
    ''' The CheckedChanged event can fire while the XAML is still loading, before both named toggles
    ''' are assigned, hence the early returns. The animation toggle is shown only while the
    ''' transition toggle is not None.
    ''' </summary>
    Private Sub BInsertTransition_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles BInsertTransition.CheckedChanged
        If BEnableAnimation Is Nothing Then
            Return
        End If
        If BInsertTransition Is Nothing Then
            Return
        End If
        If BInsertTransition.Checked = CheckValue.None Then
            BInsertTransition.Margin = New Thickness(0, 0, 0, 0)
            BEnableAnimation.Visibility = Windows.Visibility.Collapsed
        Else
            BInsertTransition.Margin = New Thickness(0, 0, 0, 0)
            BEnableAnimation.Visibility = Windows.Visibility.Visible
        End If
    End Sub
End Class
