Namespace Alrevo
''' <summary>
''' Code-behind for frmReg2.xaml, whose markup checks optCode60 by default.
''' </summary>
Public Class frmReg2

End Class
End Namespace
