Namespace Alrevo.Import
    ''' <summary>Importer of the Dive Assistant logbook (data.mdb) that the import menu offers (see UnknownFormatImport).</summary>
    Public Class DiveAssistant
        Inherits UnknownFormatImport

        Public Sub New()
            MyBase.New("Dive Assistant logbook (data.mdb)")
        End Sub

        Public Overloads Sub CreatePreview(ByVal LogbookID As Integer)
            CreatePreview()
        End Sub
    End Class
End Namespace
