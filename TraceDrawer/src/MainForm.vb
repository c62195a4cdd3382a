Imports ZedGraph
Imports System.Runtime.InteropServices

Partial Friend Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI

#Region " Constants "

    ' Column names for the curve interval list
    Private Const _CURVE_INTERVAL_NAME As String = "Name"
    ''' <summary>
    ''' Column titles for the curve interval list, one constant per column, including the "Name"
    ''' title just above. Each is plain display text, so units such as the "(M)" in "Conc.(M)" are
    ''' part of the string and go wherever the constant is used. Editing a string changes the title
    ''' everywhere it is used. Renaming a constant changes only the source.
    ''' </summary>
    Private Const _CURVE_INTERVAL_CONC As String = "Conc.(M)"
    Private Const _CURVE_INTERVAL_CURVE As String = "Curve"
    Private Const _CURVE_INTERVAL_TIME As String = "Start time"
    Private Const _CURVE_INTERVAL_WIDTH As String = "Width"
    Private Const _CURVE_INTERVAL_MEAN As String = "Average"
    Private Const _CURVE_INTERVAL_MIN As String = "Min"
    Private Const _CURVE_INTERVAL_MAX As String = "Max"
    Private Const _CURVE_INTERVAL_SD As String = "SD"
    Private Const _CURVE_INTERVAL_SLOPE As String = "Slope"
    Private Const _CURVE_INTERVAL_RELATIVE_INTERVAL As String = "Relative to"
    Private Const _CURVE_INTERVAL_RELATIVE_MEAN As String = "Rel. average"
    Private Const _CURVE_INTERVAL_LAST_EMPTY As String = ""

    ' Tags for the curve checkbox
    Private Const _CURVE_CONTEXT_MENU_REMOVE_SELECTED As String = "Re&move selected"
    ''' <summary>
    ''' Captions for the curve check box context menu. In Windows Forms menu text, the character
    ''' after "&amp;" is underlined and becomes the access key, so "&amp;Rename" is reached with R
    ''' and "Re&amp;move selected" with M. A literal ampersand would need "&amp;&amp;". Both show
    ''' captions put the ampersand before O.
    ''' </summary>
    Private Const _CURVE_CONTEXT_MENU_RENAME As String = "&Rename"
    Private Const _CURVE_CONTEXT_MENU_SELECT As String = "&Select"
    Private Const _CURVE_CONTEXT_MENU_UNSELECT As String = "&Unselect"
    Private Const _CURVE_CONTEXT_MENU_ZOOM_DEFAULT As String = "&Zoom to default"
    Private Const _CURVE_CONTEXT_MENU_HIDE_SELECTED As String = "&Hide selected"
    Private Const _CURVE_CONTEXT_MENU_SHOW_SELECTED As String = "SH&ow selected"
    Private Const _CURVE_CONTEXT_MENU_SHOW As String = "Sh&ow"
    ''' <summary>
    ''' A plain text marker, not a caption and not a type reference. Although it reads like a type
    ''' name, it is only a string, so renaming any type with that name leaves it unchanged.
    ''' </summary>
    Private Const _EVALUATION_ITEM_TAG As String = "IEvaluationItemTabPage"
    ''' <summary>
    ''' Keys for form settings. The key is each constant's string, not the constant's name, and the
    ''' two do not always match: _STATE_INTERVAL_WIDTH holds "useIntervalValue", while the
    ''' similar-looking "useIntervalCursors" and "useIntervalWidth" belong to other constants.
    ''' Changing a string changes the key itself, so anything stored under the old text is no longer
    ''' found by that key.
    ''' </summary>
    Private Const _STATE_LEGEND_VISIBLE As String = "legendVisible"
    Private Const _STATE_LEGEND_POSITION As String = "legendPosition"
    Private Const _STATE_SHOW_INTERVAL_TYPE As String = "showIntervalType"
    Private Const _STATE_SHOW_EVENT_TYPE As String = "showEventType"
    Private Const _STATE_INTERVAL_USE_CURSORS As String = "useIntervalCursors"
    Private Const _STATE_INTERVAL_USE_WIDTH As String = "useIntervalWidth"
    Private Const _STATE_INTERVAL_WIDTH As String = "useIntervalValue"
    ''' <summary>
    ''' OpenFileDialog.FilterIndex counts filters from 1, not 0. This matters for any value kept
    ''' under this key when it is tied to the dialog.
    ''' </summary>
    Private Const _STATE_LAST_OPEN_FILTER_INDEX As String = "lastOpenFilterIndex"
    Private Const _STATE_LEFT_PANEL_WIDTH As String = "leftPanelWidth"
    Private Const _STATE_RUN_PANEL_HEIGHT As String = "runPanelHeight"
    Private Const _STATE_OVERVIEW_PANEL_HEIGHT As String = "overviewPanelHeight"
    Private Const _STATE_EVALUATION_PANEL_HEIGHT As String = "evaluationPanelHeight"
    Private Const _STATE_WORKING_DIRECTORY As String = "workingDirectory"
    ''' <summary>
    ''' Undo descriptions are Public, unlike the constants above, so other classes can reach them as
    ''' MainForm.UNDO_... Several end with a space, for example UNDO_ADD_INTERVAL, UNDO_NORMALIZE,
    ''' UNDO_REMOVE_RUN and UNDO_TIME_SCALE. These read as prefixes that text joins directly onto.
    ''' The ones without a trailing space read as complete labels. Keep the trailing spaces when
    ''' editing, or joined text will run into the last word.
    ''' </summary>
    Public Const UNDO_ADD_EVAL_ITEM As String = "Add new evaluation item"
    Public Const UNDO_ADD_INTERVAL As String = "Add curve interval "
    Public Const UNDO_ADD_OVERLAY As String = "Add new overlay"
    Public Const UNDO_ADD_RUN As String = "Add run "
    Public Const UNDO_ADD_RUN_TO_OVERLAY As String = "Add run to overlay "
    ''' <summary>
    ''' The "(s)" in texts such as "Cut curve(s)" and "Remove curve(s)" lets one label cover an
    ''' action on one curve or on many, so the text does not depend on the count.
    ''' </summary>
    Public Const UNDO_CUT_CURVES As String = "Cut curve(s)"
    ''' <summary>
    ''' UNDO_DRAG_CURVE and UNDO_MOVE_CURVES are separate constants with different texts ("Move
    ''' curve" and "Move curve(s)"). The two kinds of move therefore stay distinguishable by their
    ''' description.
    ''' </summary>
    Public Const UNDO_DRAG_CURVE As String = "Move curve"
    Public Const UNDO_MOVE_CURVES As String = "Move curve(s)"
    Public Const UNDO_NORMALIZE As String = "Normalize "
    Public Const UNDO_OFFSET_BY_INTERVAL As String = "Curve offset by curve interval "
    Public Const UNDO_OFFSET_BY_X As String = "Curve offset by X value "
    Public Const UNDO_REFERENCE_SUBTRACTION As String = "Reference subtraction"
    Public Const UNDO_REMOVE_CURVE As String = "Remove curve(s)"
    Public Const UNDO_REMOVE_INTERVAL As String = "Remove curve interval(s)"
    Public Const UNDO_REMOVE_OVERLAY As String = "Remove overlay "
    Public Const UNDO_REMOVE_RUN As String = "Remove run "
    Public Const UNDO_REMOVE_EVAL_ITEM As String = "Remove evaluation item "
    Public Const UNDO_RENAME_CURVE As String = "Rename curve"
    Public Const UNDO_SCALE_CURVES As String = "Scale curve(s)"
    Public Const UNDO_SPLIT_CURVES As String = "Split curve(s)"
    Public Const UNDO_CONCAT_CURVES As String = "Concat curves"
    ''' <summary>
    ''' "Time scale changed to " ends mid-sentence. It reads as complete only once the new scale's
    ''' text is appended after the space.
    ''' </summary>
    Public Const UNDO_TIME_SCALE As String = "Time scale changed to "
    Public Const UNDO_FINALIZED_ITEM As String = "Finalize "
    Public Const UNDO_MERGE_FILE As String = "Merge file "
    Public Const UNDO_ADD_TEXTBOX As String = "Add textbox"
    Public Const UNDO_REMOVE_TEXTBOX As String = "Remove textbox"
    Public Const UNDO_EDIT_TEXTBOX As String = "Edit textbox"
    Public Const UNDO_ADD_ARROW As String = "Add arrow"
    Public Const UNDO_REMOVE_ARROW As String = "Remove arrow"
    Public Const UNDO_EDIT_ARROW As String = "Edit arrow"
    Public Const UNDO_AXIS_INFO_CHANGE As String = "Edit axis settings"
    Public Const UNDO_FONT_INFO_CHANGE As String = "Edit font settings"
    Public Const UNDO_REDUCE_DATA As String = "Reduce data"
    Public Const UNDO_CUT_SPIKES As String = "Cut spikes"
    Public Const UNDO_DIFFERENTIATE_RUN As String = "Differentiate data"
    Public Const UNDO_DUPLICATE_ITEM As String = "Duplicate item "
    ''' <summary>
    ''' Public chart strings, reachable from outside the form as MainForm.CHART_COORD and
    ''' MainForm.CHART_CURSOR, unlike the private internal tags further down.
    ''' </summary>
    Public Const CHART_COORD As String = "Coord"
    Public Const CHART_CURSOR As String = "Cursor"
    Private Const _SCROLL_MARGIN As Integer = 10
    ''' <summary>
    ''' The snap reach is 25 screen pixels, not graph units. On screen it stays the same at every
    ''' zoom level, while the span of data it covers grows or shrinks with the axis scale.
    ''' </summary>
    Private Const _DRAG_SNAP_PIXEL_DISTANCE As Integer = 25
    ''' <summary>
    ''' Internal tag strings with a long "_internal_usage_only" suffix. The suffix keeps them
    ''' distinct from ordinary short labels, so an object carrying one of these strings is unlikely
    ''' to clash with text a user types.
    ''' </summary>
    Private Const _ARROW_MARK_LABEL As String = "ArrowObjMarkLabel_internal_usage_only"
    Private Const _TAG_DRAG_DIST_CURVE As String = "DragDistanceCurveLabel_internal_usage_only"
    ''' <summary>
    ''' Raster-operation value for the dwRop parameter of the BitBlt declaration at the end of the
    ''' class. It is declared Integer to match that parameter's type. The value is the GDI SRCCOPY
    ''' code, which copies the source rectangle to the destination without combining it with
    ''' existing pixels.
    ''' </summary>
    Private Const _SRC_COPY As Integer = &HCC0020
    ' Prefix of the FUNCTION_NAME constants in the chart handlers (MainForm.13.vb)
    Private Const C_MOD_NAME As String = "MainForm."

#End Region

#Region " Members for the Overview panel items "

    ''' <summary>
    ''' The selection sets are non-generic Hashtables, so keys and values are typed Object. Each
    ''' read needs a cast, and a wrong type shows up only at run time. Hashtable.Add throws when the
    ''' key is already present, while assigning through the indexer overwrites. A Hashtable keeps no
    ''' order, so iterating these sets does not give the order in which items were selected.
    ''' </summary>
    Private _selectedRuns As Hashtable
    Private _selectedCurves As Hashtable
    Private _selectedIntervals As Hashtable

#End Region

#Region " Members for the General panel "

    ''' <summary>
    ''' An untyped ArrayList: items come back as Object and need casting. Unlike the Hashtables, it
    ''' keeps insertion order, so enumeration follows the order pages were added.
    ''' </summary>
    Private _generalTabPages As ArrayList

#End Region

#Region " Members for the Miniature panel "

    ''' <summary>
    ''' Another untyped map. Lookups need a key of the same type and equality used when the entry
    ''' was added; a missing key returns Nothing from the indexer rather than throwing.
    ''' </summary>
    Private _miniatureCollection As Hashtable

#End Region

#Region " Members for the Overview and Miniature "

    ''' <summary>
    ''' Untyped map like the selection tables, with the same cast and duplicate-key rules.
    ''' </summary>
    Private _curveChecks As Hashtable
    ''' <summary>
    ''' Click-target fields are reference types and start as Nothing. Until something is assigned,
    ''' code reading them meets Nothing.
    ''' </summary>
    Private _clickedCheckbox As CurveCheckBox
    Private _clickedCheckboxCurve As Curve
    Private _axisClicked As Boolean
    ''' <summary>
    ''' _lastClickedCheckBox is a separate field from _clickedCheckbox, so the two can refer to
    ''' different check boxes at the same time.
    ''' </summary>
    Private _lastClickedCheckBox As CurveCheckBox
    ''' <summary>
    ''' ZedGraph types: LineItem is a plotted curve, TextObj is a text object and ArrowObj is an
    ''' arrow drawn on the pane. Each field holds one object of its kind.
    ''' </summary>
    Private _clickedChartCurve As LineItem
    Private _clickedChartText As TextObj
    Private _clickedArrow As ArrowObj
    Private _isSelectingCurve As Boolean
    Private _isUpdatingToolGUI As Boolean
    Private _isUpdatingVisiblityAll As Boolean
    Private _isZoomAllowed As Boolean


    ''' <summary>
    ''' An enum field starts at the member whose underlying value is 0, so _activeTool holds that
    ''' MainForm.Tool member until assigned.
    ''' </summary>
    Private _activeTool As MainForm.Tool
    ''' <summary>
    ''' Integer size fields start at 0 until assigned.
    ''' </summary>
    Private _miniSizeX As Integer
    Private _miniSizeY As Integer
    Private _minimizeRunPanel As Boolean

#End Region

#Region " Members for the Tool panel "

#Region " Cursors "

    ''' <summary>
    ''' The two cursors are ZedGraph LineObj graph objects, each with its own TextObj for its name.
    ''' They are separate fields rather than an array, so each cursor and its label are handled by
    ''' name.
    ''' </summary>
    Private _cursor1 As LineObj
    Private _cursor2 As LineObj
    Private _cursor1Name As TextObj
    Private _cursor2Name As TextObj
    Private _cursorsSetByCode As Boolean
    ''' <summary>
    ''' _coords is a ZedGraph TextObj, the same type as the cursor name labels, and starts as
    ''' Nothing.
    ''' </summary>
    Private _coords As TextObj
    Private _relativeCoords As Boolean

#End Region

#Region " Curve Interval "

    Private _curveIntervalListviewSorter As ListViewColumnSorter
    ''' <summary>
    ''' _intervalWidth is a Double and starts at 0.0 until assigned; _intervalWidthConstant and
    ''' _intervalsetByCode start False.
    ''' </summary>
    Private _intervalWidthConstant As Boolean
    Private _intervalWidth As Double
    Private _intervalsetByCode As Boolean

#End Region

#End Region

#Region " Members for the Overview and Tool panels "

    ''' <summary>
    ''' Both display settings use the same nested MainForm.EventDisplayType enum, so intervals and
    ''' events can hold different choices from one set of values. Each starts at the enum member
    ''' whose value is 0.
    ''' </summary>
    Private _showIntervalType As MainForm.EventDisplayType
    Private _showEventType As MainForm.EventDisplayType

#End Region

#Region " Members for mouse clicks/hits on charts and flowlayout "

    Private _startX As Double
    Private _startY As Double
    Private _mouseStartClick As System.Drawing.Point
    ''' <summary>
    ''' In ZedGraph, LineItem derives from CurveItem. So _dragCurve can refer to any curve kind,
    ''' while _dragDistanceCurve can only hold a line curve.
    ''' </summary>
    Private _dragDistanceCurve As LineItem
    Private _dragCurve As CurveItem
    ''' <summary>
    ''' _dragCursor has the same LineObj type as _cursor1 and _cursor2, so it can refer to either
    ''' cursor. _dragObject is typed GraphObj, the ZedGraph base class of LineObj, TextObj and
    ''' ArrowObj, so it can hold any of those objects.
    ''' </summary>
    Private _dragCursor As LineObj
    Private _dragObject As GraphObj
    Private _markPoint As LineItem
    ''' <summary>
    ''' _dragIndex starts at 0, which is also the first valid index in a ZedGraph point list. The
    ''' default value alone therefore does not show whether a point was picked.
    ''' </summary>
    Private _dragIndex As Integer
    ''' <summary>
    ''' A ZedGraph PointPair carries X and Y as Doubles, plus a Z value.
    ''' </summary>
    Private _startPair As PointPair
    Private _lastX As Double
    Private _lastY As Double

    Friend WithEvents _shortCutsMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _offsetXCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _curveMoveApplyButton As System.Windows.Forms.Button
    ''' <summary>
    ''' CollapsiblePanel fields. The start and end text boxes for the spike range are separate
    ''' TextBoxEx fields.
    ''' </summary>
    Friend WithEvents _cutSpikesCollapsiblePanel As CollapsiblePanel
    Friend WithEvents _cutSpikesEndTextBox As TextBoxEx
    Friend WithEvents _cutSpikesApplyButton As System.Windows.Forms.Button
    Friend WithEvents _cutSpikesStartTextBox As TextBoxEx
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents _derivativePanel As CollapsiblePanel
    Friend WithEvents _derivativeNewOverlayCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _derivativeApplyButton As System.Windows.Forms.Button
    ''' <summary>
    ''' _progressForm is Private and not WithEvents, unlike the controls around it, so no Handles
    ''' clause can target its events.
    ''' </summary>
    Private _progressForm As ProgressForm
    Friend WithEvents _factoryMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _regionalHelpMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _curveListGartelorSplitter As GartelorSplitter
    Friend WithEvents _chartPanel As System.Windows.Forms.Panel
    Friend WithEvents _curveListPanel As System.Windows.Forms.Panel
    Friend WithEvents _coordsLabel As System.Windows.Forms.Label
    Friend WithEvents _duplicateMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _viewEventsMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _checkForInvalidCurveDataMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _sortByNameMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents _sortByTypeMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _timeScaleGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _timeHoursRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _timeDaysRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _timeSecondsRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _timeMinutesRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _testSymbolComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _testLineComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _zedgraphSymbolImageList As System.Windows.Forms.ImageList
    Friend WithEvents _zedgraphLineImageList As System.Windows.Forms.ImageList
    Friend WithEvents _sortByColorMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents _highlightSelectedMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _imapChecksumMenuItem As System.Windows.Forms.MenuItem
#End Region

#Region " Windows Screen elements "
    ''' <summary>
    ''' Container of the Windows Forms pattern. Disposing a Container disposes every component that
    ''' was added to it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Friend WithEvents _bottomPanel As System.Windows.Forms.Panel
    Friend WithEvents _bottomPanelSplitter As GartelorSplitter
    Friend WithEvents _mainPanel As System.Windows.Forms.Panel
    Friend WithEvents _openMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _saveMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _exitMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _saveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents _saveAsMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _removeButton As System.Windows.Forms.Button
    Friend WithEvents _leftPanel As System.Windows.Forms.Panel
    Friend WithEvents _curveCheckContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents _colorDialog As System.Windows.Forms.ColorDialog
    Friend WithEvents _fileMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _editMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _helpMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _aboutMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _newButton As System.Windows.Forms.Button
    Friend WithEvents _renameCurveMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _toolsMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _preferencesMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _mainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents _undoMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _redoMenuItem As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' FlowLayoutPanel defaults to FlowDirection.LeftToRight with WrapContents True. Children are
    ''' placed in the order they were added, which is why their order in Controls decides their
    ''' order on screen.
    ''' </summary>
    Friend WithEvents _curveCheckFlowpanel As FlowLayoutPanel
    Friend WithEvents _overlayFlowpanel As FlowLayoutPanel
    Friend WithEvents _runFlowpanel As FlowLayoutPanel
    Friend WithEvents _legendCheckBox As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' The tools TabControl shows tab pages such as _appearanceTab, _modificationTab,
    ''' _curveIntervalsTab and _scalingTab.
    ''' </summary>
    Friend WithEvents _toolsTabControl As System.Windows.Forms.TabControl
    Friend WithEvents _curvePropertiesPanel As System.Windows.Forms.GroupBox
    Friend WithEvents _pointSizeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _lineWidthComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _pointVisibleCheck As System.Windows.Forms.CheckBox
    Friend WithEvents _pointFillCheck As System.Windows.Forms.CheckBox
    Friend WithEvents _curveColorPanel As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _curveColorBotton As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _chartPropertiesPanel As System.Windows.Forms.GroupBox
    Friend WithEvents _yAxisTextbox As TextBoxEx
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents _xAxisTextbox As TextBoxEx
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents _titleTextbox As TextBoxEx
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents _miniaturContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents _miniRemoveMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _miniPropertiesMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents _purgeUndoMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _intervalEndTextBox As TextBoxEx
    Friend WithEvents _intervalStartTextBox As TextBoxEx
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    ''' <summary>
    ''' ColumnHeader fields for the interval list. Their order in the list view, not the order of
    ''' these fields, decides which column is which.
    ''' </summary>
    Friend WithEvents _nameHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _curveHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _meanHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _sdHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _slopeHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _relativeHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _relativeMeanHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents label17 As System.Windows.Forms.Label
    Friend WithEvents _timeHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _widthHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _curveExtentsApplyButton As System.Windows.Forms.Button
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents _curveXAxisExtentsPanel As CollapsiblePanel
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents _curveScalePanel As CollapsiblePanel
    Friend WithEvents _curveScaleApplyButton As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents _yScaleTextbox As TextBoxEx
    Friend WithEvents _xScaleTextbox As TextBoxEx
    Friend WithEvents _colorByPanel As System.Windows.Forms.GroupBox
    Friend WithEvents _colorByConcentrationRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _colorByRunRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _colorBynameRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _colorByCustomRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _moreCurvePropertiesButton As System.Windows.Forms.Button
    Friend WithEvents _lessCurvePropertiesButton As System.Windows.Forms.Button
    Friend WithEvents _colorByAllSameRadiobutton As System.Windows.Forms.RadioButton
    Friend WithEvents _normalizePanel As CollapsiblePanel
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents _normalizeButton As System.Windows.Forms.Button
    Friend WithEvents _normalizeMaxTextBox As TextBoxEx
    Friend WithEvents _normalizeMinTextBox As TextBoxEx
    Friend WithEvents _normalizeZeroCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _intervalWidthCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _intervalWidthTextBox As TextBoxEx
    Friend WithEvents _intervalNameTextBox As TextBoxEx
    Friend WithEvents _appearanceTab As System.Windows.Forms.TabPage
    Friend WithEvents _modificationTab As System.Windows.Forms.TabPage
    Friend WithEvents _curveIntervalsTab As System.Windows.Forms.TabPage
    ''' <summary>
    ''' The legacy ToolBar. Its separators are ToolBarButton instances too, because that control
    ''' uses buttons with a separator style to draw gaps, which is why the _separator fields share
    ''' the button type.
    ''' </summary>
    Friend WithEvents _toolBar As System.Windows.Forms.ToolBar
    Friend WithEvents _newToolBarButton As System.Windows.Forms.ToolBarButton
    Friend WithEvents _toolbarImageList As System.Windows.Forms.ImageList
    Friend WithEvents _openToolBarButton As System.Windows.Forms.ToolBarButton
    Friend WithEvents _saveToolBarButton As System.Windows.Forms.ToolBarButton
    Friend WithEvents _separator1 As System.Windows.Forms.ToolBarButton
    Friend WithEvents _undoToolBarButton As System.Windows.Forms.ToolBarButton
    Friend WithEvents _redoToolBarButton As System.Windows.Forms.ToolBarButton
    Friend WithEvents _separator2 As System.Windows.Forms.ToolBarButton
    Friend WithEvents _propertiesToolBarButton As System.Windows.Forms.ToolBarButton
    Friend WithEvents _printToolBarButton As System.Windows.Forms.ToolBarButton
    Friend WithEvents _separator3 As System.Windows.Forms.ToolBarButton
    Friend WithEvents _curveSplitApplyButton As System.Windows.Forms.Button
    Friend WithEvents _curveSplitXvalueTextbox As TextBoxEx
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents _curveSubtractionPanel As CollapsiblePanel
    Friend WithEvents _curveSubtractionApplyButton As System.Windows.Forms.Button
    Friend WithEvents _curveSplitPanel As CollapsiblePanel
    Friend WithEvents _curveSubtractionKeepOriginalCheckbox As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' There are two independent ToolTip components. Each keeps its own text per control and its
    ''' own timing, so one control can carry text in both.
    ''' </summary>
    Friend WithEvents _curveCheckToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents _printMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents _helpDocumentMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _intervalRelativeToCombo As System.Windows.Forms.ComboBox
    Friend WithEvents _intervalRemoveButton As System.Windows.Forms.Button
    Friend WithEvents _intervalAddButton As System.Windows.Forms.Button
    Friend WithEvents _hideSelectedMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _removeSelectedCurveMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _newMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _addEvaluationButton As System.Windows.Forms.Button
    Friend WithEvents _openAndMergeMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _exportChartMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _addSimulatedDataMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents _scalingTab As System.Windows.Forms.TabPage
    Friend WithEvents _dataReductionPanel As CollapsiblePanel
    Friend WithEvents _dataReductionButton As System.Windows.Forms.Button
    Friend WithEvents _dataReductionFactorTextBoxEx As TextBoxEx
    Friend WithEvents Label24 As System.Windows.Forms.Label
#End Region

    ''' <summary>
    ''' A P/Invoke declaration of the GDI BitBlt export, named explicitly through EntryPoint. It
    ''' copies an nWidth by nHeight block of pixels from hdcSource at (xSrc, ySrc) to hdcDest at
    ''' (xDest, yDest), combining pixels according to dwRop. The body is empty because the runtime
    ''' marshaller supplies the call. Device-context handles are passed as IntPtr; one obtained from
    ''' Graphics.GetHdc must be returned with ReleaseHdc before the Graphics object is used again.
    ''' </summary>
    <DllImport("gdi32.dll", EntryPoint:="BitBlt")>
    Public Shared Function BitBlt(ByVal hdcDest As IntPtr, ByVal xDest As Integer, ByVal yDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSource As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer
    End Function

End Class
