Imports System.Collections.Generic
Imports System.Xml
Imports ZedGraph

''' <summary>
''' Summary tool. This class doesn't actually analyze the data, it just
''' compares the results from Finalized evaluations. The results include 
''' parameters that were varied in the multiple runs, results from curve
''' fitting (if applicable) or other results that are written to the results
''' table.
''' </summary>
''' <remarks>
''' The results of this object shouldn't actually be stored to the data file.
''' Instead all of the data for this overlay should be added to the cody 
''' during the SaveXML process. It is not necessary to
''' put a version number, because the entire file has a version number and if 
''' the summary tool functionality changes then the version number of the file
''' should be changed.
''' </remarks>
<Serializable()> _
Public Class SummaryTool
    Inherits Overlay
    Implements IEvaluationTool

    'XMLNodes for summary evaluator
    Private Const _XML_ON_OFF_RATE_DATA As String = "OnOffRateData"
    ''' <summary>
    ''' Attribute names written on the OnOffRateData section element; LoadXML parses each with
    ''' Boolean.Parse, so an attribute that is missing or not "True"/"False" makes the load throw.
    ''' </summary>
    Private Const _XML_ON_OFF_HAS_DATA As String = "HasOnOffRateData"
    ''' <summary>
    ''' The same element name, OnOffRateData, is used both for the section and for each user point
    ''' under UserOnOffRateData, where LoadXML selects them with SelectNodes.
    ''' </summary>
    Private Const _XML_ON_OFF_RATE_VISIBLE As String = "OnOffRateDataMode"
    Private Const _XML_ON_OFF_USER_DEFINED As String = "UserOnOffRateData"
    Private Const _XML_IMAP_DATA As String = "IMapData"
    ''' <summary>
    ''' Attribute names on the IMapData section; SaveToolXML and LoadXML share these constants, so
    ''' the stored spelling must stay as it is or older project files stop loading.
    ''' </summary>
    Private Const _XML_IMAP_HAS_DATA As String = "HasIMaoData"
    Private Const _XML_IMAP_VISIBLE As String = "IMapDataMode"
    Private Const _XML_IMAP_LOG_VALUES As String = "IMapLogValues"
    ''' <summary>
    ''' Written as the Version attribute on the Evaluation element; LoadXML reads the attribute back
    ''' but does not branch on it.
    ''' </summary>
    Private Const _FILE_VERSION As String = "1"

    'Strings for printing
    Private Const _PRINT_TABLE_NAME As String = "summary"

    'On Off Rate Map labels
    Private Const _ON_OFF_Y_AXIS_LABEL As String = "Log ka"
    ''' <summary>
    ''' The four ka/kd bounds fix the axis limits and the guide lines in DrawMiniChartLines, which
    ''' takes CInt(Log10(...)) of each; they must stay exact powers of ten, or the rounded exponents
    ''' no longer match the axis ends.
    ''' </summary>
    Private Const _ON_OFF_X_AXIS_LABEL As String = "Log kd"
    Friend Const ON_OFF_ka_MIN As Double = 10
    Friend Const ON_OFF_ka_MAX As Double = 1.0E+9
    Friend Const ON_OFF_kd_MIN As Double = 1.0E-7
    Friend Const ON_OFF_kd_MAX As Double = 10
    ''' <summary>
    ''' Returned by ClassName and saved as the ClassName attribute of the Evaluation element.
    ''' </summary>
    Friend Const CLASS_NAME As String = "SummaryTool"
    ''' <summary>
    ''' Used as the run id of every curve built from a user-entered ka/kd pair, so those points can
    ''' be told apart from points taken from evaluated runs.
    ''' </summary>
    Friend Const USER_INPUT_RUN_NAME As String = "User input"

    'The name used when adding a menu item to add this overlay
    <NonSerialized()> _
    Public Const ITEM_NAME As String = "Summary"

    'On Off Rate map variables
    Private _hasKaKdData As Boolean = False
    ''' <summary>
    ''' When True, the overrides in this class return the rate-map curves, labels, arrows and axis
    ''' titles instead of the base overlay content; the property setter only accepts a change while
    ''' the source runs are Kinetics.
    ''' </summary>
    Private _showOnOffRateMap As Boolean = False
    ''' <summary>
    ''' Rebuilt on every CreateOnOffRateMapData call, with one Curve per ka/kd point; the old curves
    ''' are disposed first.
    ''' </summary>
    Private _onOffRateCurves As New ArrayList
    ''' <summary>
    ''' Keyed by curve name, one label per rate-map curve; rebuilt together with the curves and
    ''' never saved, unlike _onOffRateTextBoxes.
    ''' </summary>
    Private _onOffRateTextLables As New SortedList(Of String, ChartTextBox)
    ''' <summary>
    ''' User annotations for the rate map; these and _onOffRateArrows are the only rate-map chart
    ''' objects that are saved to and restored from XML.
    ''' </summary>
    Private _onOffRateTextBoxes As New ArrayList
    Private _onOffRateArrows As New ArrayList
    'Scale parameters for On/Off Rate Map
    Private _xMin As String = ON_OFF_kd_MIN.ToString("0e0")
    Private _xMax As String = ON_OFF_kd_MAX.ToString("0e0")
    Private _yMin As String = ON_OFF_ka_MIN.ToString("0e0")
    Private _yMax As String = ON_OFF_ka_MAX.ToString("0e0")

    'User input ka/kd data
    Private _userOnOffRateDatatList As New ArrayList

    'IMap training
    Private _hasIMapData As Boolean = False
    ''' <summary>
    ''' Only switches the overrides to the interaction-map view; the setter accepts changes only
    ''' while the source runs are InteractionMapTool runs.
    ''' </summary>
    Private _showIMapData As Boolean = False
    ''' <summary>
    ''' Stored in and restored from the IMapData section; nothing else in this class reads it.
    ''' </summary>
    Private _ImapLogValues As Boolean = True

    'Images for zedgraph
    Private _images As New List(Of Bitmap)
    ''' <summary>
    ''' _images owns the bitmaps with the run titles drawn on them, and _chartImages wraps those
    ''' same bitmaps as ZedGraph ImageObj tiles; both are rebuilt by CreateImageData.
    ''' </summary>
    Private _chartImages As New List(Of ImageObj)

    'Text boxes and arrows specific to the interaction map view
    Private _imapTextBoxes As New ArrayList
    ''' <summary>
    ''' Annotations for the interaction-map view, kept apart from the rate-map and base-overlay
    ''' annotations and saved in the IMapData section.
    ''' </summary>
    Private _imapArrows As New ArrayList

    'The purpose of this form is to display the summary results table. The results will be
    'calculated either after the overlay has already initialized a series of evaluations that
    'are representative of the same run type evaluated with a different paramter (ie dose response
    'with different drug concentrations, etc), or during a SaveXML or LoadXML operation.
    <NonSerialized()> _
    Private _summaryForm As SummaryForm
    ''' <summary>
    ''' Set by the TabPage property, and returned by IMAinGUI.
    ''' </summary>
    <NonSerialized()> _
    Private _summaryMainGUI As IMainGUI

