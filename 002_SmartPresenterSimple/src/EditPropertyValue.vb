''' <summary>
''' Carries one edit property's state: whether it is supported, whether it holds several values, and
''' the value itself. BoolEql compares only the two flags and ignores Value.
''' </summary>
Public Structure EditPropertyValue
    Public Supported As Boolean
    Public Value As Object
    Public MultiValue As Boolean
    Public Sub New(ByVal supported As Boolean, ByVal multiValue As Boolean, ByVal value As Object)
        Me.MultiValue = multiValue
        Me.Supported = supported
        Me.Value = value
    End Sub

    Public Shared Function BoolEql(ByVal value1 As SmartPresenterSimple.EditPropertyValue, ByVal value2 As SmartPresenterSimple.EditPropertyValue) As Boolean
        Return ((value1.MultiValue = value2.MultiValue) AndAlso (value1.Supported = value2.Supported))
    End Function

End Structure
