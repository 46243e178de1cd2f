' Stand-in for DevExpress (namespaces DevExpress.Data, DevExpress.Utils and DevExpress.Xpf.Core.Native):
' the enumerations and the visual-tree helper that the grid's callers use.
Namespace DevExpress.Data

    Public Enum UnboundColumnType
        Bound
        [Integer]
        [Decimal]
        DateTime
        [String]
        [Boolean]
        [Object]
    End Enum

    Public Enum SummaryItemType
        Sum
        Min
        Max
        Count
        Average
        Custom
        None
    End Enum

    Public Enum CustomSummaryProcess
        Start
        Calculate
        Finalize
    End Enum

End Namespace

Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [True]
        [False]
        [Default]
    End Enum

End Namespace

Namespace DevExpress.Xpf.Core.Native

    Public NotInheritable Class LayoutHelper
        ''' <summary>The element itself or its nearest visual or logical parent of type T, or Nothing.</summary>
        Public Shared Function FindParentObject(Of T As Class)(element As DependencyObject) As T
            While element IsNot Nothing
                If TypeOf element Is T Then Return CType(CObj(element), T)
                element = If(TypeOf element Is Visual OrElse TypeOf element Is Media3D.Visual3D, VisualTreeHelper.GetParent(element), LogicalTreeHelper.GetParent(element))
            End While
            Return Nothing
        End Function
    End Class

End Namespace
