Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Namespace Obtavan

End Namespace
