Option Strict Off
Option Explicit On 
Imports Microsoft.VisualBasic.Compatibility
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports cView.cGlobals
Partial Public Class frmcViewMain
	Inherits System.Windows.Forms.Form
End Class
