Namespace Alrevo.Import
    ''' <summary>
    ''' Importer of the Oceanlog 2.x logbook (.dlg/.dec) that the import menu offers. The layout of this
    ''' format is not known to this build, so it reads no dives: CreatePreview reports that through
    ''' ImportError and leaves the preview empty.
    ''' </summary>
    Public Class Oceanlog2
        Inherits ImportBase

        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        Public Event ImportError(ErrorMessage As String)

        Public Property SumWeight As Boolean

        Public Overrides Sub CreatePreview()
            ClearPreview()
            RaiseEvent ImportError("This build cannot read the Oceanlog 2.x logbook (.dlg/.dec).")
        End Sub

        Public Overrides Sub Import()
            ClearDives()
        End Sub
    End Class
End Namespace
