Imports System
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary

Imports System.Windows.Forms

Imports Stor
Imports InteractionMapExport
Imports ZedGraph
Imports SourceGrid2


#Region "R and Friends"
Partial Public Class OpenLTDataForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'Placeholder key and IV, supply the real values
        _LTKey = New Byte(15) {}
        _LTIV = New Byte(15) {}
        _lt2TimeScale = Run.XAxisUnits.Minutes
        _lt2Averaging = 1
        _lt2NuclideCorr = Nuclide.None
        ' _okButtonClicked starts False and the constructor never sets it, so a newly built form
        ' reports that OK was not clicked.
        _okButtonClicked = False
        ' The curve table and the list sorter are created before InitializeComponent runs, so they
        ' already exist when the designer code sets up the controls.
        _createdChartCurves = New System.Collections.Hashtable()
        _listViewColumnSorter = New ListViewColumnSorter()
        ' _initiating is True only while InitializeComponent runs and is cleared right after, so
        ' code that checks it can tell designer-driven control changes from later ones.
        _initiating = True

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        'Set Initiating to false, since the constructor will do stuff which shouldn't effect the data any further now
        _initiating = False

    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' disposing is True only for an explicit Dispose call. On the finalizer path the component
        ' container is left alone, because other managed objects may already have been finalized.
        If disposing Then
            ' components stays Nothing when no designer components needing disposal were added,
            ' hence the check before disposing it.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base class is disposed on both paths, which releases the form's window handle and
        ' its child controls.
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
#End Region
