Namespace Alrevo.Import
    ''' <summary>
    ''' Importer of the DiverLog logbook (.db3/.bak) that the import menu offers. The layout of this
    ''' format is not known to this build, so it reads no dives: CreatePreview reports that through
    ''' ImportError and leaves the preview empty.
    ''' </summary>
    Public Class DiverLog
        Inherits ImportBase

        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        Public Event ImportError(ErrorMessage As String)

        Public Overrides Sub CreatePreview()
            ClearPreview()
            RaiseEvent ImportError("This build cannot read the DiverLog logbook (.db3/.bak).")
        End Sub

        Public Overrides Sub Import()
            ClearDives()
        End Sub
    End Class
End Namespace
