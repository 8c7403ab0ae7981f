Imports cViewTreeCLASSNAMESPACE
Imports cView.modcView
Partial Public Class frmcViewMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
#End Region

End Class
