Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
'''   Garvanor SPR file format
''' </summary>
Public Class IGarvanorFormat
	Implements IOpenFormat

	Public ReadOnly Property ShowInOpenDialog() As Boolean Implements IOpenFormat.ShowInOpenDialog
		Get
			Return True
		End Get
	End Property

	Public ReadOnly Property CompanyLicenseCode() As String Implements IOpenFormat.CompanyLicenseCode
		Get
			Return "LTV-M"
		End Get
	End Property

	Public ReadOnly Property SystemLogo() As System.Drawing.Bitmap Implements IOpenFormat.SystemLogo
		Get
			Return [Global].GetBitmap(Me, "garvanorLogo80.png")
		End Get
	End Property

	Public ReadOnly Property FileFormats() As String Implements IOpenFormat.FileFormats
		Get
			' Uses the Windows Forms filter syntax of description, then a bar, then a pattern, so
			' the dialog offers only *.trc files.
			Return "Garvanor SPR file (*.trc)|*.trc"
		End Get
	End Property

	''' <summary>
	''' Opens the chosen file in a new OpenGarvanorDataForm shown over parent, and returns the
	''' dialog's result wrapped in a list.
	''' </summary>
	Public Function OpenFile(ByVal parent As System.Windows.Forms.Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As System.Collections.ArrayList Implements IOpenFormat.OpenFile
		Dim dlg As New OpenGarvanorDataForm
		Dim selectedData As New ArrayList
		' The showDialog result is added even if it is Nothing, so the returned list always holds
		' exactly one entry.
		selectedData.Add(dlg.showDialog(parent, filename, maximizeDialog))
		Return selectedData
	End Function


End Class
