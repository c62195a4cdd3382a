Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Math
Imports System.Text.StringBuilder

Imports ZedGraph


Partial Friend Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI

#Region " Windows Form Designer generated code "

#End Region

End Class
