' Test form that reads settings and opens the logbook on load, then offers buttons that each make
' a quick backup before running one database repair routine.
Namespace Alrevo
Public Class frmTest

#Region "Form Manipulation (Key Events/Load/Close)"

    Private Sub frmTest_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' read settings
        ReadSettings()
        ' The logbook is opened only after the settings have been read.
        OpenLogbook()
    End Sub

    ''' <summary>
    ''' The empty handler lets closing proceed unchanged.
    ''' </summary>
    Private Sub frmTest_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    End Sub

#End Region

    Private Sub btnFixIDs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFixIDs.Click
        ' The backup is made before the repair call, as in every repair button here.
        Alrevo.Tools.Backup.QuickBackup()
        Alrevo.Tools.Database.FixLogbookLinks(True)
    End Sub

    Private Sub btnFixText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFixText.Click
        Alrevo.Tools.Backup.QuickBackup()
        ' This differs from btnFixIDs only in the argument: False here, True there.
        Alrevo.Tools.Database.FixLogbookLinks(False)
    End Sub

    Private Sub btnAutoCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoCreate.Click
        Alrevo.Tools.Backup.QuickBackup()
        Alrevo.Tools.Database.AutoCreateLinks()
    End Sub

    Private Sub btnFixConcurrency_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFixConcurrency.Click
        Alrevo.Tools.Backup.QuickBackup()
        Alrevo.Tools.Database.FixConcurrencyError()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Closing raises FormClosing, which reaches the empty handler above.
        Me.Close()
    End Sub

    Private Sub btnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTest.Click

    End Sub
End Class
End Namespace
