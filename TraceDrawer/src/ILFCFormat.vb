Imports System.Collections

''' <summary>
''' Open-format entry for *.lfc files, handing the work to OpenLFCDataForm.
''' </summary>
Public Class ILFCFormat
    Implements IOpenFormat

    Public Function OpenFile(ByVal parent As System.Windows.Forms.Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As System.Collections.ArrayList Implements IOpenFormat.OpenFile
        Dim lfcForm As New OpenLFCDataForm

        ' Unlike the other formats, the dialog's own list is returned as is, and the dialog is
        ' never maximized because False is passed whatever maximizeDialog says.
        Return lfcForm.showDialog(parent, filename, False)
    End Function

    Public ReadOnly Property ShowInOpenDialog() As Boolean Implements IOpenFormat.ShowInOpenDialog
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CompanyLicenseCode() As String Implements IOpenFormat.CompanyLicenseCode
        Get
            Return "LTV-K"
        End Get
    End Property

    Public ReadOnly Property SystemLogo() As System.Drawing.Bitmap Implements IOpenFormat.SystemLogo
        Get
            Return GetBitmap(Me, "LFC.bmp")
        End Get
    End Property


    Public ReadOnly Property FileFormats() As String Implements IOpenFormat.FileFormats
        Get
            ' Same filter form as the other formats: description, bar, pattern.
            Return "LFC file (*.lfc)|*.lfc"
        End Get
    End Property
End Class
