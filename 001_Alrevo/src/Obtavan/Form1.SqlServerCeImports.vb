Imports System.Data.SqlServerCe
Imports System.Data.SqlTypes

Namespace Obtavan
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


End Class
End Namespace
