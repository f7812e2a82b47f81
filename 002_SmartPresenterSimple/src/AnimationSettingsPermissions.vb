''' <summary>
''' Holds four yes/no flags that say which animation settings may be changed, and combines those
''' flags across several effects. Plus narrows a set in place with a logical And, Or widens it with
''' a logical Or, and Clone returns a separate copy. GetPermissionsFromData collects each data
''' item's Getter and passes the list to GetPermissionsFromGetters. That method starts from all-true
''' and narrows by each getter's Permissions, so a flag stays true only if every getter allows it.
''' </summary>
Public Class AnimationSettingsPermissions
    Friend _CanEnableAnimation As Boolean
    Friend _CanStartWithPrevious As Boolean
    Friend _CanRepeat As Boolean
    Friend _CanDuration As Boolean
    ''' <summary>
    ''' The parameter order differs from the field order, and the enable flag comes last, so (True,
    ''' False, False, False) allows only start-with-previous.
    ''' </summary>
    Public Sub New(ByVal canStartWithPrevious As Boolean, ByVal canRepeat As Boolean, ByVal canDuration As Boolean, ByVal canEnableAnimation As Boolean)
        _CanStartWithPrevious = canStartWithPrevious
        _CanRepeat = canRepeat
        _CanDuration = canDuration
        _CanEnableAnimation = canEnableAnimation
    End Sub
    Public ReadOnly Property CanEnableAnimation As Boolean
        Get
            Return _CanEnableAnimation
        End Get
    End Property
    Public ReadOnly Property CanStartWithPrevious As Boolean
        Get
            Return _CanStartWithPrevious
        End Get
    End Property
    Public ReadOnly Property CanRepeat As Boolean
        Get
            Return _CanRepeat
        End Get
    End Property
    Public ReadOnly Property CanDuration As Boolean
        Get
            Return _CanDuration
        End Get
    End Property
    Public Function Clone() As AnimationSettingsPermissions
        Return New AnimationSettingsPermissions(CanStartWithPrevious, CanRepeat, CanDuration, CanEnableAnimation)
    End Function
    ''' <summary>
    ''' Changes this instance and only reads settings; for example, (T,F,F,F) Plus (T,T,T,F) leaves
    ''' (T,F,F,F).
    ''' </summary>
    Public Sub Plus(settings As AnimationSettingsPermissions)
        _CanStartWithPrevious = _CanStartWithPrevious And settings._CanStartWithPrevious
        _CanRepeat = _CanRepeat And settings._CanRepeat
        _CanDuration = _CanDuration And settings._CanDuration
        _CanEnableAnimation = _CanEnableAnimation And settings._CanEnableAnimation
    End Sub
    Public Sub [Or](settings As AnimationSettingsPermissions)
        _CanStartWithPrevious = _CanStartWithPrevious Or settings._CanStartWithPrevious
        _CanRepeat = _CanRepeat Or settings._CanRepeat
        _CanDuration = _CanDuration Or settings._CanDuration
        _CanEnableAnimation = _CanEnableAnimation Or settings._CanEnableAnimation
    End Sub
    Public Shared Function GetPermissionsFromData(data As List(Of AnimationEffectData)) As AnimationSettingsPermissions
        Dim getters As New List(Of AnimationEffectGetter)
        For i = 0 To data.Count - 1
            getters.Add(data(i).Getter)
        Next
        Return GetPermissionsFromGetters(getters)
    End Function
    Public Shared Function GetPermissionsFromGetters(getters As List(Of AnimationEffectGetter)) As AnimationSettingsPermissions
        ' Starting from all-true means an empty list yields every permission allowed. Building a
        ' fresh instance keeps Plus from changing any getter's own Permissions.
        Dim MainPermissions As New AnimationSettingsPermissions(True, True, True, True)
        For i = 0 To getters.Count - 1
            MainPermissions.Plus(getters(i).Permissions)
        Next
        Return MainPermissions
    End Function
End Class
