Imports System.Windows.Forms

''' <summary>
''' Lets the host open .bne files: the host reads the dialog filter, logo and licence code from the
''' read-only properties, then calls OpenFile, which shows an OpenTaldaVexDataForm and returns its
''' result wrapped in an ArrayList.
''' </summary>
Public Class ITaldaVexFormat
    Implements IOpenFormat


    Public ReadOnly Property ShowInOpenDialog() As Boolean Implements IOpenFormat.ShowInOpenDialog
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CompanyLicenseCode() As String Implements IOpenFormat.CompanyLicenseCode
        Get
            Return "LTV-G"
        End Get
    End Property

    Public ReadOnly Property SystemLogo() As System.Drawing.Bitmap Implements IOpenFormat.SystemLogo
        Get
            Return [Global].GetBitmap(Me, "TaldaVex.bmp")
        End Get
    End Property

    Public ReadOnly Property FileFormats() As String Implements IOpenFormat.FileFormats
        Get
            ' The text uses the "description|pattern" form that Windows Forms file-dialog filters
            ' expect.
            Return "TaldaVex file (*.bne)|*.bne"
        End Get
    End Property


    Public Function OpenFile(ByVal parent As Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As System.Collections.ArrayList Implements IOpenFormat.OpenFile
        Dim frm As OpenTaldaVexDataForm
        Dim list As System.Collections.ArrayList

        frm = New OpenTaldaVexDataForm

        list = New ArrayList
        ' The form's result is added even if it is Nothing, so the returned list always holds
        ' exactly one item.
        list.Add(frm.showDialog(parent, filename, maximizeDialog))

        Return list
    End Function

End Class
