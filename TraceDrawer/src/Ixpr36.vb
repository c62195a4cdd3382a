Imports System.Collections

''' <summary>
''' Open-format entry for *.adat files; all reading is handed to OpenXPR36Form.
''' </summary>
Public Class Ixpr36
    Implements IOpenFormat

#Region "IOpenFormat Members"

    ''' <summary>
    ''' Wraps the dialog's single result in a new list, so the caller always gets exactly one
    ''' element, whatever the dialog returns; maximizeDialog is passed on unchanged.
    ''' </summary>
    Public Function OpenFile(ByVal parent As System.Windows.Forms.Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As System.Collections.ArrayList Implements IOpenFormat.OpenFile
        Dim xprForm As New OpenXPR36Form
        Dim openedItems As New ArrayList

        openedItems.Add(xprForm.showDialog(parent, filename, maximizeDialog))

        Return openedItems
    End Function

    Public ReadOnly Property ShowInOpenDialog() As Boolean Implements IOpenFormat.ShowInOpenDialog
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CompanyLicenseCode() As String Implements IOpenFormat.CompanyLicenseCode
        Get
            Return "LTV-I"
        End Get
    End Property

    Public ReadOnly Property SystemLogo() As System.Drawing.Bitmap Implements IOpenFormat.SystemLogo
        Get
            Return GetBitmap(Me, "XPR36.bmp")
        End Get
    End Property

    Public ReadOnly Property FileFormats() As String Implements IOpenFormat.FileFormats
        Get
            ' Filter string in the usual file-dialog form: display text, a bar, then the wildcard
            ' pattern.
            Return "XPR36 file (*.adat)|*.adat"
        End Get
    End Property

#End Region
End Class