#Region "IEvaluation Members"

    ''' <summary>
    ''' Curves can not be removed from the summary tool
    ''' </summary>
    Public ReadOnly Property AllowCurveRemove() As Boolean Implements IEvaluationTool.AllowCurveRemove
        Get
            ' The summary curves are derived from the source runs, so the user cannot remove them
            ' one at a time.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The summary tool has no print image
    ''' </summary>
    Public ReadOnly Property PrintImageXML() As System.Xml.XmlElement Implements IEvaluationTool.PrintImageXML
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The summary tool has no print image
    ''' </summary>
    Public Function PrintImage(ByRef imageName As String) As Bitmap Implements IEvaluationTool.PrintImage
        ' The ByRef name is cleared as well as the image, so callers get Nothing for both.
        imageName = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' All overlay tools should display, the check is done when the resultTable is created
    ''' </summary>
    Public ReadOnly Property ShowInGUI() As Boolean Implements IEvaluationTool.ShowInGUI
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Summary tool isn't finalized when it is created (well it can be, in 
    ''' which case it is also added to the GUI, but I figure, lets not relamente
    ''' the wheel right now.
    ''' </summary>
    ReadOnly Property Finalized() As Boolean Implements IEvaluationTool.Finalized
        Get
            ' Always False, so the summary is never treated as a finalized evaluation itself and
            ' cannot appear as a source run of another summary.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The summary tool has no evaluation type of its own
    ''' </summary>
    Public ReadOnly Property EvaluationType() As String Implements IEvaluationTool.EvaluationType
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Summary tool doesn't need anything from the user.  It simply takes the data
    ''' that it needs from all evaluated runs.
    ''' </summary>
    ''' <param name="id">valid id</param>
    Public Sub Initiate(ByVal id As String, ByVal displayName As String) Implements IEvaluationTool.Initiate
        ' The id is kept in the base _fileName field; coloring by run gives each source run its
        ' own curve color in the default view.
        _fileName = id
        _displayName = displayName
        _colorBy = CurveColorBy.Run
    End Sub

    ''' <summary>
    ''' Updates the on/off rate map data, the interaction map images and the result table.
    ''' </summary>
    Public Sub Update() Implements IEvaluationTool.Update
        'Update the summary run
        Call CreateOnOffRateMapData()

        'Call the method to create the image data for the interaction maps
        Call CreateImageData()

        'Populate the results table
        If _summaryForm IsNot Nothing Then
            ' Both data-building calls run before the table refresh: the rate-map curves and the
            ' image tiles are rebuilt from _sourceRuns, and the table is only repopulated once the
            ' form exists, that is after TabPage was read.
            _summaryForm.PopulateResultTable()
        End If
    End Sub

    ''' <summary>
    '''     Name to display in the Summary overlay, ie 'Area Under The Curve'
    ''' </summary>
    ReadOnly Property ClassName() As String Implements IEvaluationTool.ClassName
        Get
            Return CLASS_NAME
        End Get
    End Property

    ''' <summary>
    '''     Company license code
    ''' </summary>
    ReadOnly Property CompanyLicenseCode() As String Implements IEvaluationTool.CompanyLicenseCode
        Get
            Return "*"
        End Get

    End Property

    ''' <summary>
    ''' Displayed on the Data Analysis tool list and the Overlay tool list
    ''' </summary>
    ReadOnly Property ToolDescription() As String Implements IEvaluationTool.ToolDescription
        Get
            Return _
                "Compares the results from different evaluations of the same type. Only finalized items can be compared."
        End Get
    End Property

    ''' <summary>
    '''     Determines which tabs in the RunDialog to disable for a particular tool.  This should be used if a tab
    '''     is not applicable.
    ''' </summary>
    ''' <remarks>
    '''     Tab values are in MainGUI.RunDialogTabs enumeration. If no tabs are disabled than a empty (zero length) integer 
    '''     array should be returned.
    ''' </remarks>
    Public ReadOnly Property DisableGeneralTabs() As Integer() Implements IEvaluationTool.DisableGeneralTabs
        Get
            ' A three-element array (indexes 0 to 2), one slot for each RunDialog tab that does
            ' not apply to a summary.
            Dim disableTabList(2) As Integer
            disableTabList(0) = RunDialogTabs.haltCriteria
            disableTabList(1) = RunDialogTabs.stimulationCriteria
            disableTabList(2) = RunDialogTabs.output
            Return disableTabList
        End Get
    End Property

    ''' <summary>
    '''     Has results been successful collected
    ''' </summary>
    Public ReadOnly Property HasResults() As Boolean Implements IEvaluationTool.HasResults
        Get
            ' True as soon as there is any source run, even if that run's summary table has no
            ' rows.
            If _sourceRuns.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    '''     RunID for this evaluation
    ''' </summary>
    ''' <remarks>
    '''     This should match the ID in Run.
    ''' </remarks>
    Public ReadOnly Property RunID() As String Implements IEvaluationTool.RunID
        Get
            ' Returns the ID defined on the base class, not the _fileName value set by Initiate.
            Return ID
        End Get
    End Property

    ''' <summary>
    '''     Tool name, see ITEM_NAME for more information
    ''' </summary>
    ReadOnly Property Name() As String Implements IEvaluationTool.Name
        Get
            Return ITEM_NAME
        End Get
    End Property

    ''' <summary>
    ''' Returns the measured value of the summary tool, what is displayed
    ''' to the user.
    ''' </summary>
    ''' <remarks>
    ''' This return the title not the values
    ''' </remarks>
    ReadOnly Property PrintTablesStampaXML() As ArrayList Implements IEvaluationTool.PrintTablesStampaXML
        Get
            ' Gives the column-layout XML elements for the printed report: the table is split into
            ' page-wide pieces, each one repeating the first column.
            Return GetStampaResultTables(True)
        End Get
    End Property

    ''' <summary>
    ''' Returns the actual values used in the summary tool.  The user can measure
    ''' more than one value at a time, so the return value is an arraylist of datatables.
    ''' </summary>
    ''' <remarks>
    ''' This returns the values not the title.
    ''' </remarks>
    ReadOnly Property PrintTablesValuesStampa() As ArrayList Implements IEvaluationTool.PrintTablesValuesStampa
        Get
            ' Gives a single table with the print formatting applied: multi-value cells are split
            ' onto separate lines and the user rate points are appended.
            Return GetStampaResultValues(True)
        End Get
    End Property

    ''' <summary>
    ''' Returns one table with the title of the table and then all of the measured values.
    ''' </summary>
    ''' <remarks>
    ''' This returns the values and not the title.
    ''' </remarks>
    ReadOnly Property PrintTablesRTF() As String Implements IEvaluationTool.PrintTablesRTF
        Get
            ' The RTF table is built with printing False, so it has neither the line-feed
            ' splitting nor the user-entered rate rows.
            Return GetRTFResultTables()
        End Get
    End Property

    ''' <summary>
    '''     Load object state from XML
    ''' </summary>
    ''' <remarks>
    '''     Blocks until the objects are loaded.
    ''' </remarks>
    Public Sub LoadXML(ByVal evaluationNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm) Implements IEvaluationTool.LoadXML
        Try
            ' The Version attribute is read, but no branch in this method depends on it.
            Dim version As String = evaluationNode.GetAttribute("Version")

            'Parse the data for the on/off rate map if present.  Note)The popup menu will add the
            'first part of the loadPath, the folder name, and the data file, it is the 
            'responsibility of this tool to add the file extension if one is present.
            Dim summaryNode As System.Xml.XmlElement = Nothing
            ' SelectSingleNode with a bare name only matches a direct child of the Evaluation
            ' element; when the section is missing, the rate-map fields keep their current values.
            summaryNode = CType(evaluationNode.SelectSingleNode(_XML_ON_OFF_RATE_DATA), System.Xml.XmlElement)
            If summaryNode IsNot Nothing Then
                'Only the show on off rate map data is saved, the on/off rate curves will be created 
                'from the processing of the available data
                _hasKaKdData = Boolean.Parse(summaryNode.GetAttribute(_XML_ON_OFF_HAS_DATA))
                ' Boolean.Parse throws on an empty string, and GetAttribute returns an empty
                ' string for a missing attribute, so both attributes are required once the section
                ' exists.
                _showOnOffRateMap = Boolean.Parse(summaryNode.GetAttribute(_XML_ON_OFF_RATE_VISIBLE))
                _userOnOffRateDatatList = New ArrayList

                'Fill in the user input on/off rate data
                Dim rateNodeList As System.Xml.XmlNodeList = summaryNode.SelectSingleNode(_XML_ON_OFF_USER_DEFINED) _
                    .SelectNodes(_XML_ON_OFF_RATE_DATA)
                Dim summaryChild As System.Xml.XmlElement
                Dim userOnOffRate As OnOffRateData
                For Each summaryChild In rateNodeList
                    ' Each user point rebuilds itself from its own element; the order in the file
                    ' becomes the plotting and printing order.
                    userOnOffRate = New OnOffRateData(summaryChild)
                    _userOnOffRateDatatList.Add(userOnOffRate)
                Next

                'Charttext box for the summary on/off rate map
                _onOffRateTextBoxes = New ArrayList
                ' Item returns the first direct child element with that name; the element then
                ' holds the ChartTextBox elements.
                summaryChild = summaryNode.Item("TextBoxes")
                If summaryChild IsNot Nothing Then
                    'Iterate through each of the text box nodes
                    Dim textBoxNodeList As System.Xml.XmlNodeList = summaryChild.GetElementsByTagName("ChartTextBox")
                    Dim textBoxItem As ChartTextBox
                    For Each summaryChild In textBoxNodeList
                        textBoxItem = New ChartTextBox(summaryChild)
                        _onOffRateTextBoxes.Add(textBoxItem)
                    Next
                End If

                'ChartArrows for the summary on/off rate map
                _onOffRateArrows = New ArrayList
                ' Arrows are restored the same way as text boxes, into a newly created list, so
                ' annotations from an earlier load are dropped.
                summaryChild = summaryNode.Item("Arrows")
                If summaryChild IsNot Nothing Then
                    'Iterate through each of the arrow nodes
                    Dim arrowNodeList As System.Xml.XmlNodeList = summaryChild.GetElementsByTagName("ChartArrow")
                    Dim arrowItem As ChartArrow
                    For Each summaryChild In arrowNodeList
                        arrowItem = New ChartArrow(summaryChild)
                        _onOffRateArrows.Add(arrowItem)
                    Next
                End If
            End If
            'End of summary tool Xml on/off rate data

            'Parse the data for the interaction maps if present
            'It is assumed that if the imap data is visible then it is the only thing
            'visible, it is, therefore saved on it's own
            Dim imapDataNode As System.Xml.XmlElement = Nothing
            ' The interaction-map section is optional and independent of the rate-map section;
            ' when it is missing, the imap flags and annotations stay as they were.
            imapDataNode = CType(evaluationNode.SelectSingleNode(_XML_IMAP_DATA), System.Xml.XmlElement)
            If imapDataNode IsNot Nothing Then
                summaryNode = imapDataNode
                _hasIMapData = Boolean.Parse(summaryNode.GetAttribute(_XML_IMAP_HAS_DATA))
                _showIMapData = Boolean.Parse(summaryNode.GetAttribute(_XML_IMAP_VISIBLE))
                ' All three flags are required once IMapData exists; a missing attribute throws
                ' FormatException from Boolean.Parse.
                _ImapLogValues = Boolean.Parse(summaryNode.GetAttribute(_XML_IMAP_LOG_VALUES))

                'Charttext box for the summary for each interaction map summary plot
                _imapTextBoxes = New ArrayList

                'Cycle through each of the annotations and add them is an exist for imap plots
                Dim summaryChild As System.Xml.XmlElement = summaryNode.Item("TextBoxes")
                If summaryChild IsNot Nothing Then
                    'Iterate through each of the text box nodes
                    Dim textBoxNodeList As System.Xml.XmlNodeList = summaryChild.GetElementsByTagName("ChartTextBox")
                    Dim textBoxItem As ChartTextBox
                    For Each summaryChild In textBoxNodeList
                        textBoxItem = New ChartTextBox(summaryChild)
                        _imapTextBoxes.Add(textBoxItem)
                    Next
                End If

                'ChartArrows for the summary interaction maps
                _imapArrows = New ArrayList
                summaryChild = summaryNode.Item("Arrows")
                If summaryChild IsNot Nothing Then
                    'Iterate through each of the arrow nodes
                    Dim arrowNodeList As System.Xml.XmlNodeList = summaryChild.GetElementsByTagName("ChartArrow")
                    Dim arrowItem As ChartArrow
                    For Each summaryChild In arrowNodeList
                        arrowItem = New ChartArrow(summaryChild)
                        _imapArrows.Add(arrowItem)
                    Next
                End If
            End If 'End summary imap data


            'Load the base overlay data
            'This is only used to load annotations for the base summary tool
            Dim overlayNode As System.Xml.XmlElement = _
                CType(evaluationNode.GetElementsByTagName("Overlay").Item(0), System.Xml.XmlElement)
            ' GetElementsByTagName searches the whole subtree and takes the first Overlay element
            ' found, which holds the base-overlay annotations written by SaveXML under
            ' BaseOverlay.
            ParseOverlayXMLNode(overlayNode, progressForm)

            'Create the ka kd data from the results.
            Call CreateOnOffRateMapData()

            'Data is clean, no need to save it back to disk
            _isDirty = False
        Catch ex As Exception
            ' Throw with no argument rethrows the same exception with its original stack trace;
            ' the try block adds no handling of its own.
            Throw
        End Try
    End Sub

    ''' <summary>
    '''     Save object state to XML
    ''' </summary>
    ''' <remarks>
    '''     Blocks until complete
    ''' </remarks>
    Public Sub SaveToolXML(ByVal parentNode As System.Xml.XmlNode, _
        ByVal progressForm As ProgressForm) Implements IEvaluationTool.SaveToolXML
        Try
            'Save the results
            'Save the evaluation
            Dim evalNode As System.Xml.XmlElement = _
                parentNode.OwnerDocument.CreateElement("Evaluation")
            ' The Evaluation element is appended to the caller's parent node before any children
            ' are added to it, so the children land in the document in build order.
            parentNode.AppendChild(evalNode)
            evalNode.SetAttribute("ClassName", ClassName)
            evalNode.SetAttribute( _
                "Assembly", _
                System.Reflection.Assembly.GetAssembly _
                    (GetType(SummaryTool)).FullName)
            ' ClassName, Assembly and Version identify the tool class when the project file is
            ' read back.
            evalNode.SetAttribute("Version", _FILE_VERSION)


            'Save the added summary data.  The results are automatically saved with the
            'daa file and are loaded when the file is reopened (the results table is regnerated)
            'the only data that needs to be added is all of the non default tool data. 
            'The summary tool specific data.
            Dim summaryNode As System.Xml.XmlElement = Nothing

            'Save the on/off rate map data if present
            If _hasKaKdData Then
                'The function overwriting should have already taken place, the on/off rate
                'map data is unique to the on/off rate map summary tool
                summaryNode = parentNode.OwnerDocument.CreateElement(_XML_ON_OFF_RATE_DATA)
                ' The section is written only while ka/kd data exists; a summary of non-kinetic
                ' runs stores no rate-map section, and its user points are not saved.
                evalNode.AppendChild(summaryNode)
                summaryNode.SetAttribute(_XML_ON_OFF_HAS_DATA, _hasKaKdData.ToString)
                summaryNode.SetAttribute(_XML_ON_OFF_RATE_VISIBLE, _showOnOffRateMap.ToString())

                'Save the user input on/off rate data
                Dim listElement As System.Xml.XmlElement = parentNode.OwnerDocument _
                    .CreateElement(_XML_ON_OFF_USER_DEFINED)
                summaryNode.AppendChild(listElement)
                For Each rateData As OnOffRateData In _userOnOffRateDatatList
                    ' ImportNode copies each element returned by SaveXML into this document with
                    ' its subtree, since AppendChild only accepts nodes owned by the same
                    ' document.
                    listElement.AppendChild(evalNode.OwnerDocument.ImportNode(rateData.SaveXML, True))
                Next

                'save the chart textboxes, arrows and curveProperties
                'Note)Should a lable be added, then the list of textboxes is easier to
                'read back and assign than the sorted list
                listElement = parentNode.OwnerDocument.CreateElement("TextBoxes")
                ' Only the user text boxes are written; the per-curve labels in
                ' _onOffRateTextLables are rebuilt from data on load, so they are not stored.
                summaryNode.AppendChild(listElement)
                For Each chartBox As ChartTextBox In _onOffRateTextBoxes
                    listElement.AppendChild(evalNode.OwnerDocument.ImportNode(chartBox.SaveXML, True))
                Next

                listElement = parentNode.OwnerDocument.CreateElement("Arrows")
                ' Arrows go in a sibling Arrows element, the name LoadXML looks up with
                ' Item("Arrows").
                summaryNode.AppendChild(listElement)
                For Each arrow As ChartArrow In _onOffRateArrows
                    listElement.AppendChild(evalNode.OwnerDocument.ImportNode(arrow.SaveXML, True))
                Next
            End If
            'End of save sumary tool on/off rate map data

            'Save the image map properties for summary tool
            If _hasIMapData Then
                ' Written only when CreateImageData has found interaction-map runs; the three
                ' flags become attributes, and LoadXML requires all of them.
                summaryNode = parentNode.OwnerDocument.CreateElement(_XML_IMAP_DATA)
                evalNode.AppendChild(summaryNode)
                summaryNode.SetAttribute(_XML_IMAP_HAS_DATA, _hasIMapData.ToString)
                summaryNode.SetAttribute(_XML_IMAP_VISIBLE, _showIMapData.ToString())
                summaryNode.SetAttribute(_XML_IMAP_LOG_VALUES, _ImapLogValues.ToString())

                'save the chart arrows and curveProperties
                'Save each of the chart textBoxes
                'Note)Should a label be added, then the list of textboxes is easier to
                'read back and assign than the sorted list
                Dim listElement As System.Xml.XmlElement = parentNode.OwnerDocument.CreateElement("TextBoxes")
                ' Same TextBoxes and Arrows layout as the rate-map section, so LoadXML can parse
                ' both sections with the same steps.
                summaryNode.AppendChild(listElement)
                For Each chartBox As ChartTextBox In _imapTextBoxes
                    listElement.AppendChild(evalNode.OwnerDocument.ImportNode(chartBox.SaveXML, True))
                Next

                listElement = parentNode.OwnerDocument.CreateElement("Arrows")
                summaryNode.AppendChild(listElement)
                For Each arrow As ChartArrow In _imapArrows
                    listElement.AppendChild(evalNode.OwnerDocument.ImportNode(arrow.SaveXML, True))
                Next
            End If
            'End save the imap data for the summary tool

            'Save the base overlay data to disk
            Dim overlayNode As System.Xml.XmlElement = _
                parentNode.OwnerDocument.CreateElement("BaseOverlay")
            ' The base overlay writes its own state into a BaseOverlay child; LoadXML later finds
            ' the Overlay element beneath it by tag name.
            evalNode.AppendChild(overlayNode)
            ' Writing the base overlay last keeps the tool-specific sections ahead of it in the
            ' Evaluation element; _isDirty is only cleared if none of the steps threw.
            SaveXML(overlayNode, progressForm)

            'Data is now saved to disk
            _isDirty = False

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    '''     returns the summary results table
    ''' </summary>
    ReadOnly Property SummaryResults() As DataTable Implements IEvaluationTool.SummaryResults
        Get
            ' The summary tool has no summary table of its own; CreateResultsTable reads the
            ' SummaryResults of each source run instead.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' If the tab page has been created return it, else 
    ''' create the user control.
    ''' </summary>
    ReadOnly Property TabPage(ByVal mainGUI As IMainGUI, ByVal tabPageSize As Size) As TabPage Implements IEvaluationTool.TabPage
        Get
            ' The main GUI reference is replaced on every read; the form is created only once, but
            ' the result table is refilled on every access.
            _summaryMainGUI = mainGUI
            If _summaryForm Is Nothing Then
                _summaryForm = New SummaryForm(Me, tabPageSize)
            End If

            _summaryForm.PopulateResultTable()
            ' Returns the tab page held by the form; the same page instance is handed back on
            ' later reads.
            Return _summaryForm._summaryTabPage
        End Get
    End Property

