Imports TD.Plot

''' <summary>
''' Offers tab-separated .txt files to the open dialog. It uses the same OpenLTDataForm as the .ltr
''' format, so this format differs only in its filter, license code and logo lookup.
''' </summary>
Public Class ITabSeparatedFormat
  Implements IOpenFormat

#Region " Implements IOpenFormat "
  Public ReadOnly Property ShowInOpenDialog() As Boolean Implements IOpenFormat.ShowInOpenDialog
    Get
      Return True
    End Get
  End Property
  Public ReadOnly Property CompanyLicenseCode() As String Implements IOpenFormat.CompanyLicenseCode
    Get
      ' IRVIFormats returns a different code here.
      Return "*"
    End Get
  End Property
  Public ReadOnly Property SystemLogo() As System.Drawing.Bitmap Implements IOpenFormat.SystemLogo
    Get
      Return GetBitmap(Me, "system.bmp")
    End Get
  End Property


  Public ReadOnly Property FileFormats() As String Implements IOpenFormat.FileFormats
    Get
      ' Same filter syntax as the .ltr format: a description, a pipe, then the pattern.
      Return "Tab separated (*.txt)|*.txt"
    End Get
  End Property
  Public Function OpenFile(ByVal parent As System.Windows.Forms.Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As System.Collections.ArrayList Implements IOpenFormat.OpenFile
    Dim openDataForm As New OpenLTDataForm
    Dim list As New ArrayList

    ' One dialog result per call, so the returned list always has a single element.
    list.Add(openDataForm.showDialog(parent, filename, maximizeDialog))
    Return list
  End Function
#End Region

End Class
