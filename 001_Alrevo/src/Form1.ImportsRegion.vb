#Region "Imports"
Imports System
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Drawing.Printing
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Security.Cryptography

Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Forms.Form
Imports Microsoft
Imports Microsoft.WindowsCE.Forms

Imports Resco
Imports Resco.Controls.DetailView
Imports Resco.Controls.AdvancedList

#End Region

Namespace Alrevo
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

End Class
End Namespace
