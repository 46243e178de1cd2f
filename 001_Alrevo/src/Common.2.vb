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

        ''' <summary>
        ''' The DevExpress theme chosen in the settings (Mainwindow\Theme2).
        ''' </summary>
        Public ReadOnly Property DevExpressTheme As DevExpress.Xpf.Core.Theme
            Get
                Return DevExpress.Xpf.Core.Theme.FindTheme(Settings.GetString("Mainwindow", "Theme2", "Office2010Silver"))
            End Get
        End Property

    End Module
End Namespace
