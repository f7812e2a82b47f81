' Coordinates the single main window by swapping its Content among the editor, start page, about
' view and presenter. One StartAs method creates the one shared instance, and any later start call
' throws. The presenting methods save the current content in the presenter's LastWindowContent
' before showing it. EndPresentation restores that content, or shows the start page when there is
' none. The shared helpers copy the background, effect sequence and targets from the editor into
' the presenter's renderer.
Imports SmartPresenterSimple.SPTBox
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO

Public Class MainWindowManager

#Region "Core"
    ''' <summary>
    ''' Stays Nothing until a StartAs method runs, so Current and LoadEditor need one of them to
    ''' have run first.
    ''' </summary>
    Friend Shared _Current As MainWindowManager
#End Region

#Region "About"
    Friend _About As AboutVisual
#End Region

#Region "Window"
    Friend WithEvents _Window As WinMain
#End Region

#Region "Editor"
    Friend _Editor As Editor
#End Region

#Region "Presenter"
    Friend _Presenter As RunLayout
#End Region

#Region "New"
    Friend _StartPage As StartPage
#End Region

#Region "Core Functions"
    Friend LastState As MainWindowState

    Public Shared ReadOnly Property Current As MainWindowManager
        Get
            Return _Current
        End Get
    End Property

    Public Shared Sub StartAsEditor(win As WinMain)
        ' Allows only one manager per process.
        If _Current IsNot Nothing Then Throw New Exception
        _Current = New MainWindowManager(win)
        _Current._Editor = New Editor(_Current)
        _Current.Window.Content = _Current._Editor
    End Sub

    Public Shared Sub StartAsNew(win As WinMain)
        If _Current IsNot Nothing Then Throw New Exception
        _Current = New MainWindowManager(win)
        _Current._StartPage = New StartPage
        _Current.Window.Content = _Current._StartPage
    End Sub

    Public Shared Sub StartAsPresenter(win As WinMain)
        If _Current IsNot Nothing Then Throw New Exception
        _Current = New MainWindowManager(win)
        _Current._Presenter = New RunLayout
        _Current.Window.Content = _Current._Presenter
    End Sub

    ''' <summary>
    ''' Private, so the StartAs methods are the only way to create a manager.
    ''' </summary>
    Private Sub New(win As WinMain)
        _Window = win
    End Sub

    Public Sub EndApp()
        If Window.IsVisible Then
            Window.Close()
        End If
    End Sub
#End Region

#Region "About Functions"
    Public ReadOnly Property About As AboutVisual
        Get
            Return _About
        End Get
    End Property

    Public Sub ShowAbout()
        If _About Is Nothing Then _About = New AboutVisual
        ' The content being replaced is handed to the about view before the swap.
        _About.SetLastObject(_Window.Content)
        _Window.Content = _About
    End Sub
#End Region

#Region "Start Page Functions"
    Public ReadOnly Property StartPage As StartPage
        Get
            Return _StartPage
        End Get
    End Property

    ''' <summary>
    ''' The start page is created lazily, and its user text is refreshed every time it is shown, not
    ''' only when it is created.
    ''' </summary>
    Public Sub ShowStartPage()
        If _StartPage Is Nothing Then
            _StartPage = New StartPage
        End If
        _StartPage.UpdatetUserText()
        _Window.Content = _StartPage
    End Sub
#End Region

#Region "Window Functions"
    ''' <summary>
    ''' Closes the editor when the window unloads. Does nothing when the app never opened one.
    ''' </summary>
    Private Sub _Window_Unloaded(sender As Object, e As RoutedEventArgs) Handles _Window.Unloaded
        If _Editor IsNot Nothing Then
            _Editor.CloseEditor()
        End If
    End Sub

    Public ReadOnly Property Window As WinMain
        Get
            Return _Window
        End Get
    End Property
#End Region

