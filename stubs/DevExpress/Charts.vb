' Stand-in for DevExpress WPF, namespace DevExpress.Xpf.Charts: drawing charts is a renderer's work,
' so the chart control holds the diagram, titles and legend it is given.
Namespace DevExpress.Xpf.Charts

    Public Class ChartControl
        Inherits ContentControl
    End Class

End Namespace
