#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider hands out one instance per thread, built on the first GetInstance call on
        ''' that thread.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        ''' <summary>
        ''' User reads this provider, so two threads that read User get two different User objects,
        ''' and repeated reads on one thread share a single object.
        ''' </summary>
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' Each thread gets its own MyWindows, so a window cached by one thread is never handed out
        ''' on another thread. This matters because a WPF window can only be used on the thread that
        ''' built it.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        ''' <summary>
        ''' Log hands out the calling thread's Log object from here, so code on separate threads
        ''' that writes through My.Log writes through separate Log instances.
        ''' </summary>
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Returns the application object for the running application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Global.SmartPresenterSimple.Application
            Get
                ' Throws InvalidCastException if the running Application is of another type, and
                ' yields Nothing when no Application exists yet.
                Return CType(Global.System.Windows.Application.Current, Global.SmartPresenterSimple.Application)
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' The first read on a thread builds the Computer object, and each later read on
                ' that thread returns that same reference.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                ' There is no caching beyond the provider, so the result depends only on the
                ' calling thread.
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Log follows the same per-thread pattern as Computer and User: one Log object per thread,
        ''' built on the first read there.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the collection of windows in this application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As [MyWindows]
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' MyWindows comes from a per-thread provider, so each thread gets its own set of
                ' default window instances.
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' MyGroupCollection names the Window base type and the create and dispose methods behind
        ''' one property per window class; the properties below all follow the same pattern.
        ''' </summary>
        <Global.System.Runtime.CompilerServices.CompilerGenerated(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class [MyWindows]

            ''' <summary>
            ''' The field caches the default instance. The getter builds a window only while the
            ''' field is Nothing and returns that same window afterwards. Because the field is
            ''' Public, a direct write skips the setter's check.
            ''' </summary>
            Public m_AnimationSettings As AnimationSettings
            ''' <summary>
            ''' A worked trace, with m_AnimationSettings starting as Nothing. The first read builds
            ''' a new AnimationSettings and stores it. The second read passes that stored reference
            ''' in and gets it back unchanged. Assigning Nothing clears the field, and the third
            ''' read then builds a second, distinct window.
            ''' </summary>
            Public Property AnimationSettings() As AnimationSettings
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    ' Create__Instance__ hands back a non-Nothing argument unchanged, so after the
                    ' first call this assignment stores the same reference again.
                    m_AnimationSettings = Create__Instance__(Of AnimationSettings)(m_AnimationSettings)
                    ' Returning the field rather than a local gives callers exactly the cached
                    ' reference, so later reads return the same object.
                    Return m_AnimationSettings
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As AnimationSettings)
                    ' Assigning the current value, including Nothing to an already empty slot,
                    ' does nothing.
                    If value Is m_AnimationSettings Then Return
                    ' Only Nothing is accepted, so a caller can drop the default instance but
                    ' never swap in another window.
                    If value IsNot Nothing Then
                        ' Assigning any other window, even another AnimationSettings, ends here
                        ' and leaves the cached field as it was.
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' The next get after this constructs a fresh window.
                    Me.Dispose__Instance__(Of AnimationSettings)(m_AnimationSettings)
                End Set
            End Property
            Public m_AnimWin As AnimWin
            ''' <summary>
            ''' The getter and setter repeat the AnimationSettings pattern exactly, so any change to
            ''' that pattern must be made in every window property alike.
            ''' </summary>
            Public Property AnimWin() As AnimWin
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    ' If AnimWin's constructor reads My.Windows.AnimWin, Create__Instance__ throws
                    ' InvalidOperationException. The assignment then never runs, so m_AnimWin
                    ' stays Nothing.
                    m_AnimWin = Create__Instance__(Of AnimWin)(m_AnimWin)
                    Return m_AnimWin
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As AnimWin)
                    If value Is m_AnimWin Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Dispose__Instance__ only clears the reference and does not close anything.
                    ' An AnimWin that is open stays open after this; it is merely no longer
                    ' cached.
                    Me.Dispose__Instance__(Of AnimWin)(m_AnimWin)
                End Set
            End Property
            Public m_ExceptionHandle As ExceptionHandle
            ''' <summary>
            ''' Reading ExceptionHandle creates the window as a side effect, so the property itself
            ''' never yields Nothing. To test whether a window exists without building one, read
            ''' m_ExceptionHandle instead.
            ''' </summary>
            Public Property ExceptionHandle() As ExceptionHandle
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    m_ExceptionHandle = Create__Instance__(Of ExceptionHandle)(m_ExceptionHandle)
                    Return m_ExceptionHandle
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As ExceptionHandle)
                    If value Is m_ExceptionHandle Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' The field is passed ByRef, so clearing the parameter inside
                    ' Dispose__Instance__ clears m_ExceptionHandle itself.
                    Me.Dispose__Instance__(Of ExceptionHandle)(m_ExceptionHandle)
                End Set
            End Property
            Public m_Export As Export
            Public Property Export() As Export
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    ' Create__Instance__ receives the field's current value by value. The cache is
                    ' filled only by writing its result back here.
                    m_Export = Create__Instance__(Of Export)(m_Export)
                    Return m_Export
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As Export)
                    ' Is compares references, so only the very same object counts as unchanged. A
                    ' distinct Export window falls through to the ArgumentException.
                    If value Is m_Export Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Export)(m_Export)
                End Set
            End Property
            Public m_FeedBack As FeedBack
            Public Property FeedBack() As FeedBack
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    ' Because MyWindows is per thread, reading FeedBack on two threads builds two
                    ' FeedBack windows, one cached on each thread.
                    m_FeedBack = Create__Instance__(Of FeedBack)(m_FeedBack)
                    Return m_FeedBack
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As FeedBack)
                    ' Assigning Nothing while the field is already Nothing returns here, and
                    ' Dispose__Instance__ is never called.
                    If value Is m_FeedBack Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of FeedBack)(m_FeedBack)
                End Set
            End Property
            Public m_LogWindow As LogWindow
            Public Property LogWindow() As LogWindow
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    ' An exception thrown by LogWindow's own constructor passes out of this getter
                    ' unchanged. Create__Instance__ still removes LogWindow from its in-progress
                    ' table in its Finally block, so a later read can try again.
                    m_LogWindow = Create__Instance__(Of LogWindow)(m_LogWindow)
                    Return m_LogWindow
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As LogWindow)
                    If value Is m_LogWindow Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of LogWindow)(m_LogWindow)
                End Set
            End Property
            Public m_PropEditor As PropEditor
            Public Property PropEditor() As PropEditor
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    ' As with every window property here, the getter calls New PropEditor() with
                    ' no arguments. That parameterless constructor is what the New constraint on
                    ' Create__Instance__ requires.
                    m_PropEditor = Create__Instance__(Of PropEditor)(m_PropEditor)
                    Return m_PropEditor
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As PropEditor)
                    If value Is m_PropEditor Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Once m_PropEditor is cleared, the next PropEditor read constructs a new
                    ' window rather than reusing the earlier one.
                    Me.Dispose__Instance__(Of PropEditor)(m_PropEditor)
                End Set
            End Property
            Public m_RateApp As RateApp
            Public Property RateApp() As RateApp
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    ' The first read of RateApp is what constructs it. Code that expects a RateApp
                    ' to exist must read the property, not the field.
                    m_RateApp = Create__Instance__(Of RateApp)(m_RateApp)
                    Return m_RateApp
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As RateApp)
                    If value Is m_RateApp Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of RateApp)(m_RateApp)
                End Set
            End Property
            Public m_Splash As Splash
            Public Property Splash() As Splash
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    ' If Splash is read while another window's constructor is running, that works:
                    ' only the outer window's type is in the in-progress table, not Splash.
                    m_Splash = Create__Instance__(Of Splash)(m_Splash)
                    Return m_Splash
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As Splash)
                    If value Is m_Splash Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Splash)(m_Splash)
                End Set
            End Property
            Public m_winDonate As winDonate
            Public Property winDonate() As winDonate
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    ' winDonate follows the same cache-on-first-read rule as the other window
                    ' properties.
                    m_winDonate = Create__Instance__(Of winDonate)(m_winDonate)
                    Return m_winDonate
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As winDonate)
                    If value Is m_winDonate Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of winDonate)(m_winDonate)
                End Set
            End Property
            Public m_Window1 As Window1
            Public Property Window1() As Window1
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    ' Window1, Window2 and Window8 each have their own field, so clearing one
                    ' never affects another's cached window.
                    m_Window1 = Create__Instance__(Of Window1)(m_Window1)
                    Return m_Window1
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As Window1)
                    If value Is m_Window1 Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Window1)(m_Window1)
                End Set
            End Property
            Public m_Window2 As Window2
            Public Property Window2() As Window2
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    m_Window2 = Create__Instance__(Of Window2)(m_Window2)
                    Return m_Window2
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As Window2)
                    If value Is m_Window2 Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Window2)(m_Window2)
                End Set
            End Property
            Public m_Window8 As Window8
            Public Property Window8() As Window8
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    m_Window8 = Create__Instance__(Of Window8)(m_Window8)
                    ' Both the Window8 check and the caching are per MyWindows instance, which
                    ' means per thread.
                    Return m_Window8
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As Window8)
                    If value Is m_Window8 Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Window8)(m_Window8)
                End Set
            End Property
            Public m_WinMain As WinMain
            Public Property WinMain() As WinMain
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Get
                    ' A worked trace: WinMain's constructor may read My.Windows.Splash. The table
                    ' then holds WinMain, Splash is added, built and removed, and WinMain
                    ' finishes. Reading My.Windows.WinMain inside that same constructor would
                    ' instead hit the ContainsKey check and throw.
                    m_WinMain = Create__Instance__(Of WinMain)(m_WinMain)
                    Return m_WinMain
                End Get
                <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
                Set(ByVal value As WinMain)
                    If value Is m_WinMain Then Return
                    If value IsNot Nothing Then
                        Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of WinMain)(m_WinMain)
                End Set
            End Property
            ''' <summary>
            ''' ThreadStatic gives each thread its own table, and the field starts as Nothing on
            ''' every thread, hence the Nothing check before first use.
            ''' </summary>
            <ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            ''' <summary>
            ''' Create__Instance__ returns a non-Nothing argument untouched. Otherwise it records T
            ''' in a per-thread table of types under construction, builds T, and removes the record.
            ''' The Window constraint limits T to WPF windows, and New permits New T().
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' Only a Nothing argument leads to construction, so creating a new instance always
                ' needs the field cleared first.
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' A type already recorded in this thread's table is refused with
                        ' InvalidOperationException rather than building another T. This stops a T
                        ' constructor that reads its own My.Windows property from recursing into
                        ' New T().
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' The first creation on this thread allocates the table.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' Add would throw for an existing key, but the check above has already thrown
                    ' in that case.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' The Finally runs whether New T() returns or throws. Without it, a failed
                    ' constructor would leave T in the table, and every later read of that
                    ' property on this thread would throw InvalidOperationException.
                    Try
                        ' The new window is not shown; callers call Show or ShowDialog themselves.
                        Return New T()
                    Finally
                        ' The table is kept after emptying, so later creations on this thread
                        ' reuse it instead of allocating another.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

        End Class

    End Module

End Namespace


#End If
