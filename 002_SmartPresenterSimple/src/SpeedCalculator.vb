''' <summary>
''' Maps an animation's elapsed fraction to an eased progress value. It builds a path across the
''' unit interval and reads the X coordinate found at a given fraction of that path's length. The
''' same file defines AnimationEffectGetter, the base of the effect factories that EffectsManager
''' registers by Name. It also defines AnimationEffectData, a key-value store of timing settings
''' with a fixed binary layout. The setters and SetRatios sanitize Acc, Dec and speed and then call
''' Refresh, which rewrites the three path segments in place, so GetRatioAt reads the current
''' settings.
''' </summary>
Public Class SpeedCalculator
    Dim Path As New System.Windows.Media.PathGeometry
    Dim Bezier1 As New System.Windows.Media.BezierSegment
    Dim Bezier2 As New System.Windows.Media.BezierSegment
    Dim Line As New System.Windows.Media.LineSegment
    Dim Acc As Double
    Dim Dec As Double
    ''' <summary>
    ''' Multiplier on the height of the two end curves; it is 1 by default.
    ''' </summary>
    Dim speed As Double = 1


    Sub New()
        Path.Figures.Add(New System.Windows.Media.PathFigure)
        ' Refresh addresses the segments by index as Bezier1, Line and Bezier2, so this insertion
        ' order must stay as it is.
        Path.Figures(0).Segments.Add(Bezier1)
        Path.Figures(0).Segments.Add(Line)
        Path.Figures(0).Segments.Add(Bezier2)
        Refresh()
    End Sub

    Property Acceleration() As Double
        Get
            Return Acc
        End Get
        Set(value As Double)
            ' The equality test runs before the NaN check, so NaN never matches and is then
            ' replaced by 0. The value is clamped to 0..1 and its sum with Dec must stay at or
            ' below 1. For example, with Dec = 0.6, setting 0.5 throws and leaves Acc unchanged.
            If Acc = value Then Return
            If Double.IsNaN(value) Then value = 0
            If Double.IsInfinity(value) Then value = 0
            If value > 1 Then value = 1
            If value < 0 Then value = 0
            If value + Dec > 1 Then Throw New Exception("Acceleration and Decelration sum must not be more than zero")
            Acc = value
            Refresh()
        End Set
    End Property
    Property Deceleration() As Double
        Get
            Return Dec
        End Get
        Set(value As Double)
            If Double.IsNaN(value) Then value = 0
            If Double.IsInfinity(value) Then value = 0
            ' Same rules as Acceleration, mirrored. Because each setter checks against the other's
            ' current value, going from Acc 0.8, Dec 0.1 to Acc 0.2, Dec 0.7 must set Acceleration
            ' first or use SetRatios.
            If Dec = value Then Return
            If value > 1 Then value = 1
            If value < 0 Then value = 0
            If value + Acc > 1 Then Throw New Exception("Acceleration and Decelration sum must not be more than zero")
            Dec = value
            Refresh()
        End Set
    End Property
    Property SpeedChangeratio() As Double
        Get
            Return speed
        End Get
        Set(value As Double)
            If Double.IsNaN(value) Then value = 1
            If Double.IsInfinity(value) Then value = 1
            If speed = value Then Return
            ' This setter clamps to 0.1..10, a narrower range than the 0.01..100 that SetRatios
            ' allows.
            If value > 10 Then value = 10
            If value < 0.1 Then value = 0.1

            speed = value
            Refresh()
        End Set
    End Property
    ''' <summary>
    ''' The path starts at (0, Acc*speed*1.18), curves down to (Acc, 0), runs flat to (1 - Dec, 0)
    ''' and curves up to (1, Dec*speed*1.18). The raised ends make the curves longer than their
    ''' horizontal span, so along them X grows slowly per unit of length, giving the ease-in and
    ''' ease-out. A larger speed raises the ends and deepens the effect.
    ''' </summary>
    Sub Refresh()

        ' With Acc = 0 and Dec = 0 every point lies on the X axis and the path is the unit line
        ' from (0,0) to (1,0), so GetRatioAt returns its input unchanged.
        Path.Figures(0).StartPoint = New System.Windows.Point(0, Acc * speed * 1.18)

        CType(Path.Figures(0).Segments(0), System.Windows.Media.BezierSegment).Point1 = New System.Windows.Point(0, 0)
        CType(Path.Figures(0).Segments(0), System.Windows.Media.BezierSegment).Point2 = New System.Windows.Point(Acc, 0)
        CType(Path.Figures(0).Segments(0), System.Windows.Media.BezierSegment).Point3 = New System.Windows.Point(Acc, 0)

        CType(Path.Figures(0).Segments(1), System.Windows.Media.LineSegment).Point = New System.Windows.Point(1 - Dec, 0)

        CType(Path.Figures(0).Segments(2), System.Windows.Media.BezierSegment).Point1 = New System.Windows.Point(1 - Dec, 0)
        CType(Path.Figures(0).Segments(2), System.Windows.Media.BezierSegment).Point2 = New System.Windows.Point(1, 0)
        CType(Path.Figures(0).Segments(2), System.Windows.Media.BezierSegment).Point3 = New System.Windows.Point(1, Dec * speed * 1.18)

    End Sub

    ''' <summary>
    ''' Rat is a fraction of the whole path length, from 0 to 1, and the tangent output is
    ''' discarded. For example, with Acc = 0.3 and speed 1 the path starts at (0, 0.354) heading
    ''' straight down toward (0,0). The first part of Rat is therefore spent descending while X
    ''' stays near 0.
    ''' </summary>
    Function GetRatioAt(ByVal Rat As Double) As Double
        Dim P As New System.Windows.Point
        Path.GetPointAtFractionLength(Rat, P, New System.Windows.Point(0, 0))
        Return P.X
    End Function

    ''' <summary>
    ''' These bounds are used only by SetRatios.
    ''' </summary>
    Shared Function MaxSpeedRatio() As Double
        Return 100
    End Function
    Shared Function MinSpeedRatio() As Double
        Return 1 / 100
    End Function
    ''' <summary>
    ''' Sets all three values in one step, so the sum check sees the new Acc and Dec together rather
    ''' than one new value and one old one. NaN and infinity become 1 for speed and 0 for the other
    ''' two, and speed is clamped to 0.01..100.
    ''' </summary>
    Sub SetRatios(Acc_ As Double, Dec_ As Double, Speed_ As Double)
        If Double.IsNaN(Speed_) Then Speed_ = 1
        If Double.IsInfinity(Speed_) Then Speed_ = 1
        If Double.IsNaN(Acc_) Then Acc_ = 0
        If Double.IsInfinity(Acc_) Then Acc_ = 0
        If Double.IsNaN(Dec_) Then Dec_ = 0
        If Double.IsInfinity(Dec_) Then Dec_ = 0
        If Speed_ > MaxSpeedRatio() Then Speed_ = MaxSpeedRatio()
        If Speed_ < MinSpeedRatio() Then Speed_ = MinSpeedRatio()
        If Acc_ + Dec_ > 1 Then Throw New Exception("Acceleration and Decelration sum must not be more than zero")
        ' Skips Refresh when all three values already match.
        If Acc_ = Acc And Dec_ = Dec And Speed_ = speed Then Return
        Acc = Acc_
        Dec = Dec_
        speed = Speed_
        Refresh()
    End Sub
