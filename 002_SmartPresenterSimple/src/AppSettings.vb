''' <summary>
''' Keeps six user preferences in the per-user store that Visual Basic's GetSetting and SaveSetting
''' use. All of them sit under application name "Branonor" and section "Notvals", and each key is
''' named like its property. Nothing is cached: every get reads the store and every set writes to it
''' at once. Values are stored as text, so the Boolean getters rely on implicit conversion of the
''' returned string. A missing key yields the given default, such as True for RunFullScreen or an
''' empty string for the text keys.
''' </summary>
Public Class AppSettings

    Public Shared Property MouseClickMode() As Boolean
        Get
            Return GetSetting("Branonor", "Notvals", "MouseClickMode", False)
        End Get
        Set(ByVal value As Boolean)
            SaveSetting("Branonor", "Notvals", "MouseClickMode", value)
        End Set
    End Property

    Public Shared Property RunFullScreen() As Boolean
        Get
            Return GetSetting("Branonor", "Notvals", "RunFullScreen", True)
        End Get
        Set(ByVal value As Boolean)
            SaveSetting("Branonor", "Notvals", "RunFullScreen", value)
        End Set
    End Property

    Public Shared Property user() As String
        Get
            Return GetSetting("Branonor", "Notvals", "user", "")
        End Get
        Set(ByVal value As String)
            SaveSetting("Branonor", "Notvals", "user", value)
        End Set
    End Property

    Public Shared Property mail() As String
        Get
            Return GetSetting("Branonor", "Notvals", "mail", "")
        End Get
        Set(ByVal value As String)
            SaveSetting("Branonor", "Notvals", "mail", value)
        End Set
    End Property

    Public Shared Property hdd() As String
        Get
            Return GetSetting("Branonor", "Notvals", "hdd", "")
        End Get
        Set(ByVal value As String)
            SaveSetting("Branonor", "Notvals", "hdd", value)
        End Set
    End Property
    Public Shared Property Setting() As String
        Get
            Return GetSetting("Branonor", "Notvals", "Setting", "")
        End Get
        Set(ByVal value As String)
            SaveSetting("Branonor", "Notvals", "Setting", value)
        End Set
    End Property
End Class
