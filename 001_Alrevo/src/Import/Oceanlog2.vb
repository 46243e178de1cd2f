Namespace Alrevo.Import
    ''' <summary>Importer of the Oceanlog 2.x logbook (.dlg/.dec) that the import menu offers (see UnknownFormatImport).</summary>
    Public Class Oceanlog2
        Inherits UnknownFormatImport

        Public Sub New()
            MyBase.New("Oceanlog 2.x logbook (.dlg/.dec)")
        End Sub

        Public Property SumWeight As Boolean
    End Class
End Namespace
