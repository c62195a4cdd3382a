#Region " Imports "

Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.IO
Imports ZedGraph
Imports System.Xml
Imports XmlSerializer = Util.XmlSerializer

#End Region

Partial Public Class OpenLTDataForm
    Inherits System.Windows.Forms.Form

#Region " Constants "

    ''' <summary>
    ''' A class-level Const with no access modifier is Private in Visual Basic, like the constants
    ''' that name one explicitly.
    ''' </summary>
    Const _FLUO_INSTRUMENT_TYPE As String = "green"

    ''' <summary>
    ''' The start text stops before the closing bracket, so it matches the opening tag whether or
    ''' not the tag carries attributes, while the end text is a complete closing tag.
    ''' </summary>
    Private Const _IMAP_FILE_START As String = "<interactionMapData"
    Private Const _IMAP_FILE_END As String = "</interactionMapData>"

    ''' <summary>
    ''' Header texts for the curve list; each pairs with the column index constant of the same name
    ''' below, so reordering the columns means changing both groups together.
    ''' </summary>
    Private Const _CURVE_INCLUDED As String = "Include"
    Private Const _CURVE_NAME As String = "Curve name"
    Private Const _CURVE_LIGAND As String = "Ligand"
    Private Const _CURVE_LIGAND_CONCENTRATION As String = "Ligand conc.(M)"
    Private Const _CURVE_TARGET As String = "Target"

    ''' <summary>
    ''' Zero-based column indices in the same order as the header texts above: Include is column 0,
    ''' so the ligand concentration column sits at index 3 and the target column at index 4.
    ''' </summary>
    Private Const _CURVE_INCLUDED_COLUMN As Int32 = 0
    Private Const _CURVE_NAME_COLUMN As Int32 = 1
    Private Const _CURVE_LIGAND_COLUMN As Int32 = 2
    Private Const _CURVE_LIGAND_CONCENTRATION_COLUMN As Int32 = 3
    Private Const _CURVE_TARGET_COLUMN As Int32 = 4

    Private Const _TEMP_CURVE_NAME As String = "Temperature curve"
    Private Const _HELP_FILE_NAME As String = "Open_LigandTracer"
    ''' <summary>
    ''' Both byte arrays are declared without a value, so each stays Nothing until some code assigns
    ''' it.
    ''' </summary>
    Private _LTKey() As Byte
    Private _LTIV() As Byte

