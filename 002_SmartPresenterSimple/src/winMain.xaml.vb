' Starts the application and sets up its main, preview and test windows. The shared main runs
' first: it registers initDlls so referenced DLLs can be loaded from embedded resources, then runs
' WinMain. The WinMain constructor shows a splash screen and compares a disk id with a stored one.
' It then registers the two file extensions in the registry, starts MainWindowManager and opens a
' file passed on the command line. Window2 keeps a single visible window that shows a geometry,
' and Window8 holds test buttons that fill the editor with rectangles and log the property changes
' of a RunItem.
Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.Win32
Imports WPFControls
Imports AviFile

''' <summary>
''' Interaction logic for Window1.xaml
''' </summary>
Partial Public Class Window1

End Class

''' <summary>
''' Interaction logic for Window2.xaml
''' </summary>
Partial Public Class Window2
    ''' <summary>
    ''' Backing instance for Current; it is Friend, so other code in the assembly can replace or
    ''' clear it.
    ''' </summary>
    Friend Shared _Current As Window2

    Public Shared ReadOnly Property Current As Window2
        Get
            ' The cached window is reused only while its Visibility is Visible; when it is Nothing
            ' or not visible, a new window is created and shown. So each call returns a shown
            ' window.
            If _Current IsNot Nothing AndAlso _Current.Visibility = Windows.Visibility.Visible Then
                Return _Current
            Else
                _Current = New Window2
                _Current.Show()
                Return _Current
            End If
        End Get
    End Property

    Public Sub SetPath(ByVal p As System.Windows.Media.Geometry)
        p1.Data = p
    End Sub
End Class

