Imports System.IO


''' <summary>
''' Reader for Braverix files; the open form does the actual parsing.
''' </summary>
Public Class IBraverixFormat
    Implements IOpenFormat

    Public ReadOnly Property ShowInOpenDialog() As Boolean Implements IOpenFormat.ShowInOpenDialog
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CompanyLicenseCode() As String Implements IOpenFormat.CompanyLicenseCode
        Get
            Return "LTV-E"
        End Get
    End Property

    Public ReadOnly Property FileFormats() As String Implements IOpenFormat.FileFormats
        Get
            ' The description and pattern are separated by a pipe, and the handler uses this same
            ' text for the dialog filter and for extension matching.
            Return "Braverix A100/200 file (*.att)|*.att"
        End Get
    End Property

    Public Function OpenFile(ByVal parentForm As Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As System.Collections.ArrayList Implements IOpenFormat.OpenFile
        Dim openForm As New OpenBraverixDataForm
        OpenFile = New ArrayList
        ' The dialog's result goes into a one-element list to fit the interface, which allows
        ' several results per file.
        OpenFile.Add(openForm.ShowDialog(parentForm, filename, maximizeDialog))

    End Function

    Public ReadOnly Property SystemLogo() As System.Drawing.Bitmap Implements IOpenFormat.SystemLogo
        Get
            ' The logo is fetched by resource name through GetBitmap.
            Return GetBitmap(Me, "braverix.bmp")
        End Get
    End Property
End Class
