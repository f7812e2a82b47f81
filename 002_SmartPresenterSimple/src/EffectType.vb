Public Enum EffectType
    Transition = 0
    Enterance = 1
    ''' <summary>
    ''' Keep the explicit numbers; Leave is 3 and Emphasis 2, out of declaration order.
    ''' </summary>
    Leave = 3
    Emphasis = 2
    Motion = 4
    PropertySetter = 5
    Action = 6
    ' Category names read by the effect lists' colour strips.
    Basic
    Pizzaz
    Build
    Show
    Text
    Prepare
End Enum
