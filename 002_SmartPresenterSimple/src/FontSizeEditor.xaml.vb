' Offers a fixed set of font sizes as buttons in a user control. Clicking a button reads the size
' from the button's text and stores it in CurrentSize. Storing a different size raises Changed.
' The click then closes the owning editor's drop-down.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Public Class FontSizeEditor : Inherits System.Windows.Controls.UserControl
    Public Event Changed As EventHandler

    Friend WithEvents Editor As Editor

    Public Sub New()
        InitializeComponent()

        S.Add(8)
        S.Add(9)
        S.Add(10)
        S.Add(11)
        S.Add(12)
        S.Add(14)
        S.Add(16)
        S.Add(18)
        S.Add(20)
        S.Add(24)
        S.Add(28)
        S.Add(32)
        S.Add(36)
        S.Add(40)
        S.Add(44)
        S.Add(48)
        S.Add(54)
        S.Add(60)
        S.Add(66)
        S.Add(72)
        S.Add(80)
        S.Add(88)
        S.Add(96)
        S.Add(100)
        S.Add(150)

        ' Ls gathers the size buttons so that one loop can attach the shared Click handler to
        ' each.
        Ls.Add(B8)
        Ls.Add(B9)
        Ls.Add(B10)
        Ls.Add(B11)
        Ls.Add(B12)
        Ls.Add(B14)
        Ls.Add(B16)
        Ls.Add(B18)
        Ls.Add(B20)
        Ls.Add(B24)
        Ls.Add(B28)
        Ls.Add(B32)
        Ls.Add(B36)
        Ls.Add(B40)
        Ls.Add(B44)
        Ls.Add(B48)
        Ls.Add(B54)
        Ls.Add(B60)
        Ls.Add(B66)
        Ls.Add(B72)
        Ls.Add(B80)
        Ls.Add(B88)
        Ls.Add(B96)
        Ls.Add(B100)
        Ls.Add(B150)

        For I As Int32 = 0 To Ls.Count - 1
            AddHandler Ls(I).Click, AddressOf Click
        Next

        LL.SB.StyleIndex = 1
    End Sub
    ''' <summary>
    ''' Click uses Editor, so a button press needs the owner given here. This constructor first runs
    ''' the parameterless one to build the buttons.
    ''' </summary>
    Public Sub New(ByVal ownerEditor As Editor)
        MyClass.New()
        Me.Editor = ownerEditor
    End Sub

    Private S As New List(Of Double)
    Private Ls As New List(Of WPFControls.Controls.Button)

 
    Public _CurrentSize As Double
    Public Property CurrentSize As Double
        Get
            Return _CurrentSize
        End Get
        Set(ByVal value As Double)
            ' Setting the same size again raises no Changed event, so listeners see only real
            ' changes.
            If _CurrentSize = value Then Exit Property
            _CurrentSize = value
            RaiseEvent Changed(Me, Nothing)
        End Set
    End Property

    Public Sub Click(sender As Object, e As EventArgs)
        ' The size is parsed from the button's text with CDbl, so each button's text must be
        ' numeric; for example, "24" gives 24.0.
        CurrentSize = CDbl(DirectCast(sender, WPFControls.Controls.Button).Text)
        Editor.DropDown.IsOpen = False
    End Sub


    Private Sub FontSizeEditor_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged

    End Sub
End Class
