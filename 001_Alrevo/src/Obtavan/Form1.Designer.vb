Namespace Obtavan
Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents MenuItem24 As System.Windows.Forms.MenuItem
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
    Friend WithEvents ToolBarButton1 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton2 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton3 As System.Windows.Forms.ToolBarButton
    Friend WithEvents txtNitrox1 As System.Windows.Forms.ComboBox
    Friend WithEvents txtNitrox2 As System.Windows.Forms.ComboBox
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents chkOptions2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkOptions1 As System.Windows.Forms.CheckBox
    Friend WithEvents lblNav As System.Windows.Forms.Label
End Class
End Namespace
