Option Strict Off
Option Explicit On
Imports System
Imports System.ComponentModel
Imports System.Drawing.Graphics
Imports System.Drawing.Drawing2D
Imports System.Resources
Imports Microsoft.WindowsCE.Forms

Namespace Alrevo
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Vom Windows Form Designer generierter Code "

#End Region



End Class

End Namespace
