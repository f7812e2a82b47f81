''' <summary>
''' Holds the registries of animation effect getters, one dictionary per category, each keyed by the
''' getter's Name. Every constructor runs Load, which creates a fresh set of getters, so two
''' managers never share getter instances. Add gives each getter a back-reference to this manager
''' before inserting it. Current lazily builds one shared manager with no owner.
''' </summary>
Public Class EffectsManager
    ''' <summary>
    ''' Created on the first read of Current and reused after that.
    ''' </summary>
    Private Shared _Current As EffectsManager
    Friend _Owner As Object
    ''' <summary>
    ''' Load fills every dictionary except _PropertySetterEffects, to which it adds nothing.
    ''' </summary>
    Friend _TransitionEffects As New Dictionary(Of String, AnimationEffectGetter)
    Friend _EnteranceEffects As New Dictionary(Of String, AnimationEffectGetter)
    Friend _LeaveEffects As New Dictionary(Of String, AnimationEffectGetter)
    Friend _PropertySetterEffects As New Dictionary(Of String, AnimationEffectGetter)
    Friend _EmphasisEffects As New Dictionary(Of String, AnimationEffectGetter)
    ''' <summary>
    ''' The single motion-path getter is kept outside the dictionaries and does not go through Add,
    ''' so Load does not call SetManager on it.
    ''' </summary>
    Friend _MotionEffect As AnimationEffectGetter

    ''' <summary>
    ''' On first access this builds the shared manager with the parameterless constructor, which
    ''' also runs Load.
    ''' </summary>
    Shared ReadOnly Property Current As EffectsManager
        Get
            If _Current IsNot Nothing Then Return _Current
            _Current = New EffectsManager
            Return _Current
        End Get
    End Property
    Sub New()
        Load()
    End Sub
    ''' <summary>
    ''' Load runs through the parameterless constructor before owner is recorded.
    ''' </summary>
    Sub New(owner As Object)
        Me.New()
        _Owner = owner
    End Sub
    Property Owner As Object
        Get
            Return _Owner
        End Get
        Set(value As Object)
            ' Assigning the same reference is a no-op.
            If _Owner Is value Then Exit Property
            _Owner = value


        End Set
    End Property
    ''' <summary>
    ''' Each call adds new instances, so calling Load a second time on the same manager throws at
    ''' the first Name that is already present.
    ''' </summary>
    Sub Load()
        Add(_EnteranceEffects, New FadeAndMoveEnteranceEffect)
        Add(_EnteranceEffects, New GrowAndTurnEnteranceEffect)
        Add(_EnteranceEffects, New SplitEnteranceEffect)
        Add(_EnteranceEffects, New RandomLinesEnteranceEffect)
        Add(_EnteranceEffects, New RectsEnteranceEffect)
        Add(_EnteranceEffects, New AppearEnteranceEffect)
        Add(_EnteranceEffects, New EllipseEnteranceEffect)
        Add(_EnteranceEffects, New WipeEnteranceEffect)
        Add(_EnteranceEffects, New FadeEnteranceEffect)
        Add(_LeaveEffects, New FadeAndMoveLeaveEffect)
        Add(_LeaveEffects, New ShrinkAndTurnLeaveEffect)
        Add(_LeaveEffects, New SplitLeaveEffect)
        Add(_LeaveEffects, New RandomLinesLeaveEffect)
        Add(_LeaveEffects, New RectsLeaveEffect)
        Add(_LeaveEffects, New DisappearLeaveEffect)
        Add(_LeaveEffects, New EllipseLeaveEffect)
        Add(_LeaveEffects, New WipeLeaveEffect)
        Add(_LeaveEffects, New FadeLeaveEffect)
        Add(_EmphasisEffects, New GrowAndShrinkEmphasisEffect)
        Add(_EmphasisEffects, New RotateEmphasisEffect)
        Add(_EmphasisEffects, New FadeEmphasisEffect)
        Add(_EmphasisEffects, New TeeterEmphasisEffect)
        Add(_EmphasisEffects, New BlinkEmphasisEffect)
        Add(_TransitionEffects, New FadeAndZoomTransitionEffect)
        Add(_TransitionEffects, New RotateAndZoomTransitionEffect)
        Add(_TransitionEffects, New CanvasZoomInTransitionEffect)
        Add(_TransitionEffects, New NoiseTransitionEffect)
        Add(_TransitionEffects, New ShapeZoomTransitionEffect)
        Add(_TransitionEffects, New ZoomBlurTransitionEffect)
        Add(_TransitionEffects, New ZooomTransitionEffect)
        Add(_TransitionEffects, New Rotate3DTransitionEffect)
        Add(_TransitionEffects, New SplitTiltTransitionEffect)
        Add(_TransitionEffects, New BasicFloatTransitionEffect)
        Add(_TransitionEffects, New BasicPushTransitionEffect)
        Add(_TransitionEffects, New TransitionColorTransitionEffect)
        Add(_TransitionEffects, New AppearTransitionEffect)
        Add(_TransitionEffects, New FadeTransitionEffect)
        Add(_TransitionEffects, New GrayScaleTransitionEffect)
        _MotionEffect = New MotionPathEffect

    End Sub
    ''' <summary>
    ''' Sets the getter's back-reference first, then keys it by Name. Dictionary.Add throws
    ''' ArgumentException on a duplicate Name and ArgumentNullException if Name is Nothing.
    ''' </summary>
    Sub Add(dict As Dictionary(Of String, AnimationEffectGetter), value As AnimationEffectGetter)
        value.SetManager(Me)
        dict.Add(value.Name, value)
    End Sub
    ''' <summary>
    ''' These properties return the live dictionaries, so any additions or removals a caller makes
    ''' change this manager's registry directly.
    ''' </summary>
    ReadOnly Property TransitionEffects As Dictionary(Of String, AnimationEffectGetter)
        Get
            Return _TransitionEffects
        End Get
    End Property

    ReadOnly Property EnteranceEffects As Dictionary(Of String, AnimationEffectGetter)
        Get
            Return _EnteranceEffects
        End Get
    End Property
    ReadOnly Property LeaveEffects As Dictionary(Of String, AnimationEffectGetter)
        Get
            Return _LeaveEffects
        End Get
    End Property
    ReadOnly Property PropertySetterEffects As Dictionary(Of String, AnimationEffectGetter)
        Get
            Return _PropertySetterEffects
        End Get
    End Property
    ReadOnly Property EmphasisEffects As Dictionary(Of String, AnimationEffectGetter)
        Get
            Return _EmphasisEffects
        End Get
    End Property
    ReadOnly Property MotionEffect As AnimationEffectGetter
        Get
            Return _MotionEffect
        End Get
    End Property
End Class
