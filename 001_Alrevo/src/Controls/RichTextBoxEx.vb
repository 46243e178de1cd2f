Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Namespace Alrevo.Controls
    ''' <summary>
    ''' A Windows Forms RichTextBox that renders its formatted text onto a printer page
    ''' (EM_FORMATRANGE), page by page, for PrintRichtTextBox.
    ''' </summary>
    Public Class RichTextBoxEx
        Inherits System.Windows.Forms.RichTextBox

        <StructLayout(LayoutKind.Sequential)>
        Private Structure RECT
            Public Left, Top, Right, Bottom As Integer
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Private Structure CHARRANGE
            Public cpMin, cpMax As Integer
        End Structure

        <StructLayout(LayoutKind.Sequential)>
        Private Structure FORMATRANGEINFO
            Public hdc As IntPtr
            Public hdcTarget As IntPtr
            Public rc As RECT
            Public rcPage As RECT
            Public chrg As CHARRANGE
        End Structure

        Private Const EM_FORMATRANGE As Integer = &H400 + 57

        <DllImport("user32.dll")>
        Private Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' Draws (or with MeasureOnly only measures) the characters from CharFrom to CharTo inside the
        ''' page's margins and returns the index of the first character that did not fit.
        ''' </summary>
        Public Function FormatRange(MeasureOnly As Boolean, e As PrintPageEventArgs, CharFrom As Integer, CharTo As Integer) As Integer
            ' The page is given in twips: 1/100 inch times 14.4.
            Dim Range As New FORMATRANGEINFO With {
                .chrg = New CHARRANGE With {.cpMin = CharFrom, .cpMax = CharTo},
                .rc = ToTwips(e.MarginBounds),
                .rcPage = ToTwips(e.PageBounds)}
            Dim hdc As IntPtr = e.Graphics.GetHdc()
            Range.hdc = hdc
            Range.hdcTarget = hdc
            Dim lParam As IntPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(Range))
            Try
                Marshal.StructureToPtr(Range, lParam, False)
                Return SendMessage(Handle, EM_FORMATRANGE, If(MeasureOnly, IntPtr.Zero, New IntPtr(1)), lParam).ToInt32()
            Finally
                Marshal.FreeCoTaskMem(lParam)
                e.Graphics.ReleaseHdc(hdc)
            End Try
        End Function

        ''' <summary>Frees what the control cached for FormatRange; call it once the document is printed.</summary>
        Public Sub FormatRangeDone()
            SendMessage(Handle, EM_FORMATRANGE, IntPtr.Zero, IntPtr.Zero)
        End Sub

        Private Shared Function ToTwips(Bounds As System.Drawing.Rectangle) As RECT
            Return New RECT With {.Left = CInt(Bounds.Left * 14.4), .Top = CInt(Bounds.Top * 14.4), .Right = CInt(Bounds.Right * 14.4), .Bottom = CInt(Bounds.Bottom * 14.4)}
        End Function
    End Class
End Namespace