Partial Public Class Window8
    ''' <summary>
    ''' Must be set before Button2, Button8 or the Activated handler run, since they all dereference
    ''' it.
    ''' </summary>
    Public WithEvents Editor As Editor

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button4.Click
        ListBox1.Items.Clear()
    End Sub

    Private Sub Button8_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button8.Click
        Dim cnt As Integer = 300
        ' Spreads cnt rectangles at even angles: rotation is 360*i/cnt with floating division, so
        ' i=75 gives 90 degrees. Each is placed from the origin along that angle at a random
        ' distance in the range from 200 up to but not including 2200.
        For i As Integer = 0 To cnt - 1
            Dim r As New EditRect
            r.Width = 100
            r.Height = 100
            r.Rotation = 360 * i / cnt
            r.vSet("Property.Fill", Colors.Red, Nothing)
            r.Location = WPFControls.Math2D.GetPointAt(New Point(0, 0), 200 + Rnd() * 2000, r.Rotation)
            Editor.Editor.Add(r, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Transforms rendererPoint about the origin with the given rotation and scale, then packs the
    ''' scale, rotation and the resulting X and Y into a new AnimationFrame.
    ''' </summary>
    Public Shared Function GetFrameAt(ByVal scale As Double, ByVal rotation As Double, ByVal rendererPoint As Point) As AnimationFrame
        rendererPoint = Math2D.GetPointAt(New Point(0, 0), rendererPoint, rotation, scale)
        Dim frmFrom As New AnimationFrame(scale, rotation, rendererPoint.X, rendererPoint.Y)
        Return frmFrom

    End Function

    Public Shared Function GetFrameAt(ByVal scale As Double, ByVal rotation As Double, ByVal rendererPoint As Point, ByVal backPoint As Point, ByVal back As FrameworkElement) As AnimationFrame
        rendererPoint = Math2D.GetPointAt(New Point(0, 0), rendererPoint, rotation, scale)
        ' Shifts the transformed point by backPoint minus the centre of back. For example, back at
        ' 800x600 with backPoint (500,300) has centre (400,300), so (100,0) is added. Before
        ' layout, ActualWidth and ActualHeight are 0, so the whole of backPoint is added.
        Dim res = New Point(back.ActualWidth / 2, back.ActualHeight / 2)
        res = backPoint - res
        rendererPoint += res
        Dim frmFrom As New AnimationFrame(scale, rotation, rendererPoint.X, rendererPoint.Y)
        Return frmFrom

    End Function

    Private Sub Window8_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        Editor.DropDown.Hide()
    End Sub

    ''' <summary>
    ''' Assigning a new RunItem here moves the PropertyChanged handler from the old item to the new
    ''' one.
    ''' </summary>
    Friend WithEvents item As RunItem

    Private Sub item_PropertyChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles item.PropertyChanged
        ' Logs each change as "Name:  value", using an empty string for a Nothing value, and
        ' selects the newest entry.
        ListBox1.Items.Add(e.Property.Name + ":  " + If(e.NewValue Is Nothing, "", e.NewValue.ToString))
        ListBox1.SelectedIndex = ListBox1.Items.Count - 1
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click
        ' Watches the first child of the presenter's renderer, so the renderer needs at least one
        ' child.
        item = MainWindowManager.Current.Presenter.RRenderer.Children(0)
    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button2.Click
        ' Same layout as Button8, with 100 rectangles placed 3.6 degrees apart.
        Dim cnt As Integer = 100
        For i As Integer = 0 To cnt - 1
            Dim r As New EditRect
            r.Width = 100
            r.Height = 100
            r.Rotation = 360 * i / cnt
            r.vSet("Property.Fill", Colors.Red, Nothing)
            r.Location = WPFControls.Math2D.GetPointAt(New Point(0, 0), 200 + Rnd() * 2000, r.Rotation)
            Editor.Editor.Add(r, Nothing)
        Next
    End Sub
End Class

''' <summary>
''' Interaction logic for WinMain.xaml
''' </summary>
Partial Public Class WinMain

    ''' <summary>
    ''' AssemblyResolve handler. It builds the resource name from the simple name of the requested
    ''' assembly, so a request for "AviFile, Version=…" looks up "SmartPresenterSimple.AviFile.dll".
    ''' It returns Nothing when there is no such resource, so the load fails as it would without
    ''' this handler.
    ''' </summary>
    Public Shared Function initDlls(ByVal sender As Object, ByVal args As Object) As Object
        Dim resourceName As String = "SmartPresenterSimple." + New System.Reflection.AssemblyName(CStr(args.Name)).Name + ".dll"
        Using stream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            If stream Is Nothing Then
                Return Nothing
            End If
            ' The array's upper bound is Length-1, so it holds exactly Length bytes.
            Dim assemblyData(CInt(stream.Length - 1)) As Byte
            stream.Read(assemblyData, 0, assemblyData.Length)
            Return System.Reflection.Assembly.Load(assemblyData)
        End Using
    End Function

    ''' <summary>
    ''' WPF needs an STA thread. The resolve handler is added before WinMain is constructed, because
    ''' WinMain uses types from the referenced libraries.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub main(ByVal vals As String())
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf initDlls
        Dim app As New Application
        app.Run(New WinMain)
    End Sub

    ''' <summary>
    ''' Writes the extension's default value as KeyName, and writes the description, icon and the
    ''' open and edit commands under KeyName. Both commands run the quoted executable with the
    ''' quoted file path. The Finally block closes the keys even when a write throws.
    ''' </summary>
    Public Shared Sub SetAssociation(ByVal Extension As String, ByVal KeyName As String, ByVal OpenWith As String, ByVal FileDescription As String)
        Dim BaseKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(Extension)
        Dim CurrentUser As RegistryKey
        Dim OpenMethod As RegistryKey = Nothing
        Dim Shell As RegistryKey = Nothing
        Try
            BaseKey.SetValue("", KeyName)
            OpenMethod = Registry.ClassesRoot.CreateSubKey(KeyName)
            OpenMethod.SetValue("", FileDescription)
            Using IconKey As RegistryKey = OpenMethod.CreateSubKey("DefaultIcon")
                ' The ",0" suffix picks the first icon resource in the executable.
                IconKey.SetValue("", """" & OpenWith & """,0")
            End Using
            Shell = OpenMethod.CreateSubKey("Shell")
            Using EditKey As RegistryKey = Shell.CreateSubKey("edit"), EditCommand As RegistryKey = EditKey.CreateSubKey("command")
                EditCommand.SetValue("", """" & OpenWith & """ ""%1""")
            End Using
            Using OpenKey As RegistryKey = Shell.CreateSubKey("open"), OpenCommand As RegistryKey = OpenKey.CreateSubKey("command")
                OpenCommand.SetValue("", """" & OpenWith & """ ""%1""")
            End Using
        Finally
            BaseKey.Close()
            If Shell IsNot Nothing Then Shell.Close()
            If OpenMethod IsNot Nothing Then OpenMethod.Close()
        End Try
        ' Opened writable. When the user has no per-extension entry, this returns Nothing and the
        ' step is skipped.
        CurrentUser = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\" & Extension, True)
        If CurrentUser IsNot Nothing Then
            ' Removes the user's own program choice so it does not override the new association.
            ' False means a missing UserChoice does not throw.
            CurrentUser.DeleteSubKey("UserChoice", False)
            CurrentUser.Close()
        End If
        ' Sends the shell's association-changed event so Explorer refreshes icons and handlers.
        FileAssociation.SHChangeNotify(&H8000000UI, 0UI, IntPtr.Zero, IntPtr.Zero)
    End Sub

    Public Sub New()
        ' The splash is shown before the slow start-up work and closed in WinMain_Loaded.
        splash = New Splash
        splash.Show()
        LogWindow.HDD = SmartPresenterSimple.Security.FingerPrint.DiskId()
        Dim args As String()
        ' When the disk id differs from the one stored in AppSettings, the log window is shown.
        If LogWindow.HDD <> AppSettings.hdd Then
            LogWindow.ShowLog()
        End If
        InitializeComponent()
        ' Writing under ClassesRoot can throw, for example without the needed rights. Any error is
        ' swallowed so start-up continues without the association.
        Try
            SetAssociation(".branonor", "Branonor editable presentation file", My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe", "Branonor File")
            SetAssociation(".notzyx", "Branonor editable presentation file", My.Application.Info.DirectoryPath & "\" & My.Application.Info.AssemblyName & ".exe", "Notzyx File")
        Catch ex As Exception
        End Try
        ' args(0) is the program path, so args(1) is the first real argument, such as a file
        ' opened by double-click.
        args = Environment.GetCommandLineArgs()
        ' Must run before MainWindowManager.Current is used below.
        MainWindowManager.StartAsNew(Me)
        If args IsNot Nothing AndAlso args.Length > 1 Then
            If System.IO.File.Exists(args(1)) Then
                ' The extension is compared in lower case, so ".BRANONOR" also matches. A file
                ' with any other extension is ignored.
                If args(1).Length > 0 AndAlso args(1).ToLower.EndsWith(".branonor") Then
                    MainWindowManager.Current.StartPage.TryOpenFile(args(1), False)
                ElseIf args(1).Length > 0 AndAlso args(1).ToLower.EndsWith(".notzyx") Then
                    MainWindowManager.Current.StartPage.TryOpenExportedFile(args(1))
                End If
            End If
        End If
    End Sub

    Public Class FileAssociation

        ' Associate file extension with progID, description, icon and application
        Public Shared Sub Associate(ByVal [extension] As String, _
ByVal progID As String, _
ByVal description As String, _
ByVal icon As String, _
ByVal application As String)
            ' The extension key is written before progID is checked.
            Registry.ClassesRoot.CreateSubKey([extension]).SetValue("", progID)

            If Not (progID Is Nothing) AndAlso progID.Length > 0 Then
                Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey(progID)
                    If Not (description Is Nothing) Then
                        key.SetValue("", description)
                    End If
                    If Not (icon Is Nothing) Then
                        key.CreateSubKey("DefaultIcon").SetValue("", ToShortPathName(icon))
                    End If
                    If Not (application Is Nothing) Then
                        ' The short path form avoids spaces, so the program path is not quoted;
                        ' only the %1 argument is.
                        key.CreateSubKey("Shell\Open\Command").SetValue("", ToShortPathName(application) + Convert.ToString(" ""%1"""))
                        key.CreateSubKey("Shell\edit\Command").SetValue("", ToShortPathName(application) + Convert.ToString(" ""%1"""))
                    End If
                End Using
            End If
        End Sub

        ' Return true if extension already associated in registry
        Public Shared Function IsAssociated(ByVal [extension] As String) As Boolean
            ' Checks only that the extension key exists, not which program it points to.
            Return (Registry.ClassesRoot.OpenSubKey([extension], False) IsNot Nothing)
        End Function

        ''' <summary>
        ''' Declaration of the shell32 function; the empty body is filled by the runtime's platform
        ''' invoke.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("shell32.dll", EntryPoint:="SHChangeNotify", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
        Public Shared Sub SHChangeNotify(ByVal wEventId As UInteger, ByVal uFlags As UInteger, ByVal dwItem1 As IntPtr, ByVal dwItem2 As IntPtr)

        End Sub

        <System.Runtime.InteropServices.DllImportAttribute("Kernel32.dll")> _
        Private Shared Function GetShortPathName(ByVal lpszLongPath As String, <System.Runtime.InteropServices.Out()> ByVal lpszShortPath As System.Text.StringBuilder, _
        ByVal cchBuffer As UInteger) As UInteger
        End Function

        ''' <summary>
        ''' Asks Windows for the short form of the path in a 1000-character buffer and returns the
        ''' buffer's text.
        ''' </summary>
        Private Shared Function ToShortPathName(ByVal longName As String) As String
            Dim s As New System.Text.StringBuilder(1000)
            Dim iSize As UInteger = CType(s.Capacity, UInteger)
            Dim iRet As UInteger = GetShortPathName(longName, s, iSize)
            Return s.ToString()
        End Function
    End Class

    Private Sub WinMain_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' With an editor open, the close is cancelled when CloseEditor returns False.
        If MainWindowManager.Current.Editor IsNot Nothing Then
            e.Cancel = Not MainWindowManager.Current.Editor.CloseEditor
        End If
        If Not e.Cancel Then
            ' Runs only when the close was not cancelled.
            winDonate.ShowAndCloseApp()
        End If
    End Sub

    Dim splash As Splash

    Private Sub WinMain_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        splash.Close()
    End Sub

    Private Sub WinMain_StylusSystemGesture(sender As System.Object, e As System.Windows.Input.StylusSystemGestureEventArgs) Handles Me.StylusSystemGesture

    End Sub

End Class