#Region " LT 2.0 File Nodes, Attributes and Texts "

    ''' <summary>
    ''' XPath expressions that start with // match at any depth, so the Event and Curve paths return
    ''' every Event or Curve under every Cycle element, not just those under the first Cycle.
    ''' </summary>
    Private Const _LT2_RUN_NODE_XPATH As String = "//Run"
    Private Const _LT2_EVENT_NODES_XPATH As String = "//Cycle/Events/Event"
    Private Const _LT2_CURVE_NODES_XPATH As String = "//Cycle/Curves/Curve"

    ''' <summary>
    ''' A bare element name rather than an XPath expression like its neighbours, so it cannot be
    ''' passed to SelectNodes with the same meaning as the // constants.
    ''' </summary>
    Private Const _LT2_METHOD_NODE As String = "Method"
    Private Const _LT2_WIZARD_SETTINGS_NODE_XPATH As String = "//WizardSettings"

    Private Const _LT2_INSTRUMENT_PROPERTIES_NODE_XPATH As String = "//InstrumentProperties"

    Private Const _LT2_DISPLAY_SETTINGS_XPATH As String = "//DisplaySettings"
    Private Const _LT2_ADDED_CURVE_XPATH As String = "//AddedCurve"

    ''' <summary>
    ''' XML names are case-sensitive, so these attribute strings must match the file's spelling
    ''' exactly.
    ''' </summary>
    Private Const _LT2_RUN_VIEW_XPATH As String = "//RunView"
    Private Const _LT2_TIME_SCALE_ATTRIBUTE As String = "TimeScale"
    Private Const _LT2_AVERAGING_ATTRIBUTE As String = "Avg"
    Private Const _LT2_ACTIVE_CRV_ATTRIBUTE As String = "ActiveCrv"
    Private Const _LT2_REFERENCE_CRV_ATTRIBUTE As String = "ReferenceCrv"
    Private Const _LT2_FLUO_CORRECTION_ACTIVE As String = "FluoCorrection"
    Private Const _LT2_NUCLIDE_NAME As String = "NuclideName"
    Private Const _LT2_NUCLIDE_HALFTIME As String = "NuclideHalfTime"
    Private Const _LT2_DETECTION_TIME As String = "DetectionTime"
    Private Const _LT2_DELAY_TIME As String = "DelayTime"
    ''' <summary>
    ''' Event texts are compared as values, not element names, so their spaces and capitals are part
    ''' of the match.
    ''' </summary>
    Private Const _LT2_EVENT_TEMP_CTLR_ON As String = "Temp control on"
    Private Const _LT2_EVENT_TEMP_CTLR_OFF As String = "Temp control off"

    ''' <summary>
    ''' The key and value attribute names are lower-case while the other attribute names start with
    ''' a capital, and XML treats the two casings as different names.
    ''' </summary>
    Private Const _LT2_KEY_ATTRIBUTE As String = "key"
    Private Const _LT2_VALUE_ATTRIBUTE As String = "value"
    Private Const _LT2_VERSION_ATTRIBUTE As String = "Version"
    Private Const _LT2_DATE_ATTRIBUTE As String = "Date"
    Private Const _LT2_NAME_ATTRIBUTE As String = "Name"
    Private Const _LT2_POSITION_ATTRIBUTE As String = "Position"
    Private Const _LT2_TEXT_ATTRIBUTE As String = "Text"
    Private Const _LT2_TIME_ATTRIBUTE As String = "Time"
    Private Const _LT2_TYPE_ATTRIBUTE As String = "Type"

    Private Const _LT2_X_IS_SCALAR_ATTRIBUTE As String = "IsScalar"
    Private Const _LT2_X_UNIT_ATTRIBUTE As String = "XUnit"
    Private Const _LT2_Y_UNIT_ATTRIBUTE As String = "YUnit"

    ''' <summary>
    ''' These repeat the strings of _LT2_TYPE_ATTRIBUTE and _LT2_VERSION_ATTRIBUTE as separate
    ''' constants, so editing one pair does not change the other.
    ''' </summary>
    Private Const _LT2_Y_INSTRUMENT_TYPE_ATTRIBUTE As String = "Type"
    Private Const _LT2_Y_INSTRUMENT_SN_ATTRIBUTE As String = "SN"
    Private Const _LT2_Y_INSTRUMENT_VERSION_ATTRIBUTE As String = "Version"
    Private Const _LT2_Y_INSTRUMENT_SOFTWARE_ATTRIBUTE As String = "Software"

    ''' <summary>
    ''' Lower-case event texts, compared as exact values in the same way as the temperature control
    ''' texts above.
    ''' </summary>
    Private Const _LT2_EVENT_METHOD_PAUSED As String = "method paused"
    Private Const _LT2_EVENT_METHOD_START As String = "method start"
    Private Const _LT2_EVENT_METHOD_STOPPED As String = "method stopped"
    Private Const _LT2_EVENT_METHOD_UNPAUSED As String = "method unpaused"
    Private Const _LT2_EVENT_SAVING_FILE As String = "saving file"

#End Region

    Private Const _CURVE_NAME_SEPARATOR As String = "-"

