' Stand-in for the PropertyGridEx library (not served by any registry here): the Windows Forms
' property grid, and the collection of named values it shows.
Namespace PropertyGridEx

    Public Class PropertyGridEx
        Inherits System.Windows.Forms.PropertyGrid
    End Class

    Public Class CustomProperty
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class CustomPropertyCollection
        Inherits List(Of CustomProperty)
    End Class

End Namespace