End Class
''' <summary>
''' Base for effect factories. Each subclass builds effects and their settings data, supplies an
''' editor, writes and reads data on streams, and applies, removes or seeks an effect on a target
''' object. EffectsManager keys instances by Name and calls SetManager on them.
''' </summary>
Public MustInherit Class AnimationEffectGetter
    Public Name As String

    Public Type As EffectType
    Public IsSpecial As Boolean
    Public Image As System.Windows.Media.ImageSource
    Friend _Permissions As AnimationSettingsPermissions
    Friend _Manager As EffectsManager
    Public MustOverride Function GetNewEffect() As AnimationEffect
    Public MustOverride Function GetEffect(data As AnimationEffectData) As AnimationEffect
    Public MustOverride Function GetNewData() As AnimationEffectData
    Public MustOverride Function GetEditor() As System.Windows.FrameworkElement
    Public MustOverride Function SaveData(s As IO.Stream, data As AnimationEffectData) As Object
    Public MustOverride Function LoadData(s As IO.Stream) As AnimationEffectData
    Public MustOverride Function LoadEffect(data As Byte()) As AnimationEffect
    Public MustOverride Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
    Public MustOverride Sub RemoveEffect(obj As Object, eff As AnimationEffect)
    Public MustOverride Sub GoToStart(obj As Object, eff As AnimationEffect)
    Public MustOverride Sub GoToEnd(obj As Object, eff As AnimationEffect)
    ''' <summary>
    ''' Leaves Name, Type, IsSpecial and Image at their defaults. Name must be set before
    ''' EffectsManager.Add, which uses it as the dictionary key.
    ''' </summary>
    Public Sub New(permissions As AnimationSettingsPermissions)
        _Permissions = permissions
    End Sub
    Public Sub New(ByVal name As String, type As EffectType, isSpecial As Boolean, image As System.Windows.Media.ImageSource, permissions As AnimationSettingsPermissions)
        Me.Name = name
        Me.Type = type
        Me.IsSpecial = isSpecial
        Me.Image = image
        _Permissions = permissions
    End Sub

    ''' <summary>
    ''' The default implementation ignores forVideo and defers to the one-argument GetEffect.
    ''' </summary>
    Public Overridable Function GetEffect(data As AnimationEffectData, forVideo As Boolean) As AnimationEffect
        Return GetEffect(data)
    End Function
    ReadOnly Property Permissions As AnimationSettingsPermissions
        Get
            Return _Permissions
        End Get
    End Property
    ReadOnly Property Manager As EffectsManager
        Get
            Return _Manager
        End Get
    End Property
    ''' <summary>
    ''' Assigning the same manager again is a no-op.
    ''' </summary>
    Sub SetManager(value As EffectsManager)
        If _Manager Is value Then Exit Sub
        _Manager = value

    End Sub
End Class
''' <summary>
''' Settings bag for one effect, keyed by the *_Key constants and tied to the getter that created
''' it.
''' </summary>
Public Class AnimationEffectData
    Inherits Dictionary(Of String, Object)
    Public Const AutoReverse_Key As String = "AutoReverse"
    Public Const StartMode_Key As String = "StartMode"
    Public Const BeginTime_Key As String = "BeginTime"
    Public Const DesiredFrameRate_Key As String = "DesiredFrameRate"
    Public Const Duration_Key As String = "Duration"
    Public Const GoReturnRatio_Key As String = "GoReturnRatio"
    Public Const RepeatMode_Key As String = "RepeatMode"
    Public ReadOnly Getter As AnimationEffectGetter
    ''' <summary>
    ''' Seeds the defaults: no auto-reverse, start on click, zero begin time, frame rate 0, a 1000
    ''' ms duration, GoReturnRatio 0.5 and RepeatMode 0.0. Because these use Add, all seven keys
    ''' exist before any SetValue call.
    ''' </summary>
    Sub New(getter As AnimationEffectGetter)
        Me.Getter = getter
        Me.Add(AutoReverse_Key, False)
        Me.Add(StartMode_Key, AnimationStartMode.OnClick)
        Me.Add(BeginTime_Key, TimeSpan.FromMilliseconds(0))
        Me.Add(DesiredFrameRate_Key, 0)
        Me.Add(Duration_Key, TimeSpan.FromMilliseconds(1000))
        Me.Add(GoReturnRatio_Key, 0.5)
        Me.Add(RepeatMode_Key, 0.0)
    End Sub
    ''' <summary>
    ''' Reads the fields in exactly the order SaveData writes them: two bytes, then five doubles,
    ''' with BeginTime and Duration stored as milliseconds. Keys beyond these seven are neither
    ''' written nor read.
    ''' </summary>
    Public Sub LoadData(s As IO.Stream)
        Me.AutoReverse = FileIO.ReadByte(s)
        Me.StartMode = FileIO.ReadByte(s)
        Me.DesiredFrameRate = FileIO.ReadDouble(s)
        Me.GoReturnRatio = FileIO.ReadDouble(s)
        Me.RepeatMode = FileIO.ReadDouble(s)
        Me.BeginTime = TimeSpan.FromMilliseconds(FileIO.ReadDouble(s))
        Me.Duration = TimeSpan.FromMilliseconds(FileIO.ReadDouble(s))
    End Sub
    Public Sub SaveData(s As IO.Stream)
        FileIO.WriteByte(s, Me.AutoReverse)
        FileIO.WriteByte(s, Me.StartMode)
        FileIO.WriteDouble(s, Me.DesiredFrameRate)
        FileIO.WriteDouble(s, Me.GoReturnRatio)
        FileIO.WriteDouble(s, Me.RepeatMode)
        ' BeginTime and Duration must hold TimeSpan values for these casts to succeed.
        FileIO.WriteDouble(s, CType(Me.BeginTime, TimeSpan).TotalMilliseconds)
        FileIO.WriteDouble(s, CType(Me.Duration, TimeSpan).TotalMilliseconds)
    End Sub

    ''' <summary>
    ''' Adds the key when it is absent and otherwise overwrites it, so a duplicate key never throws
    ''' here.
    ''' </summary>
    Sub SetValue(key As String, value As Object)
        If Me.ContainsKey(key) Then
            Me.Item(key) = value
        Else
            Me.Add(key, value)
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing for a missing key instead of throwing.
    ''' </summary>
    Function GetValue(key As String) As Object
        Dim value As Object = Nothing
        Me.TryGetValue(key, value)
        Return value
    End Function
    ''' <summary>
    ''' These properties are thin wrappers over GetValue and SetValue that accept any Object, and
    ''' nothing checks the stored type.
    ''' </summary>
    Property AutoReverse As Object
        Get
            Return GetValue(AutoReverse_Key)
        End Get
        Set(value As Object)
            SetValue(AutoReverse_Key, value)
        End Set
    End Property
    Property BeginTime As Object
        Get
            Return GetValue(BeginTime_Key)
        End Get
        Set(value As Object)
            SetValue(BeginTime_Key, value)
        End Set
    End Property
    Property StartMode As Object
        Get
            Return GetValue(StartMode_Key)
        End Get
        Set(value As Object)
            SetValue(StartMode_Key, value)
        End Set
    End Property
    Property DesiredFrameRate As Object
        Get
            Return GetValue(DesiredFrameRate_Key)
        End Get
        Set(value As Object)
            SetValue(DesiredFrameRate_Key, value)
        End Set
    End Property
    Property Duration As Object
        Get
            Return GetValue(Duration_Key)
        End Get
        Set(value As Object)
            SetValue(Duration_Key, value)
        End Set
    End Property
    Property GoReturnRatio As Object
        Get
            Return GetValue(GoReturnRatio_Key)
        End Get
        Set(value As Object)
            SetValue(GoReturnRatio_Key, value)
        End Set
    End Property
    Property RepeatMode As Object
        Get
            Return GetValue(RepeatMode_Key)
        End Get
        Set(value As Object)
            SetValue(RepeatMode_Key, value)
        End Set
    End Property
End Class
