Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail
Imports System.Windows.Forms.DataFormats
Imports Resco.AdvancedList.CF2
Imports Resco.Controls.AdvancedList


Namespace Alrevo
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

End Class

End Namespace
