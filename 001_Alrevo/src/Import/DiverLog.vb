Namespace Alrevo.Import
    ''' <summary>Importer of the DiverLog logbook (.db3/.bak) that the import menu offers (see UnknownFormatImport).</summary>
    Public Class DiverLog
        Inherits UnknownFormatImport

        Public Sub New()
            MyBase.New("DiverLog logbook (.db3/.bak)")
        End Sub
    End Class
End Namespace