#End Region

#Region "Exposed Properties and Methods specific to this overlay"

    Public Property IMapLogValues() As Boolean
        Get
            ' Stored and restored with the interaction-map section; this class does not read it
            ' while building the images.
            Return _ImapLogValues
        End Get
        Set(ByVal value As Boolean)
            _ImapLogValues = value
        End Set
    End Property

    ''' <summary>
    ''' converts the string returned by target file to a bitmap
    ''' This is then loaded into the export image array to be placed on the zedgraph plot
    ''' </summary>
    ReadOnly Property ImageChartItems() As List(Of ImageObj)
        Get
            ' Returns the live list, which CreateImageData replaces with a new list on each run; a
            ' caller holding the old reference keeps the previous tiles.
            Return _chartImages
        End Get
    End Property

    ''' <summary>
    '''     User input on/off rate data
    ''' </summary>
    ReadOnly Property UserOnOffRateData() As ArrayList
        Get
            ' Returns the internal list itself, so changes made through it show up in the next
            ' rate-map rebuild and in the next save.
            Return _userOnOffRateDatatList
        End Get
    End Property

    ''' <summary>
    '''     Flag if the map has on/off rate data to display
    ''' </summary>
    ReadOnly Property HasKaKdData() As Boolean
        Get
            ' Set by CreateOnOffRateMapData only when the runs are one-to-one Kinetics fits and
            ' both a ka and a kd column were found.
            Return _hasKaKdData
        End Get
    End Property

    ''' <summary>
    ''' Returns if the summary tool is derived from an interaction map tool results
    ''' (multiple trial runs within single preferences file (or user input interaction 
    ''' inputs))
    ''' </summary>
    ReadOnly Property HasIMapData() As Boolean
        Get
            ' Set by CreateImageData as soon as one InteractionMapTool source run is processed,
            ' and restored from XML by LoadXML.
            Return _hasIMapData
        End Get
    End Property

#Region "On Off Map Scales"

    ''' <summary>
    ''' Displayed xMin value for the on off rate map
    ''' </summary>
    ''' <remarks>
    ''' Stored as a string for more precise number representation to the user
    ''' </remarks>
    Public Property ScaleXMin() As String
        Get
            ' Kept as the user typed it; this class never converts these scale strings to numbers.
            Return _xMin
        End Get
        Set(ByVal value As String)
            _xMin = value
        End Set
    End Property

    ''' <summary>
    ''' Diplayed xMax value for the on off rate map
    ''' </summary>
    Public Property ScaleXMax() As String
        Get
            Return _xMax
        End Get
        Set(ByVal value As String)
            _xMax = value
        End Set
    End Property

    ''' <summary>
    ''' Displayed yMin value for the on off rate map
    ''' </summary>
    Public Property ScaleYMin() As String
        Get
            Return _yMin
        End Get
        Set(ByVal value As String)
            _yMin = value
        End Set
    End Property

    ''' <summary>
    ''' Displayed yMax value for the on off rate map
    ''' </summary>
    Public Property ScaleYMax() As String
        Get
            Return _yMax
        End Get
        Set(ByVal value As String)
            _yMax = value
        End Set
    End Property

    ''' <summary>
    ''' Helps set the display type so that the on off rate map is tested versus
    ''' specific
    ''' </summary>
    Public Property ShowOnOffRateMap() As Boolean
        Get
            Return _showOnOffRateMap
        End Get
        Set(ByVal value As Boolean)
            ' With no source runs SummaryClass is "Unknown", so the setter leaves the flag
            ' unchanged; CreateOnOffRateMapData also forces it to False for runs without rate
            ' data.
            If SummaryClass.Equals("Kinetics") Then
                _showOnOffRateMap = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The interaction-map view can only be switched on when the source runs are InteractionMapTool
    ''' runs.
    ''' </summary>
    Public Property ShowIMapData() As Boolean
        Get
            Return _showIMapData
        End Get
        Set(ByVal value As Boolean)
            ' Same guard pattern as ShowOnOffRateMap, but keyed on the interaction-map class name.
            If SummaryClass.Equals("InteractionMapTool") Then
                _showIMapData = value
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns the class name of the runs in the summary tool
    ''' </summary>
    Public ReadOnly Property SummaryClass() As String
        Get
            'Returns the tool name
            If _sourceRuns.Count > 0 Then
                ' Only the first run is inspected; every run in the summary is taken to have the
                ' same class.
                Return CType(_sourceRuns(0), IEvaluationTool).ClassName
            Else
                Return "Unknown"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return the type of run found in the summary tool. So for mechanical 
    ''' isotherm returns that specific type of Fit, 1:1 model, etc.
    ''' </summary>
    Public ReadOnly Property SummaryType() As String
        Get
            ' Requires at least one source run, since index 0 is read directly;
            ' CreateOnOffRateMapData reads it only after SummaryClass matched, which already
            ' implies a run exists.
            Return CType(_sourceRuns(0), IEvaluationTool).EvaluationType
        End Get
    End Property

    ''' <summary>
    ''' Returns the reference to the main GUI
    ''' </summary>
    Public ReadOnly Property IMAinGUI() As IMainGUI
        Get
            Return _summaryMainGUI
        End Get
    End Property

    ''' <summary>
    ''' Makes sure all of the on/off rate map labels are visible versus 
    ''' not visible based on the curve visibility
    ''' </summary>
    Friend Sub UpdateOnOffLabelVisibity()
        For Each myCurve As Curve In _onOffRateCurves
            ' Every rate-map curve has a label under its own name, because
            ' CreateOnOffRateChartData adds both together; the indexer throws KeyNotFoundException
            ' if that pairing is broken.
            _onOffRateTextLables(myCurve.Name).ZedGraphTextBox.IsVisible = myCurve.Visible
        Next
    End Sub

    'Returns the actual result table
    Public ReadOnly Property ResultTable() As DataTable
        Get
            ' Builds a new table on each read, without the print formatting or the user rate rows.
            Return CreateResultsTable(False)
        End Get
    End Property