#Region " Other Constants "

    Private Const _LT2_FLOU_CORRECTION_NUMBER As Int32 = 3
    Private Const _LT2_HIDDEN_CURVE_PREFIX As String = "@@"
    ''' <summary>
    ''' The short text Temp, kept apart from the longer display name held by _TEMP_CURVE_NAME.
    ''' </summary>
    Private Const _LT2_TEMP_CURVE As String = "Temp"

#End Region

#End Region

#Region " LT 2.0 Import Types Declarations "

    ''' <summary>
    ''' A NumberFormatInfo fixes the decimal and group separators used by any parse or format call
    ''' that is given it.
    ''' </summary>
    Private _decimalNumberFormat As System.Globalization.NumberFormatInfo
    ''' <summary>
    ''' The // XPath constants above can be passed to this XmlDocument's SelectNodes or
    ''' SelectSingleNode once it is loaded.
    ''' </summary>
    Private _lt2xml As XmlDocument
    Private _lt2TimeScale As Run.XAxisUnits
    ''' <summary>
    ''' An Int32 field starts at 0 until it is set.
    ''' </summary>
    Private _lt2Averaging As Int32
    Private _lt2NuclideCorr As Nuclide
    ''' <summary>
    ''' A Double field starts at 0, so a half-life that is never read stays 0.
    ''' </summary>
    Private _lt2NuclideHalfLife As Double
    Private _lt2FluoCorr As Boolean
    Private _lt2FluoInstrument As Boolean
    ''' <summary>
    ''' The curve list and the added-name list are separate, so added curves are tracked by name
    ''' strings only; both lists are Nothing until constructed, and using them earlier throws
    ''' NullReferenceException.
    ''' </summary>
    Private _lt2BaseCurves As List(Of Curve)
    Private _lt2AddedCurveNames As List(Of String)
    ''' <summary>
    ''' The temperature curve is held apart from _lt2BaseCurves and stays Nothing when none has been
    ''' stored.
    ''' </summary>
    Private _lt2TempCurve As Curve

#End Region

#Region " OpenLT data form Members "

    Private _fileType As FileType
    Private _ltData As LigandTracerData
    Private _advancedMode As Boolean
    Private _selectedPositionData As Boolean
    Private _continuosData As Boolean
    Private _blockGappedData As Boolean
    ''' <summary>
    ''' An ArrayList holds items as Object, so each item must be cast back to its own type when
    ''' read.
    ''' </summary>
    Private _openedFiles As ArrayList
    Private _run As Run
    ''' <summary>
    ''' Boolean fields start False; _initiating, _updatingChart and _populatingListView are separate
    ''' flags, and each must be reset by whatever code sets it.
    ''' </summary>
    Private _initiating As Boolean
    Private _okButtonClicked As Boolean
    Private _customHalflifeTime As Double
    ''' <summary>
    ''' Both indices start at 0, which is a valid first item, unlike the -1 that
    ''' ComboBox.SelectedIndex reports when nothing is selected.
    ''' </summary>
    Private _selectedNuclideIndex As Int32
    Private _selectedRefIndex As Int32
    ''' <summary>
    ''' A Hashtable keeps keys and values as Object, with no type checking on either side.
    ''' </summary>
    Private _createdChartCurves As Hashtable
    Private _updatingChart As Boolean
    Private _checkAll As Boolean
    Private _populatingListView As Boolean
    ''' <summary>
    ''' The fill text and the subitem index work as a pair and only make sense together.
    ''' </summary>
    Private _fillColumnText As String
    Private _fillColumnSubItem As Int32

    ''' <summary>
    ''' Stores a column index for the in-place edit text box _listViewEditTextbox, and starts at 0,
    ''' which is the Include column.
    ''' </summary>
    Private _editedColumn As Int32
    Private _listViewColumnSorter As ListViewColumnSorter
    Private _progressForm As ProgressForm

#End Region

