Imports TD.Plot

''' <summary>
''' Offers LigandTracer .ltr files to the open dialog. OpenFile shows an OpenLTDataForm for the
''' chosen file and wraps the dialog's result in a list.
''' </summary>
Public Class IRVIFormats
  Implements IOpenFormat

#Region " Implements IOpenFormat "
  Public ReadOnly Property ShowInOpenDialog() As Boolean Implements IOpenFormat.ShowInOpenDialog
    Get
      Return True
    End Get
  End Property
  Public ReadOnly Property CompanyLicenseCode() As String Implements IOpenFormat.CompanyLicenseCode
    Get
      ' ITabSeparatedFormat returns "*" here.
      Return "LTV-C"
    End Get
  End Property
  Public ReadOnly Property SystemLogo() As System.Drawing.Bitmap Implements IOpenFormat.SystemLogo
    Get
      Return GetBitmap(Me, "system.bmp")
    End Get
  End Property
  Public ReadOnly Property FileFormats() As String Implements IOpenFormat.FileFormats
    Get
      ' Windows Forms file-dialog filter syntax: a description, a pipe, then the pattern.
      Return "LigandTracer file (*.ltr)|*.ltr"

    End Get
  End Property
  Public Function OpenFile(ByVal parent As System.Windows.Forms.Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As System.Collections.ArrayList Implements IOpenFormat.OpenFile
    Dim openDataForm As New OpenLTDataForm
    Dim list As New ArrayList

    ' The list always holds exactly one element, whatever showDialog returns.
    list.Add(openDataForm.showDialog(parent, filename, maximizeDialog))
    Return list
  End Function
#End Region

End Class
