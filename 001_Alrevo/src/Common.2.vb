Namespace Alrevo
    ''' <summary>
    ''' The members of Common that name windows and themes. They are properties, so that Common's
    ''' other members load where these types cannot.
    ''' </summary>
    Partial Public Module Common

        Private m_MainForm As Object

        Public Property MainForm As ao
            Get
                Return m_MainForm
            End Get
            Set(value As ao)
                m_MainForm = value
            End Set
        End Property

        Private m_DevExpressTheme As Object

        ''' <summary>
        ''' The DevExpress theme chosen in the settings (Mainwindow\Theme2), until the settings window
        ''' sets another.
        ''' </summary>
        Public Property DevExpressTheme As DevExpress.Xpf.Core.Theme
            Get
                If m_DevExpressTheme Is Nothing Then m_DevExpressTheme = DevExpress.Xpf.Core.Theme.FindTheme(Settings.GetString("Mainwindow", "Theme2", "Office2010Silver"))
                Return m_DevExpressTheme
            End Get
            Set(value As DevExpress.Xpf.Core.Theme)
                m_DevExpressTheme = value
            End Set
        End Property

    End Module
End Namespace
