''' <summary>
''' Makes simulated data available through the IOpenFormat interface. Instead of reading a file,
''' OpenFile opens an OpenSimulatedDataForm dialog and returns its result. The other members supply
''' fixed values: the format is hidden from the open dialog, has a "*" license code and a filter
''' string, and fetches its logo through [Global].GetBitmap.
''' </summary>
Public Class ISimulatedFormat
    Implements IOpenFormat
    Public ReadOnly Property ShowInOpenDialog() As Boolean Implements IOpenFormat.ShowInOpenDialog
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property CompanyLicenseCode() As String Implements IOpenFormat.CompanyLicenseCode
        Get
            Return "*"
        End Get
    End Property
    ReadOnly Property SystemLogo() As Bitmap Implements IOpenFormat.SystemLogo
        Get
            Return [Global].GetBitmap(Me, "simulated.bmp")
        End Get
    End Property
    Function OpenFile(ByVal parent As Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As ArrayList Implements IOpenFormat.OpenFile
        Dim allDataObjects As ArrayList, simulationDataForm As OpenSimulatedDataForm

        simulationDataForm = New OpenSimulatedDataForm
        allDataObjects = New ArrayList
        ' The filename argument is never read; the list always holds exactly one element, whatever
        ' showDialog returns.
        allDataObjects.Add(simulationDataForm.showDialog(parent, maximizeDialog))
        Return allDataObjects
    End Function
    Public ReadOnly Property FileFormats() As String Implements IOpenFormat.FileFormats
        Get
            Return "Simulated data (*.simulation)|*.simulation"
        End Get
    End Property
End Class
