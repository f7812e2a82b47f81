Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' The shared skin is merged before any window is made, since WinMain.main creates the first
    ''' window before Run.
    ''' </summary>
    Public Sub New()
        Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("/SmartPresenterSimple;component/Editor_Skin.xaml", UriKind.Relative)})
    End Sub

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.
    Private Sub Application_DispatcherUnhandledException(ByVal sender As System.Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' Marking the exception handled keeps the application running after any unhandled
        ' UI-thread exception. The error is shown instead.
        e.Handled = True
        ExceptionHandle.ShowError(e.Exception)
    End Sub

    ''' <summary>
    ''' Each read builds a new AssemblyInfo.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerHidden()>
    Friend ReadOnly Property Info As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
