' Bundles an item's placement (center, size, scale and rotation) with a parent RunItem, an array
' of further RunItems and optional extra values in one object.
Imports System.Windows

Public Class EditToRunData

    Public Scale As Double
    Public Rotation As Double
    Public Size As Size
    Public Center As Point
    Public ParentFriend As RunItem
    Public Friends() As RunItem
    ''' <summary>
    ''' Neither constructor sets EditFriends or EditParentFriend; they stay Nothing until assigned.
    ''' </summary>
    Public EditFriends As IList(Of IChild)
    Public EditParentFriend As IChild
    Public Data() As Object
    Public Sub New(ByVal center As Point, ByVal size As Size, ByVal scale As Double, ByVal rotation As Double, ByVal parentFriend As RunItem, ByVal friends() As RunItem)
        Me.new(center, size, scale, rotation, parentFriend, friends, Nothing)
    End Sub
    Public Sub New(ByVal center As Point, ByVal size As Size, ByVal scale As Double, ByVal rotation As Double, ByVal parentFriend As RunItem, ByVal friends() As RunItem, ByVal ParamArray data() As Object)

        Me.Center = center
        Me.Size = size
        Me.Scale = scale
        Me.Rotation = rotation
        Me.Friends = friends
        Me.ParentFriend = parentFriend
        Me.Data = data

    End Sub

End Class