#Region "Editor Functions"
    Public ReadOnly Property Editor As Editor
        Get
            Return _Editor
        End Get
    End Property

    ''' <summary>
    ''' Creates the editor without putting it in the window.
    ''' </summary>
    Public Shared Sub LoadEditor()
        If Current.Editor Is Nothing Then
            Current._Editor = New Editor(Current)
        End If
    End Sub

#End Region

#Region "Presenter Functions"

    Public ReadOnly Property Presenter As RunLayout
        Get
            Return _Presenter
        End Get
    End Property

    Public Sub PresentZPPFile(s As System.IO.Stream)
        If _Presenter Is Nothing Then _Presenter = New RunLayout
        ' A second call while a presentation is already showing is ignored.
        If _Presenter.IsVisible Then Exit Sub
        ' Saved before the swap so that EndPresentation can return to this content.
        _Presenter.LastWindowContent = _Window.Content
        _Window.Content = _Presenter
        _Presenter.UpdateLayout()
        _Presenter.Focus()
        Dim Sequence As List(Of AnimationEffectData)
        Dim Targets As List(Of Object)
        ' Sequence and Targets are handed to the loader without a value and then given to
        ' StartSequence. If loading fails, the start page replaces the presenter.
        If FileZPP.LoadEditDataToPresenter(s, _Presenter.RRenderer, Nothing, False, Sequence, Targets) = False Then
            ShowStartPage()
        Else
            _Presenter.UpdateLayout()
            _Presenter.RRenderer.StartSequence(Sequence, Targets, -1)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as PresentZPPFile, except the filename and True are passed to the loader.
    ''' </summary>
    Public Sub PresentZPPFFile(s As System.IO.Stream, filename As String)
        If _Presenter Is Nothing Then _Presenter = New RunLayout
        If _Presenter.IsVisible Then Exit Sub
        _Presenter.LastWindowContent = _Window.Content
        _Window.Content = _Presenter
        _Presenter.UpdateLayout()
        _Presenter.Focus()
        Dim Sequence As List(Of AnimationEffectData)
        Dim Targets As List(Of Object)
        If FileZPP.LoadEditDataToPresenter(s, _Presenter.RRenderer, filename, True, Sequence, Targets) = False Then
            ShowStartPage()
        Else
            _Presenter.UpdateLayout()
            _Presenter.RRenderer.StartSequence(Sequence, Targets, -1)
        End If
    End Sub

    ''' <summary>
    ''' When a presenter already exists and no editor is loaded, this throws. When the presenter is
    ''' new and there is no editor, it is shown empty and no sequence starts.
    ''' </summary>
    Public Sub Present(data As Object, startindex As Integer)
        If _Presenter IsNot Nothing Then
            If _Presenter.IsVisible Then Exit Sub
            _Presenter.LastWindowContent = _Window.Content
            _Window.Content = _Presenter
            _Presenter.UpdateLayout()
            _Presenter.Focus()
            If _Editor IsNot Nothing Then
                LoadRunnerBackground(_Editor, Presenter.RRenderer)
                Presenter.RRenderer.BackSound = _Editor.BackSound
                Presenter.RRenderer.Aspect = _Editor.Ribbon._Quicks.Aspect
                ' Runs before StartSequence because GetTargetsFromPresenter looks up the
                ' renderer's children by editor position.
                _Presenter.RRenderer.LoadRunnerFromEditor(_Editor)
                _Presenter.RRenderer.StartSequence(MainWindowManager.GetSequenceFromEditor(Editor), MainWindowManager.GetTargetsFromPresenter(Editor, Presenter.RRenderer), startindex)
            Else
                Throw New Exception
            End If
        Else
            _Presenter = New RunLayout
            _Presenter.LastWindowContent = _Window.Content
            _Window.Content = _Presenter
            _Presenter.UpdateLayout()
            _Presenter.Focus()
            If _Editor IsNot Nothing Then

                LoadRunnerBackground(_Editor, Presenter.RRenderer)
                Presenter.RRenderer.BackSound = _Editor.BackSound
                Presenter.RRenderer.Aspect = _Editor.Ribbon._Quicks.Aspect
                _Presenter.RRenderer.LoadRunnerFromEditor(_Editor)
                _Presenter.RRenderer.StartSequence(MainWindowManager.GetSequenceFromEditor(Editor), MainWindowManager.GetTargetsFromPresenter(Editor, Presenter.RRenderer), startindex)
            End If
        End If
    End Sub

    Public Sub EndPresentation()
        If _Presenter Is Nothing Then Exit Sub
        If _Presenter.IsVisible = False Then Exit Sub
        ' The full-screen choice is stored before being switched off below, so the next run can
        ' reuse it.
        AppSettings.RunFullScreen = _Presenter.RRenderer.FullScreen
        Try
        Catch ex As Exception

        End Try
        _Presenter.RRenderer.FullScreen = False
        _Presenter.RRenderer.EndPresentation()
        ' Falls back to the start page when nothing was saved before presenting.
        If _Presenter._LastWindowContent IsNot Nothing Then
            _Window.Content = _Presenter._LastWindowContent
        Else
            ShowStartPage()
        End If
    End Sub

#End Region

#Region "Editings Functions"
    ''' <summary>
    ''' Clears the renderer's background when the editor has none, or else copies it through
    ''' GetRunBackground.
    ''' </summary>
    Public Shared Sub LoadRunnerBackground(editor As Editor, presenter As RunRenderer)
        If editor.CurrentBackground Is Nothing Then
            presenter.CurrentBackground = Nothing
        Else
            presenter.CurrentBackground = editor.CurrentBackground.GetRunBackground
        End If
    End Sub

    Public Shared Sub LoadRunnerBackground(s As System.IO.Stream, presenter As RunRenderer)
        ' Reads the background from the stream and wraps it in a new RunBackground.
        Dim bgdata As BackgroundData = BackgroundData.ReadBackgroundData(s)
        presenter.CurrentBackground = Nothing
        Dim runbg As RunBackground
        runbg = New RunBackground
        runbg.SetData(bgdata)
        presenter.CurrentBackground = runbg
    End Sub
#End Region

#Region "Animation Functions"
    ''' <summary>
    ''' The order of the panel's children becomes the playback order.
    ''' </summary>
    Friend Shared Function GetSequenceFromEditor(editor As Editor) As List(Of AnimationEffectData)
        Dim result As New List(Of AnimationEffectData)
        For i As Integer = 0 To editor.APane.Panel.Children.Count - 1
            result.Add(DirectCast(editor.APane.Panel.Children(i), IAnimationPanelItem).Data)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Matches targets by position. An effect whose target is editor child 2 gets
    ''' presenter.Children(2), so both collections must hold the same order. CustomTransitionFrame
    ''' targets are passed through unchanged.
    ''' </summary>
    Friend Shared Function GetTargetsFromPresenter(editor As Editor, presenter As RunRenderer) As List(Of Object)
        Dim result As New List(Of Object)
        For i As Integer = 0 To editor.APane.Panel.Children.Count - 1
            Dim element As IAnimationPanelItem = editor.APane.Panel.Children(i)
            If TypeOf element.Target Is CustomTransitionFrame Then
                result.Add(element.Target)
            Else
                result.Add(presenter.Children(editor.Editor.Children.IndexOf(element.Target)))
            End If
        Next
        Return result
    End Function


#End Region
End Class

''' <summary>
''' Pairs a window style with a window state.
''' </summary>
Public Structure MainWindowState
    Public Style As WindowStyle
    Public State As WindowState
    Public Sub New(style As WindowStyle, state As WindowState)
        Me.State = state
        Me.Style = style
    End Sub
End Structure