#Region " Zooming Members "

    ''' <summary>
    ''' WithEvents lets Handles clauses attach to this item's events, and assigning a new instance
    ''' to the field moves those handlers to it.
    ''' </summary>
    Private WithEvents _zoomToExtentsMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' A ZedGraph TextObj is a text item drawn inside the chart pane.
    ''' </summary>
    Private _coords As ZedGraph.TextObj
    Private _relativeCoords As Boolean
    ''' <summary>
    ''' _startX pairs with _startY in the dragging region; both Doubles start at 0.
    ''' </summary>
    Private _startX As Double

    ''' <summary>
    ''' Friend makes these controls reachable from anywhere in the same assembly, not just from this
    ''' form.
    ''' </summary>
    Friend WithEvents _lt2CurveGroupBox As GroupBox

    Friend WithEvents _lt2NuclideCorrComboBox As ComboBox

    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents _lt2NuclideCorrLabel As System.Windows.Forms.Label
    Friend WithEvents _lt2AddButton As Button
    Friend WithEvents _lt2AveragingComboBox As ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _lt2FluoCorrectonCheckBox As CheckBox
    Friend WithEvents _lt2NuclideHalfTimeLabel As System.Windows.Forms.Label
    Friend WithEvents _lt2Separator As MenuItem
    Friend WithEvents _lt2RemoveSelectedMenuItem As MenuItem
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents _lt2PosPlateControl As LTPlateControl
    ''' <summary>
    ''' The active and reference list views sit beside _activeListBox and _referenceComboBox
    ''' declared further down, so both sets of controls exist on the form together.
    ''' </summary>
    Friend WithEvents _lt2ActiveListView As ListView
    Friend WithEvents ColumnHeader11 As ColumnHeader
    Friend WithEvents ColumnHeader12 As ColumnHeader
    Friend WithEvents _lt2ReferenceListView As ListView
    Friend WithEvents ColumnHeader13 As ColumnHeader
    Friend WithEvents ColumnHeader14 As ColumnHeader
    Friend WithEvents _noPositionsLabel As System.Windows.Forms.Label

#End Region

#Region " Dragging support "

    ''' <summary>
    ''' Holds the Y coordinate paired with _startX.
    ''' </summary>
    Private _startY As Double

#End Region

#Region " Initialization and Form Load "

#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Designer-managed control fields; the designer regenerates this block, so hand edits here can
    ''' be overwritten.
    ''' </summary>
    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents _curvesChecklistContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents _uncheckAllMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _checkAllMenuItem As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The ZedGraphControl owns a GraphPane that holds the drawn curves and text items such as
    ''' _coords.
    ''' </summary>
    Friend WithEvents _chart As ZedGraph.ZedGraphControl
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _nameTextbox As TextBoxEx
    Friend WithEvents _axisPropertiesGroupbox As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents _yAxisUnitTextBox As TextBoxEx
    Friend WithEvents _descriptionTextBox As TextBoxEx
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents _runPropertyGrid As System.Windows.Forms.PropertyGrid
    Friend WithEvents _xAxisUnitComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents _tempCurveButton As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
    ''' <summary>
    ''' This edit text box is the in-place editor paired with _editedColumn.
    ''' </summary>
    Friend WithEvents _listViewEditTextbox As TextBoxEx
    ''' <summary>
    ''' The fill menu item shares the curve list context menu with the check and uncheck items.
    ''' </summary>
    Friend WithEvents _fillColumnMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _fillSeparatorMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _listviewPanel As System.Windows.Forms.Panel
    Friend WithEvents Splitter1 As GartelorSplitter
    Friend WithEvents _chartPanel As System.Windows.Forms.Panel
    Friend WithEvents _continousCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _blockGapCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _curvesListViewEx As ListViewEx
    Friend WithEvents _reloadLabel As System.Windows.Forms.Label
    Friend WithEvents _invertCheckStateMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _checkSelectedMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _uncheckSelectedMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The two zero check boxes are separate controls, one for each axis.
    ''' </summary>
    Friend WithEvents _yZeroCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _xZeroCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _cutCurveButton As System.Windows.Forms.Button
    Friend WithEvents _separator1Panel As System.Windows.Forms.Panel
    Friend WithEvents _separator2Panel As System.Windows.Forms.Panel
    Friend WithEvents _splitLabel As System.Windows.Forms.Label
    Friend WithEvents _curveGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _alignLabel As System.Windows.Forms.Label
    Friend WithEvents _splitLabel3 As System.Windows.Forms.Label
    Friend WithEvents _chartGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _showCurveEventsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _helpButton As System.Windows.Forms.Button
    Friend WithEvents _referenceComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _activeListBox As System.Windows.Forms.ListBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents _selectCurveDataCheckBox As System.Windows.Forms.CheckBox
#End Region

#End Region

End Class
