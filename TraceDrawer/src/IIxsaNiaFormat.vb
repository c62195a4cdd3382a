Imports SourceLibrary.Utility
Imports System.Windows.Forms
Imports System.Drawing

Public Class IIxsaNiaFormat
    Implements IOpenFormat

#Region "Read Only properties"

    Public ReadOnly Property ShowInOpenDialog() As Boolean Implements IOpenFormat.ShowInOpenDialog
        Get
            ' Always true, so this format is offered in the application's open dialog every time.
            Return True
        End Get
    End Property

    Public ReadOnly Property CompanyLicenseCode() As String Implements IOpenFormat.CompanyLicenseCode
        Get
            Return "LTV-F"
        End Get
    End Property

    Public ReadOnly Property FileFormats() As String Implements IOpenFormat.FileFormats
        Get
            ' Windows Forms file-dialog filter form, description then pattern separated by a bar,
            ' so only files ending in .sdf are listed under this entry.
            Return "IxsaNia file (*.sdf)|*.sdf"
        End Get
    End Property

    ''' <summary>
    ''' System logo.
    ''' </summary>
    Public ReadOnly Property SystemLogo() As Bitmap Implements IOpenFormat.SystemLogo
        Get
            ' The logo is fetched by resource name through GetBitmap, with this instance passed
            ' along.
            Return [Global].GetBitmap(Me, "IxsaNia.bmp")
        End Get
    End Property

#End Region

#Region "Methods"

    Public Function OpenFile(ByVal parentForm As Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As System.Collections.ArrayList Implements IOpenFormat.OpenFile
        Dim dialog As New OpenIxsaNiaDataForm
        Return dialog.ShowDialog(parentForm, filename, maximizeDialog)
    End Function

#End Region


End Class
