' Wraps one PrintDocument so that derived classes only need to handle its PrintPage event. The
' properties pass orientation, printer, document name and margins straight through to that
' document. Print or Preview starts the job, and the job raises PrintPage in the subclass.
Imports System.Drawing.Printing
Imports System.Windows.Forms

Namespace Alrevo.Printing
''' <summary>
''' Base class for printing
''' </summary>
Public MustInherit Class PrintObjectBase
    ''' <summary>
    ''' WithEvents lets each subclass attach its page drawing through Handles PD.PrintPage.
    ''' </summary>
    Protected WithEvents PD As PrintDocument = New PrintDocument
    Protected PrintPrev As PrintPreviewDialog = New PrintPreviewDialog

    Public Property Landscape() As Boolean
        Get
            Return PD.DefaultPageSettings.Landscape
        End Get
        Set(value As Boolean)
            PD.DefaultPageSettings.Landscape = value
        End Set
    End Property

    Public Property Printer() As PrinterSettings
        Get
            Return PD.PrinterSettings
        End Get
        Set(value As PrinterSettings)
            PD.PrinterSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the Document
    ''' </summary>
    Public Property DocumentName() As String
        Get
            Return PD.DocumentName
        End Get
        Set(value As String)
            PD.DocumentName = value
        End Set
    End Property

    Public Property Margin() As Margins
        Get
            Return PD.DefaultPageSettings.Margins
        End Get
        Set(ByVal value As Margins)
            PD.DefaultPageSettings.Margins = value
        End Set
    End Property

    ''' <summary>
    ''' Prints the document
    ''' </summary>
    Public Sub Print()
        PD.Print()
    End Sub

    ''' <summary>
    ''' Shows a Print preview dialog
    ''' </summary>
    Public Sub Preview()
        ' The dialog is bound to the document only here, so the preview renders pages through the
        ' same PrintPage handler that Print uses.
        PrintPrev.Document = PD
        PrintPrev.WindowState = FormWindowState.Maximized
        PrintPrev.ShowDialog()
    End Sub

End Class
End Namespace
