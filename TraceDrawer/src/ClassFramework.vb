''' <summary>
''' Declares three plug-in contracts: evaluation tools, file-format importers and the main window
''' that hosts them. Tools and importers are implemented by plug-ins. The host interface gives them
''' the chart, the selected curves, undo and chart cursors, and raises events that carry the
''' affected Run. Saving and loading tool state both work on XML nodes and take a ProgressForm.
''' </summary>
Public Interface IEvaluationTool
    ''' <summary>
    ''' imageName is passed ByRef, so an implementation can hand a name back to the caller along
    ''' with the bitmap.
    ''' </summary>
    Function PrintImage(ByRef imageName As String) As Bitmap
    ReadOnly Property PrintImageXML() As Xml.XmlElement
    ReadOnly Property SummaryResults() As DataTable
    ReadOnly Property AllowCurveRemove() As Boolean
    ReadOnly Property HasResults() As Boolean
    ReadOnly Property Finalized() As Boolean
    ReadOnly Property ShowInGUI() As Boolean
    ReadOnly Property RunID() As String
    ReadOnly Property Name() As String
    ReadOnly Property ToolDescription() As String
    ReadOnly Property ClassName() As String
    ReadOnly Property EvaluationType() As String
    ReadOnly Property CompanyLicenseCode() As String
    ReadOnly Property DisableGeneralTabs() As Integer()
    ''' <summary>
    ''' The tool's tab page, built for the main window at the given size; the main window reads it
    ''' as the default property, activeEvaluationTool(Me, size).
    ''' </summary>
    Default ReadOnly Property TabPage(ByVal mainGUI As IMainGUI, ByVal tabPageSize As Size) As System.Windows.Forms.TabPage
    ReadOnly Property PrintTablesValuesStampa() As ArrayList
    ReadOnly Property PrintTablesStampaXML() As ArrayList
    ReadOnly Property PrintTablesRTF() As String
    Sub Initiate(ByVal id As String, ByVal displayName As String)
    Sub Update()
    Sub SaveToolXML(ByVal parentNode As Xml.XmlNode, ByVal progressForm As ProgressForm)
    Sub LoadXML(ByVal evaluationNode As Xml.XmlElement, ByVal progressForm As ProgressForm)
End Interface

Public Interface IOpenFormat
    ReadOnly Property ShowInOpenDialog() As Boolean
    ReadOnly Property FileFormats() As String
    ReadOnly Property SystemLogo() As Drawing.Bitmap
    ReadOnly Property CompanyLicenseCode() As String
    ''' <summary>
    ''' The result is an untyped ArrayList, so callers must cast each element themselves.
    ''' </summary>
    Function OpenFile(ByVal parentForm As Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As ArrayList
End Interface

Public Interface IMainGUI

    Sub AddUndo(ByVal operation As String)
    Sub RemoveLastAddUndoPoint()
    Function GetChart() As ZedGraph.ZedGraphControl
    Function GetSelectedCurves() As ArrayList
    Sub RefreshSelectionState()
    Sub PopulateOverviewGUI()
    Sub UpdateMiniature()
    Sub EnableGUI(ByVal enable As Boolean)
    ''' <summary>
    ''' Each of the two cursors gets the same set of parameters: visibility, X position, name and
    ''' feedback control. The final flag is shared by both cursors.
    ''' </summary>
    Sub ShowChartCursors(ByVal firstVisible As Boolean, ByVal firstXPosition As Double, ByVal firstName As String, ByVal firstFeedbackControl As Control, _
                         ByVal secondVisible As Boolean, ByVal secondXPosition As Double, ByVal secondName As String, ByVal secondFeedbackControl As Control, _
                         ByVal defaultPosition As Boolean)
    Event RunSelectionChanged(ByVal run As Run)
    Event CurveSelectionChanged(ByVal run As Run)
    Event CurveVisibilityChanged(ByVal run As Run)
    ''' <summary>
    ''' CurveUpdated is the only event that also passes curves, as an untyped ArrayList.
    ''' </summary>
    Event CurveUpdated(ByVal run As Run, ByVal curves As ArrayList)

End Interface
