Imports System.IO

Public Class IOldGARVOLIXFormats
    Implements IOpenFormat

    Public ReadOnly Property ShowInOpenDialog() As Boolean Implements IOpenFormat.ShowInOpenDialog
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CompanyLicenseCode() As String Implements IOpenFormat.CompanyLicenseCode
        Get
            Return "LTV-C"
        End Get
    End Property

    Public ReadOnly Property SystemLogo() As Bitmap Implements IOpenFormat.SystemLogo
        Get
            Return [Global].GetBitmap(Me, "system.bmp")
        End Get
    End Property

    ''' <summary>
    ''' The filter string follows the dialog filter format of description, then a pipe, then the
    ''' pattern, so only .rml files are listed.
    ''' </summary>
    Public ReadOnly Property FileFormats() As String Implements IOpenFormat.FileFormats
        Get
            Return "LigandTracer file (*.rml)|*.rml"
        End Get
    End Property

    ''' <summary>
    ''' Shows the data form for the given file and wraps its showDialog result in a new ArrayList,
    ''' so the caller always gets a list holding exactly one element.
    ''' </summary>
    Public Function OpenFile(ByVal parent As System.Windows.Forms.Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As System.Collections.ArrayList Implements IOpenFormat.OpenFile
        Dim [of] As New OpenLTDataForm
        Dim erl As New ArrayList
        erl.Add([of].showDialog(parent, filename, maximizeDialog))
        Return erl
    End Function
End Class
