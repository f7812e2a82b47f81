' Captures editor and window preferences in a value type, writes them to a stream and reads them
' back, and moves them between this structure and the live ribbon controls and main window.
' WriteData and ReadData must handle the fields in the same order and with the same widths: three
' bytes, two booleans, a rect, two doubles, a boolean and two bytes. A mismatch misaligns every
' later read. FromEditor takes a snapshot of the current state, and ApplyToEditor restores it.
' Window placement is restored only when the caller passes isNewWindows.
Imports WPFControls

Public Structure EditorSettings
    ''' <summary>
    ''' These three toggles come from ribbon button Checked values through CByte in FromEditor and
    ''' go back through SetChecked in ApplyToEditor.
    ''' </summary>
    Dim InsertShapeAsContainer As Byte
    Dim InsertTransition As Byte
    Dim EnableAnimation As Byte
    Dim IsSideBarOpen As Boolean
    Dim IsWindowMaximized As Boolean
    ''' <summary>
    ''' FromEditor fills this from the window's RestoreBounds, so it holds the normal-size bounds
    ''' even while the window is maximized. ApplyToEditor uses only its width and height.
    ''' </summary>
    Dim LastWindowRect As Windows.Rect

    ''' <summary>
    ''' EffectDuration and EffectDelay are in milliseconds. FromEditor stores TotalMilliseconds, and
    ''' ApplyToEditor rebuilds the value with TimeSpan.FromMilliseconds, so 500 becomes a
    ''' half-second span.
    ''' </summary>
    Dim EffectDuration As Double
    Dim EffectDelay As Double
    Dim EffectAdditiveDelay As Boolean
    Dim EffectStartMode As Byte
    Dim AllowPReviewAnimation As Byte
    ''' <summary>
    ''' The parameters follow field order. isSideBarOpen arrives as a Byte and is narrowed to the
    ''' Boolean field on assignment, so any nonzero value means open.
    ''' </summary>
    Public Sub New(insertShapeAsContainer As Byte, InsertTransition As Byte, EnableAnimation As Byte, isSideBarOpen As Byte,
                   isWindowMaximized As Boolean, lastWindowRect As Windows.Rect,
                   effectDuration As Double, effectDelay As Double,
                   effectAdditiveDelay As Boolean, effectStartMode As Byte, allowPReviewAnimation As Byte)
        Me.InsertShapeAsContainer = insertShapeAsContainer
        Me.InsertTransition = InsertTransition
        Me.EnableAnimation = EnableAnimation
        Me.IsSideBarOpen = isSideBarOpen
        Me.IsWindowMaximized = isWindowMaximized
        Me.LastWindowRect = lastWindowRect

        Me.EffectDuration = effectDuration
        Me.EffectDelay = effectDelay
        Me.EffectAdditiveDelay = effectAdditiveDelay
        Me.EffectStartMode = effectStartMode
        Me.AllowPReviewAnimation = allowPReviewAnimation
    End Sub

    ''' <summary>
    ''' Field order here is the file format. A new field must be added at the same position in
    ''' ReadData.
    ''' </summary>
    Sub WriteData(s As IO.Stream)
        FileIO.WriteByte(s, InsertShapeAsContainer)
        FileIO.WriteByte(s, InsertTransition)
        FileIO.WriteByte(s, EnableAnimation)
        FileIO.WriteBool(s, IsSideBarOpen)
        FileIO.WriteBool(s, IsWindowMaximized)

        FileIO.WriteRect(s, LastWindowRect)

        FileIO.WriteDouble(s, EffectDuration)
        FileIO.WriteDouble(s, EffectDelay)
        FileIO.WriteBool(s, EffectAdditiveDelay)
        FileIO.WriteByte(s, EffectStartMode)
        FileIO.WriteByte(s, AllowPReviewAnimation)
    End Sub
    ''' <summary>
    ''' Object initializer members are evaluated top to bottom, so the stream is consumed in exactly
    ''' the order WriteData produced.
    ''' </summary>
    Shared Function ReadData(s As IO.Stream) As EditorSettings
        Dim ms As EditorSettings
        ms = New EditorSettings With
             {.InsertShapeAsContainer = FileIO.ReadByte(s),
              .InsertTransition = FileIO.ReadByte(s),
              .EnableAnimation = FileIO.ReadByte(s),
              .IsSideBarOpen = FileIO.ReadBool(s),
              .IsWindowMaximized = FileIO.ReadBool(s),
              .LastWindowRect = FileIO.ReadRect(s),
              .EffectDuration = FileIO.ReadDouble(s),
              .EffectDelay = FileIO.ReadDouble(s),
              .EffectAdditiveDelay = FileIO.ReadBool(s),
              .EffectStartMode = FileIO.ReadByte(s),
              .AllowPReviewAnimation = FileIO.ReadByte(s)
       }
        Return ms
    End Function
    ''' <summary>
    ''' Ribbon toggles, the side panel and the effect defaults are always applied. Window state and
    ''' size are applied only for a new window, so reloading into an open window leaves its
    ''' placement alone.
    ''' </summary>
    Shared Sub ApplyToEditor(settings As EditorSettings, editor As Editor, isNewWindows As Boolean)
        editor.Ribbon.ShapesSelector.BInsertAsContainer.SetChecked(settings.InsertShapeAsContainer)
        editor.Ribbon.ShapesSelector.BInsertTransition.SetChecked(settings.InsertTransition)
        editor.Ribbon.ShapesSelector.BEnableAnimation.SetChecked(settings.EnableAnimation)
        editor.ShowHidePanel(settings.IsSideBarOpen)
        If isNewWindows Then
            If settings.IsWindowMaximized Then
                MainWindowManager.Current.Window.WindowState = Windows.WindowState.Maximized
            Else
                MainWindowManager.Current.Window.WindowState = Windows.WindowState.Normal
                ' The window is re-centred in the work area and the saved X and Y are ignored. For
                ' example, a work area 1920 wide and a saved width of 1200 give Left = 960 − 600 =
                ' 360.
                MainWindowManager.Current.Window.Left = (Windows.SystemParameters.WorkArea.Width / 2) - (Math.Max(0, settings.LastWindowRect.Width) / 2)
                MainWindowManager.Current.Window.Top = (Windows.SystemParameters.WorkArea.Height / 2) - (Math.Max(0, settings.LastWindowRect.Height) / 2)
                ' Math.Max clamps a negative width to 0. Rect.Empty reports negative infinity as
                ' its width.
                MainWindowManager.Current.Window.Width = Math.Max(0, settings.LastWindowRect.Width)
                MainWindowManager.Current.Window.Height = Math.Max(0, settings.LastWindowRect.Height)
            End If
        End If


        editor.Ribbon.CommonEffectsSelector.AStartMode.SetAnimationStartMode(settings.EffectStartMode)
        editor.Ribbon.CommonEffectsSelector.ADuration.SetDuration(TimeSpan.FromMilliseconds(settings.EffectDuration))
        editor.Ribbon.CommonEffectsSelector.ADelay.SetDuration(TimeSpan.FromMilliseconds(settings.EffectDelay))

        editor.Ribbon.CommonEffectsSelector.AAdditive.SetChecked(settings.EffectAdditiveDelay)

        editor.Ribbon.CommonEffectsSelector.CAllowPreview.Checked = settings.AllowPReviewAnimation
    End Sub

    Shared Function FromEditor(editor As Editor) As EditorSettings
        Dim tb = editor.Ribbon.CommonEffectsSelector
        Dim ss As New EditorSettings(CByte(editor.Ribbon.ShapesSelector.BInsertAsContainer.Checked),
                                     CByte(editor.Ribbon.ShapesSelector.BInsertTransition.Checked),
                               CByte(editor.Ribbon.ShapesSelector.BEnableAnimation.Checked),
                               CByte(editor.IsPanelVisible), MainWindowManager.Current.Window.WindowState = Windows.WindowState.Maximized,
                               MainWindowManager.Current.Window.RestoreBounds,
                               tb.ADuration.GetDuration.TotalMilliseconds, tb.ADelay.GetDuration.TotalMilliseconds,
                               CBool(tb.AAdditive.Checked), CByte(tb.AStartMode.AnimationStartMode), CByte(tb.CAllowPreview.Checked))
        Return ss
    End Function
End Structure
