Imports System.ServiceProcess
Imports System.ComponentModel
Imports cView.clsDataStructures
Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D

Partial Public Class frmcViewMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

End Class
