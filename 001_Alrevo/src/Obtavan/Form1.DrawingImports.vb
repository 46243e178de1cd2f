Imports System
Imports System.Math
Imports System.Data.SqlServerCe
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Drawing.Imaging
Imports Resco.Controls.AdvancedList
Imports Resco.Controls.DetailView
Imports Microsoft.WindowsCE.Forms
Namespace Obtavan
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Vom Windows Form Designer generierter Code "

#End Region

End Class
End Namespace