#End Region

#Region "Methods for adding or removing curves and data points"

    ''' <summary>
    ''' Adds a new on off rate paired points (sum of squares and rates) to the
    ''' data set.
    ''' </summary>
    Friend Sub AddOnOffRateData(ByVal data As OnOffRateData)
        ' The name is not checked here; it must differ from every other rate-map curve name,
        ' because the label list rejects duplicate keys when the map is rebuilt.
        _userOnOffRateDatatList.Add(data)
    End Sub

    ''' <summary>
    ''' Removes a data point at the scpecific index (as long as it's not
    ''' the regression result.
    ''' </summary>
    Friend Function RemoveOnOffRateData(ByVal rateName As String) As Boolean
        ' The loop variable is the same variable as userData, so after Exit For it still refers to
        ' the matching entry that is removed below.
        Dim userData As OnOffRateData = Nothing
        Dim removed As Boolean

        For Each userData In _userOnOffRateDatatList
            ' The match is case-sensitive and stops at the first entry with that name; later
            ' entries with the same name stay in the list.
            If userData.Name.Equals(rateName) Then
                removed = True
                Exit For
            End If
        Next
        If removed Then
            _userOnOffRateDatatList.Remove(userData)
        End If

        ' Only the user list changes; the plotted curve for that point stays until the next
        ' CreateOnOffRateMapData call.
        Return removed
    End Function

#End Region

#Region "Overrides from overlay class.  Only derived if different from base class contents"

    ''' <summary>
    ''' Deriving from this class from the IEvaluationTool, so not allowing zoom versus
    ''' base is traditionally okay.
    ''' </summary>
    Public Overrides ReadOnly Property AllowZoom() As Boolean
        Get
            ' The rate map and the interaction-map tiles are drawn with fixed layouts, so zooming
            ' is only allowed in the default summary view.
            If _showOnOffRateMap OrElse _showIMapData Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property DataType() As String
        Get
            ' Reported type of the overlay data, regardless of which view is active.
            Return "IEvaluationTool"
        End Get
    End Property

    ''' <summary>
    ''' Summary tool returns the correct curve depending upon whether it is 
    ''' displaying the default summary tool, onoff rate map or the interaction maps
    ''' </summary>
    Public Overrides Function FindCurve(ByVal name As String, ByRef myCurve As Curve) As Boolean
        'First check and see if it's the on off rate curve
        If _onOffRateCurves IsNot Nothing Then
            ' myCurve is the ByRef argument used as the loop variable, so on success the caller
            ' gets the matching curve directly.
            For Each myCurve In _onOffRateCurves
                If myCurve.Name.Equals(name) Then
                    Return True
                End If
            Next
        End If

        'And then the standard evaluation
        If _curves IsNot Nothing Then
            ' The rate-map list is searched first, so a name present in both lists resolves to the
            ' rate-map curve.
            For Each myCurve In _curves
                If myCurve.Name.Equals(name) Then
                    Return True
                End If
            Next
        End If
        ' Cleared because the For Each leaves the last visited curve in the ByRef argument when
        ' nothing matches.
        myCurve = Nothing
        Return False
    End Function

    Public Overrides Function GetCurve(ByVal name As String) As Curve

        'First check and see if it's the on off rate curve
        Dim myCurve As Curve = Nothing
        ' The rate-map curves are searched whichever view is active.
        For Each myCurve In _onOffRateCurves
            If myCurve.Name.Equals(name) Then
                Return myCurve
            End If
        Next
        ' In rate-map mode, a name that is not found returns Nothing, and the base curves are never
        ' searched.
        If _showOnOffRateMap Then
            Return Nothing
        End If

        'And then the standard evaluation
        Return MyBase.GetCurve(name)
    End Function

    ''' <summary>
    ''' Read only of all of the action potential curves. 
    ''' </summary>
    Public Overrides ReadOnly Property Curves() As ArrayList
        Get
            'Only display the on off rate map if specified
            If _showOnOffRateMap Then
                ' Returns the live internal list, not a copy; a new list is created on each
                ' CreateOnOffRateMapData call.
                Return _onOffRateCurves
                'No preset image map curves

            ElseIf _showIMapData Then
                ' The interaction maps are drawn as background images, not curves, so an empty
                ' list is returned.
                Return New ArrayList
            Else
                Return MyBase.Curves
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property TextBoxes() As ArrayList
        Get

            'Create a new arraylist which will be populated with the text boxes.
            Dim localTextBoxes As New ArrayList

            If _showOnOffRateMap Then
                ' The generated per-curve labels come first, followed by the user text boxes;
                ' because a new list is built on every read, adding to it has no effect, so
                ' AddTextBox must be used instead.
                localTextBoxes.AddRange(_onOffRateTextLables.Values)
                localTextBoxes.AddRange(_onOffRateTextBoxes)
                Return localTextBoxes
            ElseIf _showIMapData Then
                localTextBoxes.AddRange(_imapTextBoxes)
                ' Only the interaction-map annotations are returned; the base overlay text boxes
                ' are hidden in this view.
                Return localTextBoxes
            Else
                Return MyBase.TextBoxes
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Arrows() As ArrayList
        Get
            If _showOnOffRateMap Then
                ' Each view returns its own arrow list, matching the routing in AddArrow and
                ' RemoveArrow.
                Return _onOffRateArrows
            ElseIf _showIMapData Then
                Return _imapArrows
            Else
                Return MyBase.Arrows
            End If
        End Get
    End Property

    ''' <summary>
    '''     Y-axis label for the chart
    ''' </summary>
    Public Overrides Property YAxisLabel() As String
        Get
            ' The rate-map titles are used only while that view is shown; setting a label always
            ' writes to the base overlay.
            If _showOnOffRateMap Then
                Return _ON_OFF_Y_AXIS_LABEL
            Else
                Return MyBase.YAxisLabel
            End If
        End Get
        Set(ByVal value As String)
            MyBase.YAxisLabel = value
        End Set
    End Property

    ''' <summary>
    '''     X-axis unit, ie milliseconds, seconds, etc
    ''' </summary>
    Public Overrides Property XAxisUnit() As Run.XAxisUnits
        Get
            If _showOnOffRateMap Then
                ' The rate map has no time axis, so Other is reported; the setter still writes to
                ' the base value.
                Return XAxisUnits.Other
            Else
                Return MyBase.XAxisUnit
            End If
        End Get
        Set(ByVal value As Run.XAxisUnits)
            MyBase.XAxisUnit = value
        End Set
    End Property

    Public Overrides Property XAxisLabel() As String
        Get
            If _showOnOffRateMap Then
                ' Title for the kd (horizontal) axis of the rate map.
                Return _ON_OFF_X_AXIS_LABEL
            Else
                Return MyBase.XAxisLabel
            End If
        End Get
        Set(ByVal value As String)
            MyBase.XAxisLabel = value
        End Set
    End Property

    'Overrides the modification of an existing chart after it has been changed in some way.
    Public Overrides Sub ModifyChartAfterChartUpdate(ByVal chart As ZedGraph.ZedGraphControl)
        If _summaryForm IsNot Nothing Then
            ' While the form exists, it restyles the chart; the True argument is passed on to the
            ' form's UpdateChartProperties.
            _summaryForm.UpdateChartProperties(chart, True)
        End If
    End Sub

    'Overrides the modification of an existing chart after it has been changed in some way.
    Public Overrides Sub ModifyChartAfterMiniatureUpdate(ByVal chart As ZedGraph.ZedGraphControl)
        If _summaryForm IsNot Nothing Then
            _summaryForm.UpdateChartProperties(chart, True)
        Else
            ' Without a form, only the guide lines and axis setup for the current view are drawn
            ' onto the miniature.
            DrawMiniChartLines(chart)
        End If
    End Sub

    ''' <summary>
    ''' Draws the log line response lines for the on off rate matrix
    ''' </summary>
    Public Sub DrawMiniChartLines(ByVal chart As ZedGraphControl)
        ' Uses the property, so the flag value is read; the rate-map branch puts both axes on a
        ' log scale and sets fixed limits from the constants.
        If ShowOnOffRateMap Then
            'Create and draw the line objects
            chart.GraphPane.XAxis.Type = AxisType.Log
            chart.GraphPane.YAxis.Type = AxisType.Log
            Dim ka As Double
            Dim startY As Double
            Dim startX As Double
            Dim i As Integer
            ' With the constants, KD_log = 1, kDMax_log = 9, xMin_log = -7 and xMax_log = 1; the
            ' variable names hold ka (y) exponents in the first two and kd (x) exponents in the
            ' last two.
            Dim KD_log As Integer = CInt(System.Math.Log10(ON_OFF_ka_MIN)) 'Min y axis value
            Dim kDMax_log As Integer = CInt(System.Math.Log10(ON_OFF_ka_MAX)) 'Max y axis value
            Dim xMin_log As Integer = CInt(System.Math.Log10(ON_OFF_kd_MIN)) 'Min x axis value
            Dim xMax_log As Integer = CInt(System.Math.Log10(ON_OFF_kd_MAX)) 'Max x axis value
            Dim myLine As LineItem

            'Create the klines for the KD Curves starting from the upper left corner going down
            'Points parallel to the y-axis are not drawn
            'First draw the lines approaching perpendicular ka = charAxis
            For i = kDMax_log - KD_log - 1 To 0 Step -1
                ' The first loop runs i from 7 down to 0; each line rises one decade in ka for
                ' every decade in kd, so every point on it has the same kd/ka ratio.
                myLine = New LineItem(ka.ToString & "M")
                startY = KD_log + i  ' Draw from yAxis to kdAxis
                ' Each line starts on the left edge (kd = 1e-7) at ka = 10^(1+i) and ends on the
                ' top edge (ka = 1e9) at kd = 10^(1-i); for i = 7 that is (1e-7, 1e8) to (1e-6,
                ' 1e9), and for i = 0 it is the corner-to-corner diagonal.
                myLine.AddPoint(Math.Pow(10, xMin_log), Math.Pow(10, startY))
                myLine.AddPoint(Math.Pow(10, xMax_log - i), Math.Pow(10, kDMax_log))
                myLine.Color = Color.Gray
                myLine.Symbol.IsVisible = False
                myLine.Label.IsVisible = False
                chart.GraphPane.CurveList.Add(myLine)
            Next
            'Now draw the lines approaching parallel to the kd axis
            For i = 1 To xMax_log - xMin_log - 1
                ' xMin is negative
                myLine = New LineItem(ka.ToString & " M")
                ' The second loop runs i from 1 to 7, with each line starting on the bottom edge
                ' at kd = 10^(-7+i) and ka = 10.
                startX = xMin_log + i
                myLine.AddPoint(Math.Pow(10, startX), Math.Pow(10, KD_log))
                ' Each line ends on the right edge (kd = 10) at ka = 10^(9-i); for i = 1 that is
                ' from (1e-6, 10) to (10, 1e8), which completes the fan of unit-slope lines below
                ' the diagonal.
                myLine.AddPoint(Math.Pow(10, xMax_log), Math.Pow(10, kDMax_log - i))
                myLine.Symbol.IsVisible = False
                myLine.Color = Color.Gray
                myLine.Label.IsVisible = False
                chart.GraphPane.CurveList.Add(myLine)
            Next

            'Force the creation of the major grid on the plot
            chart.GraphPane.XAxis.MajorGrid.IsVisible = True
            ' The scale is fixed after the lines are added, so the labels drawn next compute their
            ' positions and angle from these limits.
            chart.GraphPane.YAxis.MajorGrid.IsVisible = True
            chart.GraphPane.YAxis.Scale.Min = ON_OFF_ka_MIN
            chart.GraphPane.YAxis.Scale.Max = ON_OFF_ka_MAX
            chart.GraphPane.XAxis.Scale.Min = ON_OFF_kd_MIN
            chart.GraphPane.XAxis.Scale.Max = ON_OFF_kd_MAX

            'Add the labels for the kd lines at the right offeset along the x axis
            DrawMiniChartKDText(chart)
        ElseIf Not ShowIMapData Then
            ' The default view goes back to the axis types of the overlay; the interaction-map
            ' view leaves the axes untouched.
            chart.GraphPane.XAxis.Type = Run.ZedgraphAxisType(XAxisType)
            chart.GraphPane.YAxis.Type = Run.ZedgraphAxisType(YAxisType)
            chart.AxisChange()
        End If

        'In all cases now only invalidate the chart
        chart.Invalidate()
    End Sub


    ''' <summary>
    ''' Draws the text objects along each X (top) and left hand (y axis) in the ka/kd
    ''' on off rate map.
    ''' </summary>
    Public Sub DrawMiniChartKDText(ByVal chart As ZedGraphControl)
        'Create and draw the text objects
        Dim myText As ZedGraph.TextObj
        Dim ka As Double
        Dim startY As Double
        Dim startX As Double
        Dim angle As Double
        Dim mFactor As Double
        Dim datarange As System.Drawing.PointF
        Dim datareleasepoint As System.Drawing.PointF
        ' GeneralTransform converts the upper-right data corner to screen pixels; the second point
        ' lies two decades lower on both axes, so the two points lie on one unit-slope guide line.
        datarange = chart.GraphPane.GeneralTransform(chart.GraphPane.XAxis.Scale.Max, chart.GraphPane.YAxis.Scale.Max, _
                                                     ZedGraph.CoordType.AxisXYScale)
        datareleasepoint = chart.GraphPane.GeneralTransform(chart.GraphPane.XAxis.Scale.Max / 100, _
                                                            chart.GraphPane.YAxis.Scale.Max / 100, ZedGraph.CoordType _
                                                                                                       .AxisXYScale)
        ' The slope of the line in pixels gives the screen angle of every guide line; it is
        ' converted to degrees and negated because screen Y grows downward while text angles turn
        ' counter-clockwise.
        angle = Math.Atan((datarange.Y - datareleasepoint.Y)/(datarange.X - datareleasepoint.X))
        angle = 360*(-angle)/(2*Math.PI)

        'Drop down the intial value on the x axis (top)
        mFactor = 10 'Multipliers

        ' Top-edge labels start one decade above the x minimum: with the default scale, kd = 1e-6,
        ' 1e-5, ... up to 10, where the loop includes the maximum.
        startX = chart.GraphPane.XAxis.Scale.Min*mFactor
        While startX <= chart.GraphPane.XAxis.Scale.Max
            startY = chart.GraphPane.YAxis.Scale.Max
            ' The label value is kd divided by the top ka; for example, 1e-6 / 1e9 gives 1e-15 M,
            ' the kd/ka ratio of the guide line that reaches the top edge at that kd.
            ka = startX/startY
            ' X is in data units while Y = 0 is a chart fraction, so each label sits on the top
            ' edge of the plot area at its kd.
            myText = New ZedGraph.TextObj(ka.ToString & " M", startX, 0, CoordType.XScaleYChartFraction)
            myText.FontSpec.Border.IsVisible = False
            myText.FontSpec.Fill.IsVisible = False

            myText.FontSpec.Angle = angle
            myText.FontSpec.FontColor = Color.Gray

            ' Aligned right and top, so the text hangs just inside the top edge and ends at the
            ' line it names.
            myText.Location.AlignH = AlignH.Right
            myText.Location.AlignV = AlignV.Top
            ' Drawn behind the grid, so the labels never hide the data points.
            myText.ZOrder = ZOrder.F_BehindGrid
            chart.GraphPane.GraphObjList.Add(myText)
            mFactor = mFactor*10
            startX = chart.GraphPane.XAxis.Scale.Min*mFactor
        End While

        'Drop down the intial value on the y axis (right)
        mFactor = 10 'Multipliers
        ' Right-edge labels start at ka = 100 (the y minimum times 10) and stop before 1e9,
        ' because the loop excludes the maximum.
        startY = chart.GraphPane.YAxis.Scale.Min*mFactor
        While startY < chart.GraphPane.YAxis.Scale.Max
            startX = chart.GraphPane.XAxis.Scale.Max
            ' For example, at ka = 100 the ratio is 10 / 100 = 0.1 M, the value of the guide line
            ' that meets the right edge at that ka.
            ka = startX/startY
            ' X = 1 as a chart fraction is the right edge of the plot area; Y is in data units at
            ' the current ka.
            myText = New ZedGraph.TextObj(ka.ToString & " M", 1, startY, CoordType.XChartFractionYScale)
            myText.FontSpec.Border.IsVisible = False
            myText.FontSpec.Fill.IsVisible = False

            myText.FontSpec.Angle = angle
            myText.FontSpec.FontColor = Color.Gray

            myText.Location.AlignH = AlignH.Right
            myText.Location.AlignV = AlignV.Bottom
            myText.ZOrder = ZOrder.F_BehindGrid
            chart.GraphPane.GraphObjList.Add(myText)
            mFactor = mFactor*10
            startY = chart.GraphPane.YAxis.Scale.Min*mFactor
        End While
    End Sub

    ''' <summary>
    ''' Add the arrow to the appropriate ArrayList
    ''' </summary>
    Public Overrides Sub AddArrow(ByVal arrow As ChartArrow)
        ' Annotations go to the list of whichever view is active, so each view keeps and saves its
        ' own set.
        If _showOnOffRateMap Then
            _onOffRateArrows.Add(arrow)
        ElseIf _showIMapData Then
            _imapArrows.Add(arrow)
        Else
            MyBase.AddArrow(arrow)
        End If
    End Sub

    Public Overrides Sub AddTextBox(ByVal textBox As ChartTextBox)
        ' The same routing as AddArrow, so an annotation created in a view is stored with that
        ' view.
        If _showOnOffRateMap Then
            _onOffRateTextBoxes.Add(textBox)
        ElseIf _showIMapData Then
            _imapTextBoxes.Add(textBox)
        Else
            MyBase.AddTextBox(textBox)
        End If
    End Sub

    Public Overrides Sub RemoveArrow(ByVal arrow As ChartArrow)
        ' Removal only searches the list of the active view; an item belonging to another view is
        ' left in place.
        If _showOnOffRateMap Then
            _onOffRateArrows.Remove(arrow)
        ElseIf _showIMapData Then
            _imapArrows.Remove(arrow)
        Else
            MyBase.RemoveArrow(arrow)
        End If
        _isDirty = True
    End Sub

    Public Overrides Sub RemoveTextBox(ByVal textBox As ChartTextBox)
        ' As with RemoveArrow, only the active view's list is searched.
        If _showOnOffRateMap Then
            _onOffRateTextBoxes.Remove(textBox)
        ElseIf _showIMapData Then
            _imapTextBoxes.Remove(textBox)
        Else
            MyBase.RemoveTextBox(textBox)
        End If
        _isDirty = True
    End Sub



#End Region

#Region "Private result routines"

    'Returns a datatable with the results for printing.  Multiple tables are added to the arraylist
    'to fit each of the data points on separate Stampa pages
    Private Function GetStampaResultTables(ByVal printing As Boolean) As ArrayList
        ' One XML element is returned per printed piece of the table, with each piece named
        ' summary0, summary1 and so on.
        Dim resultTables As New ArrayList

        'keeps track of the number of tables created for the stampa interface
        Dim tableNumber As Integer = 0
        Dim printTable As DataTable
        ' The table is built with the print formatting, so the column widths are measured on text
        ' where multi-value cells are split into lines.
        printTable = CreateResultsTable(printing)

        'A stampa table should only have enought columns so that the entire width of display is shown in the tables
        'Additional tables are created to show the remaining columns like windows does for the main display table
        Dim widths() As Integer = PrintTools.CalculatePrintColumnWidths(printTable)

        'Find the break points for the table widths should the data not fit on a single page
        Dim startCol As Integer = 1
        ' Column 0 is the row label and is repeated in every piece, so the sum starts at 1 and
        ' widths(0) is added to each width test.
        Dim totalWidth As Integer = 0

        Dim c As Integer
        ' The 727 limit is the printable table width also passed to CreateStampaTable. For
        ' example, widths 100, 300, 300, 200 put columns 1 and 2 in one piece (100 + 600 = 700)
        ' and column 3 in the next, because 100 + 600 + 200 = 900 is too wide.
        For c = 1 To printTable.Columns.Count - 1
            'Data width is based on page width, and the widths of the columns
            'Saving room for one new column in each table
            If widths(0) + totalWidth + widths(c) > 727 Then
                'create a results table with the current start column and end column, 
                resultTables.Add(CreateStampaResultTable(tableNumber, printTable, widths, startCol, c - 1))
                'increment the table number
                tableNumber += 1
                'Update the start col to the current column
                startCol = c
                'Reset the total width to zero
                totalWidth = 0
            End If
            ' After the loop ends, c equals Columns.Count, so the final call ends at the last
            ' column; a one-column table gives a final piece with no columns after column 0.
            totalWidth += widths(c)
        Next
        'Add the final table
        resultTables.Add(CreateStampaResultTable(tableNumber, printTable, widths, startCol, c - 1))

        ' Every piece except the last is added when a column does not fit; the last one is always
        ' added after the loop.
        Return resultTables
    End Function

    'Creates a stampa formated table
    Private Function CreateStampaResultTable(ByVal tableNumber As Integer, _
                                             ByVal dt As DataTable, _
                                             ByVal widths() As Integer, _
                                             ByVal startCol As Integer, _
                                             ByVal endCol As Integer) As XmlElement

        'There is always at least one column in each table
        Dim columns(1) As PrintTools.TableColumn
        ' Column 0 is always the left-aligned label column, with its own measured width.
        columns(0).name = dt.Columns(0).ColumnName
        columns(0).label = dt.Columns(0).Caption
        columns(0).width = widths(0)
        columns(0).align = "Left"

        'Additional columns are added as required
        Dim currentColumn As Integer = 1
        ' Resized to one slot per column from startCol to endCol plus the label column; for
        ' startCol 3 and endCol 3, that is two slots.
        ReDim Preserve columns(endCol - startCol + 1)
        Dim i As Integer
        For i = startCol To endCol
            columns(currentColumn).name = dt.Columns(i).ColumnName
            columns(currentColumn).label = dt.Columns(i).Caption
            columns(currentColumn).width = widths(i)
            ' All data columns are right-aligned, and currentColumn tracks the slot while i tracks
            ' the source column.
            columns(currentColumn).align = "Right"
            currentColumn += 1
        Next

        'Changed so that the results table is not repeated
        Dim table As XmlElement = _
            PrintTools.CreateStampaTable(_PRINT_TABLE_NAME & tableNumber, 50, 550, 727, 25, _
                                         _PRINT_TABLE_NAME, "", _
                                         columns, Color.Black)

        Return table
    End Function

    'Creates a data table which is fullyformed that can be added in rows to 
    'the stampa report page
    Private Function GetStampaResultValues(ByVal printing As Boolean) As ArrayList
        Dim tables As New ArrayList
        Dim summaryTable As DataTable = CreateResultsTable(printing)
        ' A list is returned even though it only holds one table, matching the ArrayList shape
        ' used by PrintTablesValuesStampa.
        tables.Add(summaryTable)
        Return tables
    End Function

    'Creates a data table which can be added to the rich text string during 
    'the report creation
    Private Function GetRTFResultTables() As String
        Dim summaryTable As DataTable = CreateResultsTable(False)
        ' The table from CreateResultsTable(False) is passed to PrintTools.BuildTableRTF with the
        ' flags True and False.
        Return PrintTools.BuildTableRTF(summaryTable, True, False)
    End Function


#End Region

    ''' <summary>
    ''' Returns a datatable with the summary results of all of the source runs
    ''' (and the user input on/off rate data when printing).
    ''' </summary>
    Private Function CreateResultsTable(ByVal printing As Boolean) As DataTable
        'Create the result table with the same columns as the source runs
        Dim summaryTable As New DataTable
        ' The columns come from the first source run only; every later run is assumed to have the
        ' same column count and order, because rows are copied by position.
        Dim column As DataColumn
        Dim myRun As IEvaluationTool
        Dim firstRun As Boolean = True
        Dim numberColumns As Integer
        Dim kaCol As Integer
        Dim kdCol As Integer
        Dim colNum As Integer
        ' Stays 0, so the user rows always put the point name in column 0.
        Dim strLength As Integer = 0

        ' The table name matches the prefix of the print table names in CreateStampaResultTable.
        summaryTable.TableName = _PRINT_TABLE_NAME

        'Cycle through all of the evaluation runs in the summary tool
        For Each myRun In _sourceRuns
            'First add the columns to the table, results from all runs should 
            'have the same columns
            If firstRun = True Then
                ' The column setup runs once, for the first run in the loop.
                firstRun = False
                'Create the number of columns found in the first result
                numberColumns = myRun.SummaryResults.Columns.Count
                ' colNum counts column positions so that the ka and kd indexes refer to columns of
                ' the new table.
                colNum = 0

                'Create the defined ka and Kd columns
                For Each column In myRun.SummaryResults.Columns

                    'Copy the column data, make sure that the columns are not defined
                    'as expressions, because the order in which the data is added to the table 
                    'prevents a circular loop.  (old take care, it appears that the summary data 
                    'isn't from the evaluation but has been modified from the original evaluation
                    'Modifications have been added so that changes for summary tool won't be 
                    'saved to disk
                    summaryTable.Columns.Add(New DataColumn(column.Caption))

                    ' The match is on "ka" or "kd" anywhere in the caption; when more than one
                    ' caption matches, the last one wins, and the index stays 0 if none does.
                    If column.Caption.Contains("ka") Then
                        kaCol = colNum
                    End If
                    If column.Caption.Contains("kd") Then
                        kdCol = colNum
                    End If

                    colNum = colNum + 1
                Next

            End If

            'Now add all of the rows in teh result columns
            For Each row As DataRow In myRun.SummaryResults.Rows
                ' Cells are cast to String, so every summary column is expected to hold text.
                If printing Then
                    'Make sure that if the data is being used for the printed report
                    'that multiple values in a cell are split over more than one line
                    For colNum = 0 To row.ItemArray.Length - 1
                        'Replace semicolons with line feed
                        row(colNum) = CType(row.Item(colNum), String).Replace("; ", vbLf)
                    Next
                End If
                ' Copying ItemArray places the values by position under this table's captions;
                ' when printing, the replaced text was already written into the source row, so the
                ' copy carries the line feeds.
                summaryTable.Rows.Add(row.ItemArray)
            Next

        Next


        'Add the user defined on off rate map data if available; make sure not to add the
        'annotated values
        If printing Then
            ' numberColumns stays 0 without source runs, which gives a zero-length array and empty
            ' user rows.
            Dim dataPoint As String() = New String(numberColumns - 1) {}
            For Each userData As OnOffRateData In _userOnOffRateDatatList
                For colNum = 0 To numberColumns - 1
                    ' Each user row gets its name in column 0, ka and kd formatted with the
                    ' scientific format from the preferences, and "-" in every other column.
                    If colNum = strLength Then
                        dataPoint(colNum) = userData.Name
                    ElseIf colNum = kaCol Then
                        dataPoint(colNum) = userData.ka.ToString(Global._preferences.NumberFormatScientific)
                    ElseIf colNum = kdCol Then
                        dataPoint(colNum) = userData.kd.ToString(Global._preferences.NumberFormatScientific)
                    Else
                        dataPoint(colNum) = "-"
                    End If
                Next
                ' The same array is reused for every user row, which works because
                ' DataRowCollection.Add copies the values into a new row.
                summaryTable.Rows.Add(dataPoint)
            Next
        End If

        'Accept the changes
        summaryTable.AcceptChanges()

        ' AcceptChanges marks every row unchanged, so the table is returned without pending edits.
        Return summaryTable
    End Function

#Region "Interaction Map Code "

    'Create the on off rate data for the plot
    Private Sub CreateOnOffRateMapData()
        'Results curves are automatically added to the overlay _curves collection
        Dim curveColor As Color
        ' One rotator serves the whole rebuild, so the run rows take the first colors and the user
        ' points continue the sequence after them.
        Dim rotator As New ColorRotator

        '---------------------------------------------------------------------------------------
        'Populate the new curve data.

        'Only the Kinetics one to one type evaluations have ka kd data
        If Not (SummaryClass.Equals("Kinetics") AndAlso _
            (SummaryType.Equals(Kinetics.KineticFitModel.OneToOne.ToString) _
             OrElse SummaryType.Equals(Kinetics.KineticFitModel.OneToOneDepletionCorrected.ToString) _
             OrElse SummaryType.Equals(Kinetics.KineticFitModel.OneToOneDiffusionCorrected.ToString))) Then
            ' For runs that are not one-to-one Kinetics fits, the view and the data flag are
            ' switched off and the method returns before clearing the old curves or adding the
            ' user points; And short-circuits, so SummaryType is never read when there are no
            ' runs.
            _showOnOffRateMap = False
            _hasKaKdData = False
            Exit Sub
        End If

        'Get the ka,kd results -- Note) column name should start with "ka" or "kd".
        'Create the onOffRateMap table
        Dim results As DataTable = ResultTable
        ' Unlike CreateResultsTable, which uses Contains, this search needs the column name to
        ' start with "ka" or "kd"; -1 means that column was not found.
        Dim kaCol As Integer = -1
        Dim kdCol As Integer = -1
        For colIndex As Integer = 0 To results.Columns.Count - 1
            ' When several columns start with "ka", the last one wins, as it does for "kd" below.
            If results.Columns(colIndex).ColumnName.StartsWith("ka") Then
                kaCol = colIndex
            End If
            If results.Columns(colIndex).ColumnName.StartsWith("kd") Then
                kdCol = colIndex
            End If
        Next

        'Clear the current curves
        For Each myCurve As Curve In _onOffRateCurves
            ' The old curves are disposed before the list is replaced, so their resources are
            ' released before new curves are built.
            myCurve.Dispose()
        Next

        'Reset the on off rate curve arraylist
        _onOffRateCurves = New ArrayList
        ' The label list is replaced together with the curves so that each new curve name gets a
        ' new key.
        _onOffRateTextLables = New SortedList(Of String, ChartTextBox)

        'First check that we have kaKd data
        If kaCol <> -1 AndAlso kdCol <> -1 Then
            ' The flag is only set here; when the columns are missing it keeps its earlier value,
            ' while the user points below are still plotted.
            _hasKaKdData = True

            'Cycle through each row of the results and add each kaKd value as a point
            Dim runNameCol As String
            Dim myKaStringArray As String()
            Dim myKdStringArray As String()
            Dim runCount As Integer
            For Each result As DataRow In results.Rows
                ' All points from one result row share a color, so several fits of one run appear
                ' in the same color.
                curveColor = rotator.GetNextColor()
                ' A cell holding several fits, such as "1e5; 2e5", is split on ";" into one string
                ' per fit.
                myKaStringArray = CType(result(kaCol), String).Split(New Char() {";"c})
                myKdStringArray = CType(result(kdCol), String).Split(New Char() {";"c})
                ' With equal counts, the values are paired by position: ka "1e5;2e5" with kd
                ' "1e-3;2e-3" gives two points named Run1 and Run1 (2).
                If myKaStringArray.Length = myKdStringArray.Length Then
                    'Pair each ka result with the kd result at the same position
                    runCount = 1
                    ' runCount appends a position suffix to every point except the first, which
                    ' keeps the curve names unique within a row.
                    For i As Integer = 0 To myKaStringArray.Length - 1
                        If runCount = 1 Then
                            runNameCol = CType(result(0), String)
                        Else
                            runNameCol = CType(result(0), String) & " (" & runCount.ToString & ")"
                        End If
                        ' Column 0 of the row is used as the point name base, the description and
                        ' the run id.
                        CreateOnOffRateChartData _
                            (runNameCol, curveColor, Global.StringToDouble(myKaStringArray(i)), Global.StringToDouble(myKdStringArray(i)), CType(result(0), String), _
                             CType(result(0), String))
                        runCount += 1
                    Next
                Else

                    ' If multiple results exist create the curves with curve names 
                    'Node # within the same run when there are multiple ka and kd results in
                    'the same run
                    runCount = 1
                    ' With different counts, every ka is combined with every kd: ka "1e5;2e5" and
                    ' kd "1e-3" give two points, Run1 and Run1 (2).
                    For i As Integer = 0 To myKaStringArray.Length - 1
                        For j As Integer = 0 To myKdStringArray.Length - 1
                            If runCount = 1 Then
                                runNameCol = CType(result(0), String)
                            Else
                                runNameCol = CType(result(0), String) & " (" & runCount.ToString & ")"
                            End If
                            CreateOnOffRateChartData(runNameCol, curveColor, Global.StringToDouble(myKaStringArray(i)), Global.StringToDouble(myKdStringArray(j)), CType(result(0), String), _
                                                     CType(result(0), String))
                            runCount += 1
                        Next
                    Next
                End If
            Next
        End If

        'Add the user input data to the ka,kd data regardless of the ka
        'kd metrics from run results
        Dim userData As OnOffRateData
        For Each userData In _userOnOffRateDatatList
            ' User points are plotted after the run points under the shared user-input run id;
            ' each one needs a name that no other curve uses, or adding its label fails.
            CreateOnOffRateChartData(userData.Name, rotator.GetNextColor, userData.ka, userData.kd, _
                                     "On/off rate map point", USER_INPUT_RUN_NAME)
        Next

    End Sub

    'Extract the data from the trial runs and load onto the summary run data
    'That data is, only the images. No need to generate trace calculations
    Private Sub CreateImageData()
        Dim myRun As IEvaluationTool
        Dim runName As String = ""

        ' For runs that are not InteractionMapTool runs, the view and the flag are switched off
        ' and the old images are kept.
        If Not SummaryClass.Equals("InteractionMapTool") Then
            _showIMapData = False
            _hasIMapData = False
            Exit Sub
        End If

        'Clear the images and chart items data
        'Ensure that any memory allocated to the image is 
        'released.  The memory allocated to 
        'the bitmap when it was opened or created using the 
        'overloaded.NET Framework constructors based on an 
        'image type or the handle to a GDI bitmap is not 
        'reclaimed automatically by the garbage collector 
        '(so requires explicit disposal).
        For Each oldImage As Bitmap In _images
            ' The bitmaps are disposed before a new list is built; the old ImageObj tiles still
            ' refer to them until _chartImages is replaced below.
            oldImage.Dispose()
            oldImage = Nothing
        Next

        ' _hasIMapData is only set inside the loop, so with no runs it keeps its earlier value.
        _images = New List(Of Bitmap)
        For Each myRun In _sourceRuns
            ' The flag is set on the first interaction-map run that is processed.
            _hasIMapData = True

            'Obtain a datatable with all of the evaluation 
            'information and extract the image from it
            Dim value As Bitmap = myRun.PrintImage(runName)

            'Create a graphics file to darw the title in the 
            Dim myGraphics As Graphics
            ' Graphics.FromImage requires a real bitmap; if PrintImage returns Nothing, this call
            ' fails.
            myGraphics = Graphics.FromImage(value)

            'Now draw the title on the bitmap
            If CType(myRun, InteractionMapTool).GrayScale Then
                ' Black text on grayscale maps and white text otherwise, drawn at a fixed 65, 5
                ' pixel offset with the chart title font.
                myGraphics.DrawString(CType(myRun, Overlay).DisplayName, _chartFonts.TitleFont.Font, _
                                      Brushes.Black, 65, 5)
            Else
                myGraphics.DrawString(CType(myRun, Overlay).DisplayName, _chartFonts.TitleFont.Font, _
                                      Brushes.White, 65, 5)

            End If
            myGraphics.Dispose()
            ' The titled bitmap is kept in _images, and the tile built below wraps this same
            ' object.
            _images.Add(value)


        Next

        'Create the chart image items array, the images will only 
        'be created once the final size is known,  This is determined by plotting 
        '1 to 16 in the viewport.
        _chartImages = New List(Of ImageObj)

        'This value dictates the number of windows to place in down the vertical 
        '(y column number) of the plot, x (row dimension) will automatically
        'be updated to create a square data area
        Dim numberDivisions As Integer
        ' The grid is the smallest square that holds every map: 5 images give ceiling(sqrt 5) = 3,
        ' which means a 3x3 grid with 4 empty cells.
        numberDivisions = CInt(Math.Ceiling(Math.Sqrt(_images.Count)))

        'This dictates the number of maps created
        Dim imageCount As Integer = 0
        Dim ColumnNum As Integer
        Dim rowNum As Integer
        Dim chartRectangle As RectangleF
        Dim myImage As ImageObj

        'Create the image data for each column
        For ColumnNum = numberDivisions - 1 To 0 Step -1
            ' ColumnNum counts grid rows from the top (numberDivisions - 1) down to 0, and rowNum
            ' counts the cells across each grid row.
            For rowNum = 0 To numberDivisions - 1
                'Create a rectangle for the from the lower left to center of the plot
                chartRectangle = New RectangleF(rowNum * _images(0).Width, (ColumnNum + 1) * _images(0).Height, _
                                                _images(0).Width, _images(0).Height)
                ' The cell rectangle is in axis units, with X = rowNum times the image width and,
                ' because of AlignV.Top, a top edge at Y = (ColumnNum + 1) times the height; with
                ' 5 images, images 0-2 sit at Y = 3h and images 3-4 at Y = 2h. Every cell uses the
                ' size of the first image.
                myImage = New ImageObj(_images(imageCount), chartRectangle, CoordType.AxisXYScale, AlignH.Left, _
                                       AlignV.Top)
                ' Tiles are clipped to the plot area and drawn behind any curves.
                myImage.IsClippedToChartRect = True
                myImage.ZOrder = ZOrder.E_BehindCurves
                _chartImages.Add(myImage)
                ' imageCount runs through _images in order, and both loops stop once the last
                ' image has been placed, so the remaining cells of the grid stay empty.
                imageCount += 1

                'Exit if all of the available data runs have had a chance to draw
                If imageCount > _images.Count - 1 Then Exit For
            Next
            'Exit if all of the available data runs have had a chance to draw
            If imageCount > _images.Count - 1 Then Exit For
        Next

    End Sub

    ''' <summary>
    ''' Create a specific curve with the associated lable
    ''' in the on off rate map
    ''' </summary>
    Private Sub CreateOnOffRateChartData(ByVal curveName As String, ByVal curveColor As Color, _
                                         ByVal ka As Double, ByVal kd As Double, _
                                         ByVal description As String, ByVal curveRunId As String)

        ' Each ka/kd pair becomes its own one-point curve, which gives every point a legend entry,
        ' a color and a label.
        Dim aKdChartData As New Curve(curveName, description, curveRunId)
        ' kd is the x value and ka is the y value, matching the Log kd and Log ka axis titles.
        aKdChartData.AppendDataPoint(kd, ka)
        aKdChartData.ZedGraphSymbol = SymbolType.Circle
        aKdChartData.ZedGraphSymbolVisible = True
        aKdChartData.ZedGraphSymbolFilled = True
        aKdChartData.ZedGraphColor = curveColor
        _onOffRateCurves.Add(aKdChartData)

        'Create and add in textboxes with the same ascenders and descenders
        'So that the ka kd points can be displayed in the summary RateMap
        Dim locationTextBox As New ChartTextBox(CType(_preferences.ChartFontInfo.TextBoxFont.Clone, FontInfo))
        'Create a text box for the specific kaKd curve
        'Only add labels and annotations to the first command display
        'Displaying the target and then the curveName. So if the same name is not used for other
        'different trace types and/or runs then each unique trace type and/or run will be added
        'to the on/off rate map.  If however, the same data analysis tool trace, the same type of 
        'run (drug dose curve, on/off map), the same target, the same runName, variable input parameter is 
        'used with the same type of model then the annotation will only be displayed for the 
        'first trace, even if the values from all traces are present.
        'Note)Change 11/3/2005.  This will now only work for the same target over different runs.

        If aKdChartData.Target <> "" Then
            ' A curve with a target is labeled with the target; otherwise its name is used.
            locationTextBox.Text = aKdChartData.Target
        Else
            locationTextBox.Text = aKdChartData.Name
        End If
        ' The label is placed exactly on its point, using data coordinates in the same kd, ka
        ' order as the point.
        locationTextBox.X = kd
        ' The label is stored under the curve name with SortedList.Add, which throws on a
        ' duplicate key, so every rate-map curve name must be unique, including the suffixed names
        ' and the user point names.
        locationTextBox.Y = ka
        'set the tag to null so that it has no label associated with it,
        'The user can not edit the plots. Only one tag names are used in the overlay
        'thus the label associated with the textBox will only be used on the overlay
        'were the tags are names
        locationTextBox.ZedGraphTextBox.Tag = Nothing

        'Now add the textbox to the sorted list 
        'Note)The curve name must be unique to the run for the summary
        ' plots (do not enter the same runs for scatter plot summary ploy.
        _onOffRateTextLables.Add(aKdChartData.Name, locationTextBox)

    End Sub


#End Region

End Class
