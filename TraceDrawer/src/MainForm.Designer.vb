Imports InteractionMapExport.TraceStorage

Partial Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI

#Region "GUI objects"

    Friend WithEvents _intervalListView As ListViewEx
    Friend WithEvents _addRunButton As System.Windows.Forms.Button
    Friend WithEvents _legendPositionMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _legendTopMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _legendRightMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _legendLeftMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _legendBottomMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _curveIntervalsMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _intervalMarkerMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _intervalNameMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _intervalNoneMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _offsetPanel As CollapsiblePanel

    Private WithEvents _offsetYzeroTextbox As TextBoxEx
    Private WithEvents _offsetApplyButton As System.Windows.Forms.Button
    Friend WithEvents _offsetIntervalCombo As System.Windows.Forms.ComboBox
    Friend WithEvents _licenseKeyMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _leftPanelSplitter As GartelorSplitter
    Friend WithEvents _descriptionPanel As System.Windows.Forms.GroupBox
    Friend WithEvents _descriptionTextBox As TextBoxEx
    Friend WithEvents _moveCurvesDeltaYTextbox As TextBoxEx
    Friend WithEvents _moveCurvesDeltaXTextbox As TextBoxEx
    Private WithEvents _offsetCurveIntervalLabel As System.Windows.Forms.Label
    Private WithEvents _offsetYZeroLabel As System.Windows.Forms.Label
    Private WithEvents _offsetYzeroCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _curveMovePanel As CollapsiblePanel
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents _curveExtentEndTextbox As TextBoxEx
    Friend WithEvents _curveExtentStartTextbox As TextBoxEx
    Friend WithEvents _selectAllCurvesButton As System.Windows.Forms.Button
    Friend WithEvents _deselectAllCurvesButton As System.Windows.Forms.Button
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents _mainToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents _minHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _maxHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _eventsMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _eventNoneMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _eventMarkerMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _eventNameMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _curveConcatPanel As CollapsiblePanel
    Friend WithEvents _curveConcatApplyButton As System.Windows.Forms.Button
    Friend WithEvents _curveConcatKeepOriginalCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _moveUpButton As System.Windows.Forms.Button
    Friend WithEvents _moveDownButton As System.Windows.Forms.Button
    Friend WithEvents _buttonImageList As System.Windows.Forms.ImageList
    Friend WithEvents _leftBottomPanel As System.Windows.Forms.Panel
    Friend WithEvents _runCollapsiblePanel As CollapsiblePanel
    Friend WithEvents _runRVSplitter As GartelorSplitter
    Friend WithEvents _overlayCollapsiblePanel As CollapsiblePanel
    Friend WithEvents _evaluationRVSplitter As GartelorSplitter
    Friend WithEvents _evaluationCollapsiblePanel As CollapsiblePanel
    Friend WithEvents _evaluationFlowPanel As FlowLayoutPanel
    Friend WithEvents _addEvaluationMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _addEvaluationSeparatorMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _noCurveIntervalLabel As System.Windows.Forms.Label
    Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
    Friend WithEvents _showSelectedMenuItem As System.Windows.Forms.MenuItem
#End Region

End Class
