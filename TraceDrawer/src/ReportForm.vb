Imports System.Drawing.Printing
Imports Stampa
Imports System.IO
Imports System.Xml

Public Class ReportForm

#Region "Declarations "
    ''' <summary>
    ''' GetPreviewPicture forces every layout thumbnail to this width and height, so source images
    ''' of any size line up evenly in the flow panel.
    ''' </summary>
    Private Const _PREVIEW_WIDTH As Integer = 140
    Private Const _PREVIEW_HEIGHT As Integer = 198

    ''' <summary>
    ''' Keys into Global._sessionState. Initalize reads the checkbox keys to restore earlier choices
    ''' and UpdateSessionStates writes them back when the dialog closes, so a choice carries over to
    ''' the next report. The printer key is written whenever a print dialog is confirmed and read
    ''' before the next one opens.
    ''' </summary>
    Private Const _SESSION_STATE_SELECTED_PRINTER As String = "SelectedPrinter"
    Private Const _SESSION_STATE_CHART As String = "PrintChart"
    Private Const _SESSION_STATE_PORTRAIT As String = "PrintChartPortRait"
    Private Const _SESSION_STATE_DESCRIPTION As String = "PrintDescription"
    Private Const _SESSION_STATE_PROPERTIES As String = "PrintProperties"
    Private Const _SESSION_STATE_CURVES As String = "PrintCurves"
    Private Const _SESSION_STATE_CURVEINTERVALS As String = "PrintCurveIntervals"
    Private Const _SESSION_STATE_EVALUATION_RESULTS As String = "PrintEvaluationResults"

    ''' <summary>
    ''' Thumbnail file names handed to GetBitmap for a plain run. UpdateReportView picks one name
    ''' for each combination of graph orientation, description and table, so every combination it
    ''' can reach needs a matching image.
    ''' </summary>
    Private Const _PREVIEW_PIC_RUN_CHART_LANDSCAPE As String = "run chart landscape.png"
    Private Const _PREVIEW_PIC_RUN_DESC_PROP As String = "run desc prop landscape.png"
    Private Const _PREVIEW_PIC_RUN_DESC As String = "run desc landscape.png"
    Private Const _PREVIEW_PIC_RUN_PROP As String = "run prop landscape.png"
    Private Const _PREVIEW_PIC_RUN_CHART As String = "run chart portrait.png"
    Private Const _PREVIEW_PIC_RUN_CHART_DESC_PROP As String = "run chart desc prop portrait.png"
    Private Const _PREVIEW_PIC_RUN_CHART_DESC As String = "run chart desc portrait.png"
    Private Const _PREVIEW_PIC_RUN_CHART_PROP As String = "run chart prop portrait.png"
    Private Const _PREVIEW_PIC_RUN_CURVES As String = "run curves.png"
    Private Const _PREVIEW_PIC_RUN_INTERVALS As String = "run curve intervals.png"

    ''' <summary>
    ''' Thumbnails for the overlay type. The landscape description and table images are also reused
    ''' for evaluations and summaries when results are unchecked, and the curve and interval images
    ''' serve every type.
    ''' </summary>
    Private Const _PREVIEW_PIC_OVERVIEW_CHART_LANDSCAPE As String = "overview chart landscape.png"
    Private Const _PREVIEW_PIC_OVERVIEW_DESC_RUN_LANDSCAPE As String = "overview desc run landscape.png"
    Private Const _PREVIEW_PIC_OVERVIEW_DESC_LANDSCAPE As String = "overview desc landscape.png"
    Private Const _PREVIEW_PIC_OVERVIEW_RUN_LANDSCAPE As String = "overview run landscape.png"
    Private Const _PREVIEW_PIC_OVERVIEW_CHART As String = "overview chart portrait.png"
    Private Const _PREVIEW_PIC_OVERVIEW_CHART_DESC_RUN As String = "overview chart desc run portrait.png"
    Private Const _PREVIEW_PIC_OVERVIEW_CHART_DESC As String = "overview chart desc portrait.png"
    Private Const _PREVIEW_PIC_OVERVIEW_CHART_RUN As String = "overview chart run portrait.png"
    Private Const _PREVIEW_PIC_OVERVIEW_CURVES As String = "overview curves.png"
    Private Const _PREVIEW_PIC_OVERVIEW_INTERVALS As String = "overview curve intervals.png"

    ''' <summary>
    ''' Thumbnails for evaluations and summaries, with and without results. With a graph only
    ''' portrait images exist; landscape graph pages use the single chart image, followed by one of
    ''' the landscape images for the remaining parts.
    ''' </summary>
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_CHART_DESC_EVAL_RUN As String = "evaluation chart desc eval run portrait.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_CHART_DESC_RUN As String = "evaluation chart desc run portrait.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_CHART_DESC_EVAL As String = "evaluation chart desc eval portrait.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_CHART_DESC As String = "evaluation chart desc portrait.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_CHART_EVAL_RUN As String = "evaluation chart eval run portrait.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_CHART_RUN As String = "evaluation chart run portrait.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_CHART_EVAL As String = "evaluation chart eval portrait.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_CHART As String = "evaluation chart portrait.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_CHART_LANDSCAPE As String = "evaluation chart landscape.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_DESC_EVAL_RUN_LANDSCAPE As String = "evaluation desc eval run landscape.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_DESC_EVAL_LANDSCAPE As String = "evaluation desc eval landscape.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_EVAL_RUN_LANDSCAPE As String = "evaluation eval run landscape.png"
    Private Const _PREVIEW_PIC_IEVALUATIONTOOL_EVAL_LANDSCAPE As String = "evaluation eval landscape.png"

    ''' <summary>
    ''' Layout template path, relative to Application.StartupPath. CreateReport loads it fresh on
    ''' every build, so the sections and items deleted for one report never carry into the next.
    ''' </summary>
    Private Const _TEMPLATE_ALL_DATA As String = "ApplicationData\ReportData.xml"

    ''' <summary>
    ''' Parameter names placed in the Hashtable that CreateReport passes to SetParameters; the
    ''' report fills matching parameters from these values.
    ''' </summary>
    Private Const _PRINT_FILENAME_PARAMETER As String = "fileName"
    Private Const _PRINT_DATE_PARAMETER As String = "printDate"

    ''' <summary>
    ''' Template section names. Which survive depends on the orientation: portrait keeps
    ''' chartSection, landscape keeps fullChartSection and descriptionSection, and with no graph
    ''' only descriptionSection can remain; the curve and interval sections are dropped when their
    ''' tables are not printed.
    ''' </summary>
    Private Const _SECTION_FULL_CHART As String = "fullChartSection"
    Private Const _SECTION_DESCRIPTION As String = "descriptionSection"
    Private Const _SECTION_DESCRIPTION_RESULT As String = "descriptionResultSection"
    Private Const _SECTION_CHART As String = "chartSection"
    Private Const _SECTION_CHART_RESULT As String = "chartResultSection"
    Private Const _SECTION_CHART_LANDSCAPE As String = "chartLandscapeSection"
    Private Const _SECTION_CURVES As String = "curveSection"
    Private Const _SECTION_CURVE_INTERVALS As String = "curveIntervalSection"

    ''' <summary>
    ''' Element types and item names passed to PrintTools to locate items within a section.
    ''' _TYPE_TABLE is also the element name used in the XPath queries of ModifyToRunsTable and
    ''' ModifyCurvesTable.
    ''' </summary>
    Private Const _TYPE_PICTURE As String = "pictureBox"
    Private Const _TYPE_TEXT As String = "textField"
    Private Const _TYPE_TABLE As String = "table"
    Private Const _TYPE_COLUMN As String = "column"
    Private Const _NAME_CHART As String = "chart"
    Private Const _NAME_DESCRIPTION As String = "description"
    Private Const _NAME_RUN_TABLE As String = "runs"
    Private Const _NAME_PROPERTY_TABLE As String = "properties"
    Private Const _NAME_CURVE_TABLE As String = "curves"
    Private Const _NAME_INTERVAL_TABLE As String = "curveIntervals"
    Private Const _NAME_FONT As String = "font"
    Private Const _NAME_HEADER As String = "header"
    Private Const _NAME_DATA_ROWS As String = "dataRows"
    Private Const _NAME_LOGO As String = "logo"
    Private Const _NAME_SYSTEM As String = "system"
    Private Const _NAME_SORTEXPRESSION As String = "sortExpression"
    Private Const _NAME_RESULT As String = "result"
    Private Const _NAME_CONTENT As String = "content"
    Private Const _NAME_RESULT_IMAGE As String = "resultImage"
    Private Const _NAME_EVALUATION_TYPE As String = "evaluationType"
    Private Const _NAME_SUMMARY As String = "summary"
    ''' <summary>
    ''' The variable form is the text of the textbox that AddResultsImageAndTable creates. The bare
    ''' name serves both as that textbox's item name and as the parameter it reads, which
    ''' CreateReport fills under the same name with "Evaluation type: " plus the type.
    ''' </summary>
    Private Const _EVALUATION_TYPE_TEXTBOX_TEXT_VARIABLE As String = "$P{evaluationType}"
    Private Const _EVALUATION_TYPE_TEXTBOX_TEXT_VARIABLE_NAME As String = "evaluationType"

    ''' <summary>
    ''' Column keys used as DataTable column names and passed to ModifyColumnWidth to address the
    ''' template's columns. The *_DISPLAY strings are only measured, to size headers in
    ''' CreateCurveIntervalsTableWithConc.
    ''' </summary>
    Private Const _COLUMN_RUN As String = "run"
    Private Const _COLUMN_SOURCE As String = "source"
    Private Const _COLUMN_CURVE_INTERVALS As String = "curveIntervals"
    Private Const _COLUMN_COLOR As String = "color"
    Private Const _COLUMN_NAME As String = "name"
    Private Const _COLUMN_CURVE As String = "curve"
    Private Const _COLUMN_CONC As String = "conc"
    Private Const _COLUMN_CONC_DISLAY As String = "Conc.(M)"
    Private Const _COLUMN_START_TIME As String = "startTime"
    Private Const _COLUMN_WIDTH As String = "width"
    Private Const _COLUMN_MEAN As String = "mean"
    Private Const _COLUMN_MEAN_DISPLAY As String = "Average"
    Private Const _COLUMN_MIN As String = "min"
    Private Const _COLUMN_MAX As String = "max"
    Private Const _COLUMN_SD As String = "sd"
    Private Const _COLUMN_SLOPE As String = "slope"
    Private Const _COLUMN_RELATIVE_TO As String = "relativeTo"
    Private Const _COLUMN_RELATIVE_MEAN As String = "relativeMean"
    Private Const _COLUMN_RELATIVE_MEAN_DISPLAY As String = "Rel. mean"
    Private Const _COLUMN_LIGAND As String = "ligand"
    Private Const _COLUMN_LIGAND_CONC As String = "ligandConc"
    Private Const _COLUMN_TARGET As String = "target"
    Private Const _COLUMN_DESCRIPTION As String = "description"
    Private Const _COLUMN_CATEGORY As String = "category"
    Private Const _COLUMN_PROPERTY As String = "property"
    Private Const _COLUMN_VALUE As String = "value"
    ''' <summary>
    ''' Header captions; ModifyToRunsTable uses the Run and Source captions when it rebuilds the
    ''' column list from scratch.
    ''' </summary>
    Private Const _COLUMN_RUN_CAPTION As String = "Run"
    Private Const _COLUMN_SOURCE_CAPTION As String = "Source"
    Private Const _COLUMN_CURVE_INTERVALS_CAPTION As String = "Curve intervals"
    Private Const _COLUMN_NAME_CAPTION As String = "Name"
    Private Const _COLUMN_CURVE_CAPTION As String = "Curve"
    Private Const _COLUMN_START_TIME_CAPTION As String = "Start time"
    Private Const _COLUMN_WIDTH_CAPTION As String = "Width"
    Private Const _COLUMN_MEAN_CAPTION As String = "Average"
    Private Const _COLUMN_MIN_CAPTION As String = "Min"
    Private Const _COLUMN_MAX_CAPTION As String = "Max"
    Private Const _COLUMN_SD_CAPTION As String = "SD"
    Private Const _COLUMN_SLOPE_CAPTION As String = "Slope"
    Private Const _COLUMN_RELATIVE_TO_CAPTION As String = "Relative to"
    Private Const _COLUMN_RELATIVE_MEAN_CAPTION As String = "Rel. average"
    Private Const _COLUMN_LIGAND_CAPTION As String = "Ligand"
    Private Const _COLUMN_LIGAND_CONC_CAPTION As String = "Conc."
    Private Const _COLUMN_TARGET_CAPTION As String = "Target"
    Private Const _COLUMN_DESCRIPTION_CAPTION As String = "Description"
    Private Const _COLUMN_CATEGORY_CAPTION As String = "Category"
    Private Const _COLUMN_PROPERTY_CAPTION As String = "Property"
    Private Const _COLUMN_VALUE_CAPTION As String = "Value"
    ''' <summary>
    ''' Alignment values handed to PrintTools.CreateColumnNode for the columns this form creates
    ''' itself.
    ''' </summary>
    Private Const _COLUMN_ALIGN_LEFT As String = "Left"
    Private Const _COLUMN_ALIGN_RIGHT As String = "Right"
    Private Const _COLUMN_WIDTH_RUN As Integer = 319
    Private Const _COLUMN_WIDTH_SOURCE As Integer = 319

    Private Const _PAGE_TOP As Integer = 100 'Margin top of each page
    Private Const _PAGE_LEFT As Integer = 50 'Margin left (total margin = 50 * 2)
    Private Const _PAGE_HEIGHT As Integer = 1089
    ''' <summary>
    ''' Printable width that every Modify* method squeezes its table columns into. It is also the
    ''' width of the portrait chart image, the short side of the landscape chart before rotation,
    ''' and the width of the evaluation type textbox.
    ''' </summary>
    Private Const _PAGE_WIDTH As Integer = 727

    Private Const _PAGE_PADDING As Integer = 3

    ''' <summary>
    ''' WithEvents lets _report_BeginPrint cancel print jobs. CreateReport replaces the document on
    ''' every build, while CopyToClipboard only borrows its PrinterSettings to get measurement
    ''' graphics.
    ''' </summary>
    Private WithEvents _report As ReportDocument = New ReportDocument
    ''' <summary>
    ''' Text is measured against the printer's measurement graphics so column widths match the
    ''' printed output rather than the screen. Each Create*Table method switches _reportFont to bold
    ''' for headers and back to regular for cells.
    ''' </summary>
    Private _reportGraphics As Graphics
    Private _reportFont As Font
    ''' <summary>
    ''' Off-screen copy of the caller's chart. Both printing and copying render from this copy, so
    ''' the on-screen chart and its cursor marks are never touched.
    ''' </summary>
    Private _printChartControl As ZedGraph.ZedGraphControl
    Private _printChart As ZedGraph.GraphPane

    ''' <summary>
    ''' Chosen once in Initalize; it decides which thumbnails are shown, which table the properties
    ''' checkbox produces, and whether evaluation results are offered at all.
    ''' </summary>
    Private _printDataType As RunCollection.DataType
    Private _run As Run
    ''' <summary>
    ''' _overlay is set for overlays, evaluations and summaries, and _evaluation only for
    ''' evaluations and summaries. Both stay Nothing for a plain run, so any code that reads them
    ''' checks _printDataType first.
    ''' </summary>
    Private _overlay As Overlay
    Private _evaluation As IEvaluationTool
    ''' <summary>
    ''' Filled by CreateReport for the file name and print date header parameters.
    ''' </summary>
    Private _printDate As String
    Private _filename As String
    ''' <summary>
    ''' Scratch RichTextBox that collects the clipboard document; CopyToClipboard creates a new one
    ''' on each copy.
    ''' </summary>
    Private _rtfDoc As RichTextBox
    ''' <summary>
    ''' Stays True while Initalize sets checkbox states, which raise CheckedChanged.
    ''' UpdateReportView returns at once while it is set, so the thumbnails are built only once, at
    ''' the end of Initalize.
    ''' </summary>
    Private _isInitiating As Boolean = True

    ''' <summary>
    ''' Created by CreateReport and CopyToClipboard; the Create*Table methods write their progress
    ''' to it and assume it already exists.
    ''' </summary>
    Private _progressForm As ProgressForm

    ''' <summary>
    ''' Assigned only while a preview dialog is open. Assigning a WithEvents field hooks its
    ''' handlers and setting it to Nothing unhooks them, so the preview toolbar's events reach this
    ''' form only during a preview.
    ''' </summary>
    Private WithEvents _previewToolbar As ToolStrip
    Private WithEvents _previewPrintButton As ToolStripButton

    ''' <summary>
    ''' Toggles cancel printing property (cancel print once).
    ''' </summary>
    Private _cancelPrint As Boolean
    ''' <summary>
    ''' The most recent preview dialog, also used as the owner of the print dialogs.
    ''' </summary>
    Private _printPreviewDialog As PrintPreviewDialog
#End Region

#Region "Initiate Form "
    ''' <summary>
    ''' InitializeComponent has to run first because Initalize sets properties on the designer's
    ''' controls.
    ''' </summary>
    Public Sub New(ByVal run As Run, ByVal chart As ZedGraph.ZedGraphControl)
        MyBase.New()

        InitializeComponent()

        ' Initalize also builds the first set of thumbnails, so the form opens with its layout
        ' already shown.
        Initalize(run, chart)
    End Sub

    ''' <summary>
    ''' Overload ShowDialog to save session states and activate parent form when this closed.
    ''' </summary>
    ''' <param name="parent"></param>
    ''' <remarks></remarks>
    Public Overloads Sub ShowDialog(ByVal parent As Form)
        ' The base ShowDialog blocks until the dialog closes, so the checkbox choices are saved
        ' however it was closed, including after a print that ended it with OK.
        MyBase.ShowDialog(parent)
        UpdateSessionStates()
        ' Returns focus to the parent after the modal dialog closes.
        parent.Activate()
    End Sub

    ''' <summary>
    ''' Initialize report content data.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Initalize(ByVal run As Run, ByVal chart As ZedGraph.ZedGraphControl)
        Dim printLine As ZedGraph.LineItem
        Dim newLineObj As ZedGraph.LineObj
        Dim newTextObj As ZedGraph.TextObj
        Dim tagString As String
        Dim copyItem As ZedGraph.LineItem
        Dim removeItems As New ArrayList
        Dim haveData As Boolean

        ' The type tests below are ordered from most to least specific.
        _run = run

        ' SummaryTool is tested before IEvaluationTool because a summary is also cast to
        ' IEvaluationTool; with the tests swapped, a summary would be handled as a plain
        ' evaluation. Both evaluation kinds are cast to Overlay as well, so they must implement it
        ' or the cast throws.
        If TypeOf _run Is SummaryTool Then
            _printDataType = RunCollection.DataType.Summary
            _evaluation = CType(run, IEvaluationTool)
            _overlay = CType(run, Overlay)
        ElseIf TypeOf _run Is IEvaluationTool Then
            _printDataType = RunCollection.DataType.Evaluation
            _evaluation = CType(run, IEvaluationTool)
            _overlay = CType(run, Overlay)
        ElseIf TypeOf _run Is Overlay Then
            _printDataType = RunCollection.DataType.Overlay
            _overlay = CType(run, Overlay)
        Else
            _printDataType = RunCollection.DataType.Run
        End If

        ' The window title names the item being reported.
        Me.Text = "Report view: " + _run.DisplayName

        'Create new zed graph form
        _printChartControl = New ZedGraph.ZedGraphControl()
        ' The off-screen control takes the size of the on-screen chart control.
        _printChartControl.Width = chart.Width
        _printChartControl.Height = chart.Height

        ' The copy constructor followed by Clone gives a pane that is independent of the on-screen
        ' one. Its curve list is cleared and refilled below with a clone of each curve.
        _printChart = New ZedGraph.GraphPane(chart.GraphPane).Clone()
        _printChartControl.GraphPane = _printChart
        _printChart.CurveList.Clear()

        'Add copy curve to new chart
        For Each printLine In chart.GraphPane.CurveList
            ' Line visibility, width and style are set again on each cloned curve from the
            ' original, so the printed curves look the same as they do on screen.
            copyItem = printLine.Clone()
            copyItem.Line.[IsVisible] = printLine.Line.[IsVisible]
            copyItem.Line.Width = printLine.Line.Width
            copyItem.Line.Style = printLine.Line.Style
            _printChart.CurveList.Add(copyItem)
        Next

        'Collect cursor coordination objects of new chart
        For Each copyObj As Object In CType(_printChart, ZedGraph.PaneBase).GraphObjList
            ' ArrowObj is tested first because in ZedGraph it derives from LineObj; without this
            ' branch arrows would fall into the LineObj test. Only line and text objects tagged as
            ' cursor or coordinate marks are collected for removal.
            If TypeOf copyObj Is ZedGraph.ArrowObj Then
                'Do nothing
            ElseIf TypeOf copyObj Is ZedGraph.LineObj Then
                newLineObj = CType(copyObj, ZedGraph.LineObj)
                ' A line is removed only when its tag text equals "Cursor".
                If CStr(newLineObj.Tag).Equals("Cursor") Then
                    removeItems.Add(newLineObj)
                End If
            ElseIf TypeOf copyObj Is ZedGraph.TextObj Then
                newTextObj = CType(copyObj, ZedGraph.TextObj)
                ' A missing or non-string tag counts as no tag, so only text tagged "Coord" or
                ' "Cursor" is removed and any other text stays on the printed chart.
                If Not newTextObj.Tag Is Nothing AndAlso TypeOf (newTextObj.Tag) Is String Then
                    tagString = CType(newTextObj.Tag, String)
                Else
                    tagString = Nothing
                End If
                If Not tagString Is Nothing AndAlso _
                 (tagString.Equals("Coord") OrElse tagString.Equals("Cursor")) Then
                    removeItems.Add(newTextObj)
                End If
            End If
        Next

        'Remove cursor coordination objects
        For Each removeItem As ZedGraph.GraphObj In removeItems
            ' Removal runs as a separate pass because removing from GraphObjList while the loop
            ' above is enumerating it would break that enumeration.
            CType(_printChart, ZedGraph.PaneBase).GraphObjList.Remove(removeItem)
        Next

        ' The off-screen control redraws with the cleaned pane.
        _printChartControl.Refresh()

        'Set checkbox values
        _chartCheckBox.Checked = Global._sessionState.GetState(Me._SESSION_STATE_CHART, True)
        ' Setting these states raises CheckedChanged, which has no effect yet because
        ' _isInitiating is still True. Both the graph and portrait options default to True when no
        ' state has been stored.
        If Global._sessionState.GetState(Me._SESSION_STATE_PORTRAIT, True) Then
            _portraitChartRadioButton.Checked = True
        Else
            _landscapeChartRadioButton.Checked = True
        End If

        ' Each type relabels the properties checkbox for what it will print: a runs table for
        ' overlays, evaluations and summaries, and a property table for a single run. A box is
        ' enabled only when its data exists and checked only when the data exists and the stored
        ' choice allows it; an overlay with zero source runs, for example, gets a disabled,
        ' unchecked box whatever was saved.
        Select Case _printDataType
            Case RunCollection.DataType.Summary
                ' This reveals the results checkbox and shifts the boxes below it, before their
                ' states are set.
                UpdateGUIForEvaluation()
                _propertiesCheck.Text = "Evaluation t&able"
                haveData = _overlay.SourceRuns.Count > 0
                _propertiesCheck.Enabled = haveData
                _propertiesCheck.Checked = haveData And Global._sessionState.GetState(Me._SESSION_STATE_PROPERTIES, True)
                ' The results box follows HasResults; without results it is disabled and
                ' unchecked.
                haveData = _evaluation.HasResults
                _evaluationResultCheck.Enabled = haveData
                _evaluationResultCheck.Checked = haveData And Global._sessionState.GetState(Me._SESSION_STATE_EVALUATION_RESULTS, True)

            ' Evaluations are set up the same way as summaries; only the label of the table option
            ' differs.
            Case RunCollection.DataType.Evaluation
                UpdateGUIForEvaluation()
                _propertiesCheck.Text = "Overlay t&able"
                haveData = _overlay.SourceRuns.Count > 0
                _propertiesCheck.Enabled = haveData
                _propertiesCheck.Checked = haveData And Global._sessionState.GetState(Me._SESSION_STATE_PROPERTIES, True)
                haveData = _evaluation.HasResults
                _evaluationResultCheck.Enabled = haveData
                _evaluationResultCheck.Checked = haveData And Global._sessionState.GetState(Me._SESSION_STATE_EVALUATION_RESULTS, True)

            ' Overlays offer no results option, so the hidden results box keeps its designer
            ' state.
            Case RunCollection.DataType.Overlay
                _propertiesCheck.Text = "Run t&able"
                haveData = _overlay.SourceRuns.Count > 0
                _propertiesCheck.Enabled = haveData
                _propertiesCheck.Checked = haveData And Global._sessionState.GetState(Me._SESSION_STATE_PROPERTIES, True)

            Case RunCollection.DataType.Run
                ' A plain run's table option depends on whether its property collection holds
                ' anything.
                haveData = _run.GetPropertyCollection(True).Count > 0
                _propertiesCheck.Enabled = haveData
                _propertiesCheck.Checked = haveData And Global._sessionState.GetState(Me._SESSION_STATE_PROPERTIES, True)

        End Select

        ' The description, curve and interval options apply to every type. Unlike the others, the
        ' curve and interval tables default to unchecked when no state has been stored.
        haveData = _run.Description.Length > 0
        _descriptionCheck.Enabled = haveData
        _descriptionCheck.Checked = haveData And Global._sessionState.GetState(Me._SESSION_STATE_DESCRIPTION, True)
        haveData = _run.Curves.Count > 0
        _curveTableCheck.Enabled = haveData
        _curveTableCheck.Checked = haveData And Global._sessionState.GetState(Me._SESSION_STATE_CURVES, False)
        haveData = _run.GetCurveIntervals.Count > 0
        _intervalTableCheck.Enabled = haveData
        _intervalTableCheck.Checked = haveData And Global._sessionState.GetState(Me._SESSION_STATE_CURVEINTERVALS, False)

        ' Clearing the flag before the explicit call lets this single call build the thumbnails
        ' from the final checkbox states.
        _isInitiating = False

        UpdateReportView()
    End Sub

    ''' <summary>
    ''' Add GUI of evaluation results
    ''' </summary>
    Private Sub UpdateGUIForEvaluation()
        ' Moves the results box from its hidden designer position to just under Description and
        ' pushes the three boxes below it down by its height. With the designer values
        ' (description at top 97, height 24) results lands at 121, properties moves from 121 to
        ' 145, curves from 145 to 169 and intervals from 169 to 193. A second call would shift the
        ' boxes down again, so it runs once per form.
        _evaluationResultCheck.Visible = True
        _evaluationResultCheck.Top = _descriptionCheck.Top + _descriptionCheck.Height
        _propertiesCheck.Top += _evaluationResultCheck.Height
        _curveTableCheck.Top += _evaluationResultCheck.Height
        _intervalTableCheck.Top += _evaluationResultCheck.Height
    End Sub

    ''' <summary>
    ''' Update session states to save status
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateSessionStates()
        ' Walks the form's controls and stores the state of each option. A box is stored only
        ' while it is enabled: a disabled box was forced unchecked because its data was missing,
        ' and storing that would overwrite the user's choice for the next report. The orientation
        ' is stored under the graph box's enabled state, and Save persists everything at the end.
        Dim control As Control
        For Each control In Me.Controls
            Select Case control.Name
                Case _portraitChartRadioButton.Name
                    If _chartCheckBox.Enabled Then
                        Global._sessionState.AddState(Me._SESSION_STATE_PORTRAIT, _portraitChartRadioButton.Checked)
                    End If
                Case _descriptionCheck.Name
                    If _descriptionCheck.Enabled Then
                        Global._sessionState.AddState(Me._SESSION_STATE_DESCRIPTION, _descriptionCheck.Checked)
                    End If
                Case _propertiesCheck.Name
                    If _propertiesCheck.Enabled Then
                        Global._sessionState.AddState(Me._SESSION_STATE_PROPERTIES, _propertiesCheck.Checked)
                    End If
                Case _curveTableCheck.Name
                    If _curveTableCheck.Enabled Then
                        Global._sessionState.AddState(Me._SESSION_STATE_CURVES, _curveTableCheck.Checked)
                    End If
                Case _intervalTableCheck.Name
                    If _intervalTableCheck.Enabled Then
                        Global._sessionState.AddState(Me._SESSION_STATE_CURVEINTERVALS, _intervalTableCheck.Checked)
                    End If
                Case _chartCheckBox.Name
                    If _chartCheckBox.Enabled Then
                        Global._sessionState.AddState(Me._SESSION_STATE_CHART, _chartCheckBox.Checked)
                    End If
                Case _evaluationResultCheck.Name
                    If _evaluationResultCheck.Enabled Then
                        Global._sessionState.AddState(Me._SESSION_STATE_EVALUATION_RESULTS, _evaluationResultCheck.Checked)
                    End If
            End Select
        Next

        Global._sessionState.Save()
    End Sub
#End Region

#Region "Create And Update Report View "
    ''' <summary>
    ''' Update report view in preview panel.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateReportView()
        ' Rebuilds the layout thumbnails from the current checkbox states and enables the copy,
        ' preview and print buttons only when at least one part is selected. noItem starts True
        ' and is cleared by any selection that adds a page.
        Dim _picture As PictureBox = Nothing
        Dim noItem As Boolean = True

        ' Skipped while Initalize is still assigning checkbox states.
        If _isInitiating Then
            Exit Sub
        End If

        'Clear view
        _previewFlowLayoutPanel.SuspendLayout()
        _previewFlowLayoutPanel.Controls.Clear()

        ' With a graph, noItem is cleared at once because the graph alone is a printable report.
        If _chartCheckBox.Checked Then
            noItem = False
            ' Add chart preview with other selected content
            If _portraitChartRadioButton.Checked Then
                If _descriptionCheck.Checked AndAlso _propertiesCheck.Checked Then
                    Select Case _printDataType
                        Case RunCollection.DataType.Evaluation, RunCollection.DataType.Summary
                            If _evaluationResultCheck.Checked Then
                                _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_CHART_DESC_EVAL_RUN)
                            Else
                                _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_CHART_DESC_RUN)
                            End If
                        Case RunCollection.DataType.Overlay
                            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_CHART_DESC_RUN)
                        Case RunCollection.DataType.Run
                            _picture = GetPreviewPicture(_PREVIEW_PIC_RUN_CHART_DESC_PROP)
                    End Select
                ElseIf _descriptionCheck.Checked Then
                    Select Case _printDataType
                        Case RunCollection.DataType.Evaluation, RunCollection.DataType.Summary
                            If _evaluationResultCheck.Checked Then
                                _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_CHART_DESC_EVAL)
                            Else
                                _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_CHART_DESC)
                            End If
                        Case RunCollection.DataType.Overlay
                            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_CHART_DESC)
                        Case RunCollection.DataType.Run
                            _picture = GetPreviewPicture(_PREVIEW_PIC_RUN_CHART_DESC)
                    End Select
                ElseIf _propertiesCheck.Checked Then
                    Select Case _printDataType
                        Case RunCollection.DataType.Evaluation, RunCollection.DataType.Summary
                            If _evaluationResultCheck.Checked Then
                                _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_CHART_EVAL_RUN)
                            Else
                                _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_CHART_RUN)
                            End If
                        Case RunCollection.DataType.Overlay
                            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_CHART_RUN)
                        Case RunCollection.DataType.Run
                            _picture = GetPreviewPicture(_PREVIEW_PIC_RUN_CHART_PROP)
                    End Select
                Else
                    Select Case _printDataType
                        Case RunCollection.DataType.Evaluation, RunCollection.DataType.Summary
                            If _evaluationResultCheck.Checked Then
                                _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_CHART_EVAL)
                            Else
                                _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_CHART)
                            End If
                        Case RunCollection.DataType.Overlay
                            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_CHART)
                        Case RunCollection.DataType.Run
                            _picture = GetPreviewPicture(_PREVIEW_PIC_RUN_CHART)
                    End Select
                End If
                ' Guards against a data type that none of the cases above covers.
                If Not _picture Is Nothing Then
                    _previewFlowLayoutPanel.Controls.Add(_picture)
                End If
            Else
                ' Add landscape chart preview
                Select Case _printDataType
                    Case RunCollection.DataType.Evaluation, RunCollection.DataType.Summary
                        _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_CHART_LANDSCAPE)
                    Case RunCollection.DataType.Overlay
                        _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_CHART_LANDSCAPE)
                    Case RunCollection.DataType.Run
                        _picture = GetPreviewPicture(_PREVIEW_PIC_RUN_CHART_LANDSCAPE)
                End Select
                ' Every data type sets the landscape chart picture above, so it is added without a
                ' check.
                _previewFlowLayoutPanel.Controls.Add(_picture)

                'Add description and property previews below 
                If _descriptionCheck.Checked AndAlso _propertiesCheck.Checked Then
                    Select Case _printDataType
                        Case RunCollection.DataType.Evaluation, RunCollection.DataType.Summary
                            If _evaluationResultCheck.Checked Then
                                _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_DESC_EVAL_RUN_LANDSCAPE)
                            Else
                                _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_DESC_RUN_LANDSCAPE)
                            End If
                        Case RunCollection.DataType.Overlay
                            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_DESC_RUN_LANDSCAPE)
                        Case RunCollection.DataType.Run
                            _picture = GetPreviewPicture(_PREVIEW_PIC_RUN_DESC_PROP)
                    End Select
                ElseIf _descriptionCheck.Checked Then
                    Select Case _printDataType
                        Case RunCollection.DataType.Evaluation, RunCollection.DataType.Summary
                            If _evaluationResultCheck.Checked Then
                                _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_DESC_EVAL_LANDSCAPE)
                            Else
                                _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_DESC_LANDSCAPE)
                            End If
                        Case RunCollection.DataType.Overlay
                            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_DESC_LANDSCAPE)
                        Case RunCollection.DataType.Run
                            _picture = GetPreviewPicture(_PREVIEW_PIC_RUN_DESC)
                    End Select
                ElseIf _propertiesCheck.Checked Then
                    Select Case _printDataType
                        Case RunCollection.DataType.Evaluation, RunCollection.DataType.Summary
                            If _evaluationResultCheck.Checked Then
                                _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_EVAL_RUN_LANDSCAPE)
                            Else
                                _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_RUN_LANDSCAPE)
                            End If
                        Case RunCollection.DataType.Overlay
                            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_RUN_LANDSCAPE)
                        Case RunCollection.DataType.Run
                            _picture = GetPreviewPicture(_PREVIEW_PIC_RUN_PROP)
                    End Select
                ElseIf _printDataType = RunCollection.DataType.Evaluation OrElse _
             _printDataType = RunCollection.DataType.Summary Then
                    If _evaluationResultCheck.Checked Then
                        _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_EVAL_LANDSCAPE)
                    Else
                        _picture = Nothing
                    End If
                Else
                    _picture = Nothing
                End If
                If Not _picture Is Nothing Then
                    _previewFlowLayoutPanel.Controls.Add(_picture)
                End If
            End If
        Else
            'Not have chart, should have description and property at least
            If _descriptionCheck.Checked AndAlso _propertiesCheck.Checked Then
                ' Without a graph, noItem is cleared only by a part that actually adds a page, so
                ' unchecking everything disables the action buttons. The images used here are the
                ' same landscape ones that follow a landscape graph.
                noItem = False
                Select Case _printDataType
                    Case RunCollection.DataType.Evaluation, RunCollection.DataType.Summary
                        If _evaluationResultCheck.Checked Then
                            _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_DESC_EVAL_RUN_LANDSCAPE)
                        Else
                            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_DESC_RUN_LANDSCAPE)
                        End If
                    Case RunCollection.DataType.Overlay
                        _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_DESC_RUN_LANDSCAPE)
                    Case RunCollection.DataType.Run
                        _picture = GetPreviewPicture(_PREVIEW_PIC_RUN_DESC_PROP)
                End Select
            ElseIf _descriptionCheck.Checked Then
                ' Description alone, without a graph.
                noItem = False
                Select Case _printDataType
                    Case RunCollection.DataType.Evaluation, RunCollection.DataType.Summary
                        If _evaluationResultCheck.Checked Then
                            _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_DESC_EVAL_LANDSCAPE)
                        Else
                            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_DESC_LANDSCAPE)
                        End If
                    Case RunCollection.DataType.Overlay
                        _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_DESC_LANDSCAPE)
                    Case RunCollection.DataType.Run
                        _picture = GetPreviewPicture(_PREVIEW_PIC_RUN_DESC)

                End Select
            ElseIf _propertiesCheck.Checked Then
                ' Table alone, without a graph.
                noItem = False
                Select Case _printDataType
                    Case RunCollection.DataType.Evaluation, RunCollection.DataType.Summary
                        If _evaluationResultCheck.Checked Then
                            _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_EVAL_RUN_LANDSCAPE)
                        Else
                            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_RUN_LANDSCAPE)
                        End If
                    Case RunCollection.DataType.Overlay
                        _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_RUN_LANDSCAPE)
                    Case RunCollection.DataType.Run
                        _picture = GetPreviewPicture(_PREVIEW_PIC_RUN_PROP)
                End Select
            ElseIf _printDataType = RunCollection.DataType.Evaluation OrElse _
            _printDataType = RunCollection.DataType.Summary Then
                ' Results alone count as content only for evaluation types with the results box
                ' checked.
                If _evaluationResultCheck.Checked Then
                    noItem = False
                    _picture = GetPreviewPicture(_PREVIEW_PIC_IEVALUATIONTOOL_EVAL_LANDSCAPE)
                Else
                    _picture = Nothing
                End If
            Else
                _picture = Nothing
            End If

            If Not _picture Is Nothing Then
                _previewFlowLayoutPanel.Controls.Add(_picture)
            End If
        End If

        ' The curve and interval tables are appended as separate thumbnails after the main pages,
        ' whatever the orientation or data type.
        If _curveTableCheck.Checked Then
            noItem = False
            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_CURVES)
            _previewFlowLayoutPanel.Controls.Add(_picture)
        End If

        If _intervalTableCheck.Checked Then
            noItem = False
            _picture = GetPreviewPicture(_PREVIEW_PIC_OVERVIEW_INTERVALS)
            _previewFlowLayoutPanel.Controls.Add(_picture)
        End If

        ' The action buttons are enabled only while some part of the report is selected.
        If noItem Then
            _copyToClipboardButton.Enabled = False
            _printPreviewButton.Enabled = False
            _printButton.Enabled = False
        Else
            _copyToClipboardButton.Enabled = True
            _printPreviewButton.Enabled = True
            _printButton.Enabled = True
        End If

        ' The panel arranges the new thumbnails once, here.
        _previewFlowLayoutPanel.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Builds a thumbnail from the image that GetBitmap returns for the given name, stretched to
    ''' the fixed preview size on a white background. A new control is created on every call because
    ''' UpdateReportView clears the panel each time.
    ''' </summary>
    Private Function GetPreviewPicture(ByVal name As String) As PictureBox
        Dim _picture As New PictureBox

        _picture.SizeMode = PictureBoxSizeMode.StretchImage
        _picture.BackColor = Color.White
        _picture.Width = _PREVIEW_WIDTH
        _picture.Height = _PREVIEW_HEIGHT
        _picture.Image = GetBitmap(Me, name)

        Return _picture
    End Function

    Private Function GetPicturePanel(ByVal picture As String) As Panel
        Dim _picture As Image
        Dim _panel As New Panel

        _picture = Image.FromFile(picture)
        _panel.Height = _picture.Height
        _panel.Width = _picture.Width
        _panel.BackgroundImage = _picture

        Return _panel
    End Function
#End Region

#Region "Print/Preview Report "
    ''' <summary>
    ''' Builds _report from scratch for preview or print: it loads the template, removes sections
    ''' and items for unchecked parts, moves the property table below any results, and adds
    ''' pictures, tables and parameters, handing the edited XML to the report last. The progress
    ''' form is shown throughout and always hidden in the Finally block; any exception still reaches
    ''' the button handler that called this.
    ''' </summary>
    Private Sub CreateReport()

        Dim evalSectionImage As Bitmap
        Dim chartSectionImage As Bitmap
        Dim table As DataTable
        Dim reportXML As XmlDocument
        Dim resultSectionName As String
        Dim evaluationImageName As String
        Dim columnWidths() As Integer
        Dim parameters As New Hashtable

        ' columnWidths stays Nothing until a Create*Table call ReDims it. Each builder replaces
        ' it, so the widths passed to a Modify* call always belong to the table just built.
        columnWidths = Nothing
        evaluationImageName = ""

        Try
            ' The progress form is shown and painted at once, before the slow rendering starts.
            _progressForm = New ProgressForm("Creating report")
            _progressForm.Show()
            _progressForm.Refresh()

            'Initialize ReportDocument and measuring variables
            _report = New ReportDocument
            ' Measurement graphics come from default printer settings so text widths match the
            ' printer's output rather than the screen.
            _report.PrinterSettings = New PrinterSettings
            ' Mono's PrinterSettings.CreateMeasurementGraphics is not implemented; a bitmap's graphics measure the same text.
            _reportGraphics = Graphics.FromImage(New Bitmap(1, 1))
            ' Every Create*Table call derives its bold and regular fonts from this base font.
            _reportFont = New Font("Tahoma", 8)

            ' set document name
            _report.DocumentName = "TraceDrawer - " + Global._runCollection.FileName

            ' create date string
            _printDate = Now.ToShortDateString + " " + Now.ToShortTimeString

            'Create document header
            _filename = Global._runCollection.FileName
            ' The file name and print date are the header parameters that are always present.
            parameters.Add(_PRINT_FILENAME_PARAMETER, _filename)
            parameters.Add(_PRINT_DATE_PARAMETER, _printDate)

            'Load xml template
            reportXML = New XmlDocument
            ' With no XmlResolver set, loading the template resolves no external entities or DTDs.
            reportXML.XmlResolver = Nothing
            reportXML.Load(Path.Combine(Application.StartupPath, _TEMPLATE_ALL_DATA))
            ' Results and the evaluation type go into chartSection by default. Each branch below
            ' that removes chartSection switches to descriptionSection, so AddResultsImageAndTable
            ' always writes into a section that survives.
            resultSectionName = _SECTION_CHART
            ' add chart
            If _chartCheckBox.Checked Then
                _progressForm.ProgressOperation = "Creating graph..."
                ' Landscape and portrait differ in image size and in which sections are kept.
                If _landscapeChartRadioButton.Checked Then
                    'Not have description and landscape chart
                    chartSectionImage = _printChart.GetImage(982, _PAGE_WIDTH, 300.0!)
                    chartSectionImage.RotateFlip(RotateFlipType.Rotate270FlipNone)
                    _report.AddPicture(_NAME_CHART, chartSectionImage)
                    PrintTools.RemovePrintSection(_SECTION_CHART, reportXML)
                    resultSectionName = _SECTION_DESCRIPTION
                Else
                    ' Portrait renders a 727 by 440 image at 300 dpi and keeps only chartSection,
                    ' which holds the graph, description and table on the same page.
                    chartSectionImage = _printChart.GetImage(_PAGE_WIDTH, 440, 300.0!)
                    _report.AddPicture(_NAME_CHART, chartSectionImage)
                    PrintTools.RemovePrintSection(_SECTION_FULL_CHART, reportXML)
                    PrintTools.RemovePrintSection(_SECTION_DESCRIPTION, reportXML)
                End If
            Else
                ' Without a graph both chart sections go, and results move to descriptionSection.
                PrintTools.RemovePrintSection(_SECTION_CHART, reportXML)
                PrintTools.RemovePrintSection(_SECTION_FULL_CHART, reportXML)
                resultSectionName = _SECTION_DESCRIPTION
            End If

            'add description and add/remove results image
            If _descriptionCheck.Checked Then
                _progressForm.ProgressOperation = "Creating description..."
                parameters.Add(_NAME_DESCRIPTION, _run.Description)
            Else
                PrintTools.RemovePrintItem(_SECTION_CHART, _TYPE_TEXT, _NAME_DESCRIPTION, reportXML)
                PrintTools.RemovePrintItem(_SECTION_DESCRIPTION, _TYPE_TEXT, _NAME_DESCRIPTION, reportXML)
            End If

            'add result image and table
            If _evaluationResultCheck.Checked AndAlso _
             (_printDataType = RunCollection.DataType.Evaluation OrElse _
              _printDataType = RunCollection.DataType.Summary) Then
                _progressForm.ProgressOperation = "Creating Results..."

                ' The layout is adjusted first; the pictures, parameter and tables that fill it
                ' are added below.
                AddResultsImageAndTable(resultSectionName, reportXML)

                'add evaluation image
                If Not _evaluation.PrintImageXML Is Nothing Then
                    ' The picture is added only when PrintImageXML exists, which is the same test
                    ' AddResultsImageAndTable uses before inserting the picture item.
                    evalSectionImage = _evaluation.PrintImage(evaluationImageName)
                    _report.AddPicture(evaluationImageName, evalSectionImage)
                End If

                'add evaluation type text 
                If Not _evaluation.EvaluationType Is Nothing AndAlso _
                 _evaluation.EvaluationType.Length > 0 Then
                    ' Fills the parameter read by the evaluation type textbox that
                    ' AddResultsImageAndTable created.
                    parameters.Add(_NAME_EVALUATION_TYPE, _
                     "Evaluation type: " + _evaluation.EvaluationType)
                End If

                'add results table
                For Each table In _evaluation.PrintTablesValuesStampa
                    _report.AddData(table)
                Next
            End If

            'add property or run table to report
            If _propertiesCheck.Checked Then
                ' A fresh table for each build; the builders fill it through ByRef.
                table = New DataTable

                Select Case _printDataType
                    Case RunCollection.DataType.Summary
                        _progressForm.ProgressOperation = "Creating evaluation table..."
                        If CreateRunsTable(table, columnWidths) Then
                            ModifyToRunsTable(reportXML, columnWidths)
                            _report.AddData(table)
                        End If
                    Case RunCollection.DataType.Evaluation
                        _progressForm.ProgressOperation = "Creating overlay table..."
                        If CreateRunsTable(table, columnWidths) Then
                            ModifyToRunsTable(reportXML, columnWidths)
                            _report.AddData(table)
                        End If
                    Case RunCollection.DataType.Overlay
                        _progressForm.ProgressOperation = "Creating run table..."
                        If CreateRunsTable(table, columnWidths) Then
                            ModifyToRunsTable(reportXML, columnWidths)
                            _report.AddData(table)
                        End If
                    Case RunCollection.DataType.Run
                        ' A plain run keeps the template's property table and only has its column
                        ' widths adjusted.
                        _progressForm.ProgressOperation = "Creating property table..."
                        'try create and add table
                        If CreatePropertiesTable(table, columnWidths) Then
                            ModifyPropertiesTable(reportXML, columnWidths)
                            'Add table to report if have data
                            _report.AddData(table)
                        End If
                End Select
            Else
                ' Without a table, both possible table names are removed from both sections,
                ' because either section may remain.
                PrintTools.RemovePrintItem(_SECTION_CHART, _TYPE_TABLE, _NAME_PROPERTY_TABLE, reportXML)
                PrintTools.RemovePrintItem(_SECTION_CHART, _TYPE_TABLE, _NAME_RUN_TABLE, reportXML)
                PrintTools.RemovePrintItem(_SECTION_DESCRIPTION, _TYPE_TABLE, _NAME_PROPERTY_TABLE, reportXML)
                PrintTools.RemovePrintItem(_SECTION_DESCRIPTION, _TYPE_TABLE, _NAME_RUN_TABLE, reportXML)

                ' AndAlso binds tighter than OrElse, so descriptionSection is removed when there
                ' is no description and either the type is not an evaluation or summary, or
                ' results are unchecked. A plain run with the description unchecked loses the
                ' section, while an evaluation with results checked keeps it for the results.
                If Not _descriptionCheck.Checked AndAlso (_printDataType <> RunCollection.DataType.Evaluation AndAlso _
                 _printDataType <> RunCollection.DataType.Summary OrElse _
                 Not _evaluationResultCheck.Checked) Then
                    PrintTools.RemovePrintSection(_SECTION_DESCRIPTION, reportXML)
                End If
            End If

            'add curve table
            table = New DataTable
            ' CreateCurvesTable runs only when the box is checked because AndAlso short-circuits.
            ' When it returns False for a run without curves, the section is removed just as if
            ' the box were unchecked.
            If _curveTableCheck.Checked AndAlso CreateCurvesTable(table, columnWidths) Then
                _progressForm.ProgressOperation = "Creating curve table..."
                ModifyCurvesTable(reportXML, columnWidths)
                _report.AddData(table)
            Else
                PrintTools.RemovePrintSection(_SECTION_CURVES, reportXML)
            End If

            'add curve interval table
            table = New DataTable
            ' The report uses the twelve-column interval table with concentration, min and max,
            ' which matches the columns ModifyCurveIntervalsTable sizes.
            If _intervalTableCheck.Checked AndAlso CreateCurveIntervalsTableWithConc(table, columnWidths) Then
                _progressForm.ProgressOperation = "Creating curve inteval table..."
                ModifyCurveIntervalsTable(reportXML, columnWidths)
                _report.AddData(table)
            Else
                PrintTools.RemovePrintSection(_SECTION_CURVE_INTERVALS, reportXML)
            End If

            ' Parameters are set once, after every branch has added to the Hashtable: file name
            ' and print date always, and the description and evaluation type when they apply.
            _report.SetParameters(parameters)

            ' When the logo preference points to an existing file, the same bitmap is registered
            ' under five names, logo1 to logo5; a missing file leaves those pictures unset.
            If File.Exists(Global._preferences.PrintLogo) Then
                chartSectionImage = New Bitmap(Global._preferences.PrintLogo)
                _report.AddPicture(_NAME_LOGO + "1", chartSectionImage)
                _report.AddPicture(_NAME_LOGO + "2", chartSectionImage)
                _report.AddPicture(_NAME_LOGO + "3", chartSectionImage)
                _report.AddPicture(_NAME_LOGO + "4", chartSectionImage)
                _report.AddPicture(_NAME_LOGO + "5", chartSectionImage)
            End If

            ' An optional system.bmp next to the executable is registered under system1 to system5
            ' in the same way.
            If File.Exists(Path.Combine(Application.StartupPath, _NAME_SYSTEM + ".bmp")) Then
                chartSectionImage = New Bitmap(Path.Combine(Application.StartupPath, _NAME_SYSTEM + ".bmp"))
                _report.AddPicture(_NAME_SYSTEM + "1", chartSectionImage)
                _report.AddPicture(_NAME_SYSTEM + "2", chartSectionImage)
                _report.AddPicture(_NAME_SYSTEM + "3", chartSectionImage)
                _report.AddPicture(_NAME_SYSTEM + "4", chartSectionImage)
                _report.AddPicture(_NAME_SYSTEM + "5", chartSectionImage)
            End If

            ' The edited template goes to the report last, after all data, pictures and parameters
            ' are in place.
            _report.setXML(reportXML, "")
        Finally
            ' Runs even when building fails, so the progress form never stays on screen.
            _progressForm.Hide()
            _progressForm.Dispose()
            'Activate report form
            Activate()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the evaluation's result items into the content node of the given section, pushes the
    ''' property table below each one, and finally writes the section's item order as a
    ''' comma-separated index list into the value attribute of the node just before content. Every
    ''' insertion moves the table's y down by the item's height plus 8 and reduces its height by the
    ''' item's height plus 4.
    ''' </summary>
    Private Sub AddResultsImageAndTable(ByVal sectionName As String, ByRef reportXML As XmlDocument)
        Dim node As XmlNode
        Dim xml As XmlNode
        Dim Attribute As XmlAttribute
        Dim imgYPos As Integer
        Dim height As Integer
        Dim imageName As String = Nothing
        Dim strList As String
        Dim tableNumber As Integer
        Dim resultIndex As Integer
        Dim summaryIndex As Integer
        Dim evaluationTypeIndex As Integer
        Dim descriptionIndex As Integer
        Dim resultImageIndex As Integer
        Dim titleHeight As Integer

        ' New items go into this content node; its previous sibling receives the index list at the
        ' end.
        node = PrintTools.GetPrintSection(sectionName, reportXML).SelectSingleNode(_NAME_CONTENT)

        'add result image if have image
        If Not _evaluation.PrintImageXML Is Nothing Then
            ' ImportNode copies the evaluation's XML into this document, since a node that belongs
            ' to another XmlDocument cannot be appended directly.
            xml = reportXML.ImportNode(_evaluation.PrintImageXML, True)
            node.AppendChild(xml)
            ' get result height
            height = CInt(xml.Attributes("height").Value)

            'move property table below result image
            PrintTools.GetPrintItemAttributeValue(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "y", reportXML, imgYPos)
            ' Example: with the table at y 500 and 400 high and an image 200 high, the image takes
            ' y 500, the table moves to 708 and its height drops to 196.
            PrintTools.SetPrintItemAttribute(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "y", reportXML, (imgYPos + height + 8).ToString)
            ' The image item is found by its own name attribute when its y is set.
            imageName = xml.Attributes(_COLUMN_NAME).Value
            PrintTools.SetPrintItemAttribute(sectionName, _TYPE_PICTURE, imageName, "y", reportXML, imgYPos.ToString)

            ' imgYPos is reused here to hold the table's height, not a position.
            PrintTools.GetPrintItemAttributeValue(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "height", reportXML, imgYPos)
            PrintTools.SetPrintItemAttribute(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "height", reportXML, (imgYPos - (height + 4)).ToString)
        End If

        If Not _evaluation.EvaluationType Is Nothing AndAlso _
         _evaluation.EvaluationType.Length > 0 Then
            ' The textbox is created 10 below the table's current top, at the left margin,
            ' page-wide and 25 high; the table then moves below it by the textbox's height plus 8.
            PrintTools.GetPrintItemAttributeValue(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "y", reportXML, imgYPos)
            xml = PrintTools.CreateStampaTextbox(_EVALUATION_TYPE_TEXTBOX_TEXT_VARIABLE_NAME, _
             _EVALUATION_TYPE_TEXTBOX_TEXT_VARIABLE, _PAGE_LEFT, imgYPos + 10, _PAGE_WIDTH, 25)
            ' Declares the parameter with an empty default; CreateReport supplies the real text
            ' through the parameter Hashtable.
            PrintTools.AddPrintParameter(_EVALUATION_TYPE_TEXTBOX_TEXT_VARIABLE_NAME, "", reportXML)
            node.AppendChild(reportXML.ImportNode(xml, True))
            ' get text height
            height = CInt(xml.Attributes("height").Value)

            'move property table below evaluation type text
            PrintTools.GetPrintItemAttributeValue(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "y", reportXML, imgYPos)
            PrintTools.SetPrintItemAttribute(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "y", reportXML, (imgYPos + height + 8).ToString)

            PrintTools.GetPrintItemAttributeValue(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "height", reportXML, imgYPos)
            PrintTools.SetPrintItemAttribute(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "height", reportXML, (imgYPos - (height + 4)).ToString)
        End If

        ' add result tables to report
        For Each xml In _evaluation.PrintTablesStampaXML
            ' Each result table takes the property table's current y and the property table moves
            ' below it, so the tables stack in the order PrintTablesStampaXML returns them. The y
            ' is set by name, so every table needs a distinct name attribute.
            node.AppendChild(reportXML.ImportNode(xml, True))
            ' get result height
            height = CInt(xml.Attributes("height").Value)

            'move property table below result table
            PrintTools.GetPrintItemAttributeValue(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "y", reportXML, imgYPos)
            PrintTools.SetPrintItemAttribute(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "y", reportXML, (imgYPos + height + 8).ToString)
            imageName = xml.Attributes(_COLUMN_NAME).Value
            PrintTools.SetPrintItemAttribute(sectionName, _TYPE_TABLE, imageName, "y", reportXML, imgYPos.ToString)

            PrintTools.GetPrintItemAttributeValue(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "height", reportXML, imgYPos)
            PrintTools.SetPrintItemAttribute(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, "height", reportXML, (imgYPos - (height + 4)).ToString)
        Next

        'Gather indexes
        descriptionIndex = PrintTools.GetPrintItemIndex(sectionName, _TYPE_TEXT, _NAME_DESCRIPTION, reportXML)
        ' GetPrintItemIndex returns -1 for an absent item. titleHeight, despite its name, holds
        ' the property table's index.
        resultImageIndex = PrintTools.GetPrintItemIndex(sectionName, _TYPE_PICTURE, _NAME_RESULT_IMAGE, reportXML)
        evaluationTypeIndex = PrintTools.GetPrintItemIndex(sectionName, _TYPE_TEXT, _EVALUATION_TYPE_TEXTBOX_TEXT_VARIABLE_NAME, reportXML)
        titleHeight = PrintTools.GetPrintItemIndex(sectionName, _TYPE_TABLE, _NAME_PROPERTY_TABLE, reportXML)

        'Build index list, start with description.
        strList = ""
        ' The list is built in the order description, result image, evaluation type text, result
        ' tables, summary tables and property table, and that order is what gets written to the
        ' attribute.
        If descriptionIndex <> -1 Then
            strList = strList + descriptionIndex.ToString + ","
        End If
        If resultImageIndex <> -1 Then
            ' When properties are unchecked, CreateReport removes the property table only after
            ' this method returns. The items appended to content come after it, so each of their
            ' indexes is lowered by one now to match the positions they will have after that
            ' removal.
            If Not _propertiesCheck.Checked Then
                resultImageIndex -= 1
            End If
            strList = strList + resultImageIndex.ToString + ","
        End If
        If evaluationTypeIndex <> -1 Then
            If Not _propertiesCheck.Checked Then
                evaluationTypeIndex -= 1
            End If
            strList = strList + evaluationTypeIndex.ToString + ","
        End If

        ' Result tables are named either "result" alone or "result0", "result1" and so on; the
        ' loop probes increasing suffixes until one is missing. Summary tables below follow the
        ' same scheme.
        resultIndex = PrintTools.GetPrintItemIndex(sectionName, _TYPE_TABLE, _NAME_RESULT, reportXML)
        If resultIndex <> -1 Then
            If Not _propertiesCheck.Checked Then
                resultIndex -= 1
            End If
            strList = strList + resultIndex.ToString + ","
        Else
            tableNumber = 0
            Do
                resultIndex = PrintTools.GetPrintItemIndex(sectionName, _TYPE_TABLE, _NAME_RESULT + tableNumber.ToString, reportXML)
                If resultIndex = -1 Then
                    Exit Do
                End If
                If Not _propertiesCheck.Checked Then
                    resultIndex -= 1
                End If
                strList = strList + resultIndex.ToString + ","
                tableNumber += 1
            Loop
        End If

        ' Summary tables are indexed in the same way as result tables.
        summaryIndex = PrintTools.GetPrintItemIndex(sectionName, _TYPE_TABLE, _NAME_SUMMARY, reportXML)
        If summaryIndex <> -1 Then
            If Not _propertiesCheck.Checked Then
                summaryIndex -= 1
            End If
            strList = strList + summaryIndex.ToString + ","
        Else
            tableNumber = 0
            Do
                summaryIndex = PrintTools.GetPrintItemIndex(sectionName, _TYPE_TABLE, _NAME_SUMMARY + tableNumber.ToString, reportXML)
                If summaryIndex = -1 Then
                    Exit Do
                End If
                If Not _propertiesCheck.Checked Then
                    summaryIndex -= 1
                End If
                strList = strList + summaryIndex.ToString + ","
                tableNumber += 1
            Loop
        End If

        ' The property table is listed last, and only when it stays in the report.
        If titleHeight <> -1 AndAlso _propertiesCheck.Checked Then
            strList = strList + titleHeight.ToString + ","
        End If

        ' Drops the trailing comma, turning "2,5,6," into "2,5,6".
        strList = strList.Substring(0, strList.Length - 1)

        ' The list is stored in the value attribute of the node immediately before content.
        Attribute = node.PreviousSibling.Attributes(_COLUMN_VALUE)
        Attribute.Value = strList
    End Sub

    ''' <summary>
    ''' Fills a category, property and value table from the run's property collection and measures
    ''' each header and cell in the report font, keeping each column's widest text plus 4 points of
    ''' padding. It returns whether any property was found. The rows are then copied in
    ''' category-then-property order into a new table that replaces the caller's through ByRef.
    ''' </summary>
    Private Function CreatePropertiesTable(ByRef table As DataTable, ByRef columnWidths() As Integer) As Boolean
        Dim property1 As CustomProperty
        Dim newColumnWidth As Integer
        Dim measureSize As SizeF
        Dim tempTable As DataTable
        Dim tempView As DataView
        Dim index As Integer
        Dim haveProperty As Boolean = False

        'Initate progress form
        _progressForm.ProgressOperation = "Creating property table..."
        ' The progress bar counts one step per property.
        _progressForm.Progress = 0
        _progressForm.ProgressMax = _run.GetPropertyCollection(False).Count

        'Fill table with property data
        table.TableName = _NAME_PROPERTY_TABLE

        table.Columns.Add(_COLUMN_CATEGORY)
        table.Columns.Add(_COLUMN_PROPERTY)
        table.Columns.Add(_COLUMN_VALUE)

        ' ReDim with an upper bound of 2 gives the three width slots used below.
        ReDim columnWidths(2)

        'Calculate column captions
        _reportFont = New Font(_reportFont, FontStyle.Bold)

        ' Headers are measured in bold. Example: a header that measures 37.2 wide becomes
        ' Ceiling(37.2) + 4 = 42.
        measureSize = _reportGraphics.MeasureString(_COLUMN_CATEGORY, _reportFont)
        columnWidths(0) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_PROPERTY, _reportFont)
        columnWidths(1) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_VALUE, _reportFont)
        columnWidths(2) = CInt(Math.Ceiling(measureSize.Width)) + 4

        _reportFont = New Font(_reportFont, FontStyle.Regular)

        ' Each cell can only widen its column's measured header width, never narrow it.
        For Each property1 In _run.GetPropertyCollection(False)
            'add value to rows
            table.Rows.Add(New Object() {property1.Category, property1.Name, property1.Value})

            'mesure column widths
            measureSize = _reportGraphics.MeasureString(property1.Category, _reportFont)
            newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
            If newColumnWidth > columnWidths(0) Then
                columnWidths(0) = newColumnWidth
            End If

            measureSize = _reportGraphics.MeasureString(property1.Name, _reportFont)
            newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
            If newColumnWidth > columnWidths(1) Then
                columnWidths(1) = newColumnWidth
            End If

            ' The value is converted to text both for measuring and for the printed cell.
            measureSize = _reportGraphics.MeasureString(CStr(property1.Value), _reportFont)
            newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
            If newColumnWidth > columnWidths(2) Then
                columnWidths(2) = newColumnWidth
            End If

            ' Set on the first row, so an empty collection returns False and CreateReport skips
            ' the table.
            haveProperty = True

            _progressForm.Progress += 1
        Next

        'Create default sort table
        tempTable = New DataTable
        tempTable.TableName = _NAME_PROPERTY_TABLE

        tempTable.Columns.Add(_COLUMN_CATEGORY)
        tempTable.Columns.Add(_COLUMN_PROPERTY)
        tempTable.Columns.Add(_COLUMN_VALUE)

        'Sort data table with default sort order
        tempView = table.DefaultView
        ' Sorting the DefaultView and copying rows in view order gives a table whose physical row
        ' order is sorted, since a DataView sort leaves the underlying rows in place.
        tempView.Sort = _COLUMN_CATEGORY + " ASC, " + _COLUMN_PROPERTY + " ASC"

        For index = 0 To table.Rows.Count - 1
            ' LoadDataRow with True accepts each row at once, so the copied rows are left
            ' unchanged rather than added.
            tempTable.LoadDataRow(tempView(index).Row.ItemArray, True)
        Next

        'Replace table
        table = tempTable

        Return haveProperty
    End Function

    ''' <summary>
    ''' Shrinks the widest column by 5 percent, rounded up, until the sum fits the page, then gives
    ''' the value column whatever width remains. Example: 100, 200 and 500 sum to 800; the third
    ''' shrinks to 475, 452, 430 and 409, bringing the sum to 709, and is then set to 727 - 100 -
    ''' 200 = 427.
    ''' </summary>
    Private Sub ModifyPropertiesTable(ByRef reportXML As XmlDocument, ByVal columnWidths() As Integer)
        Dim maxIndex As Integer

        'adjust column width
        Do Until IntegerArraySum(columnWidths) <= _PAGE_WIDTH
            maxIndex = GetMaxValueIndex(columnWidths)
            columnWidths(maxIndex) = CInt(Math.Ceiling(columnWidths(maxIndex) * 0.95))
        Loop

        ' The value column always takes the remainder, so the three columns total exactly 727,
        ' widening it when the measured widths were smaller.
        columnWidths(2) = _PAGE_WIDTH - columnWidths(0) - columnWidths(1)

        PrintTools.ModifyColumnWidth(reportXML, _NAME_PROPERTY_TABLE, _COLUMN_CATEGORY, columnWidths(0))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_PROPERTY_TABLE, _COLUMN_PROPERTY, columnWidths(1))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_PROPERTY_TABLE, _COLUMN_VALUE, columnWidths(2))
    End Sub

    ''' <summary>
    ''' Fills a run and source table from the overlay's source runs and measures both columns,
    ''' returning False when there are no source runs. It is only reached for types that set
    ''' _overlay.
    ''' </summary>
    Private Function CreateRunsTable(ByRef table As DataTable, ByRef columnWidths() As Integer) As Boolean
        Dim haveRun As Boolean = False
        Dim sourceRun As Run
        Dim newColumnWidth As Integer
        Dim measureSize As SizeF

        _progressForm.Progress = 0
        ' The progress bar counts one step per source run.
        _progressForm.ProgressMax = _overlay.SourceRuns.Count

        'Fill table with run data
        table.TableName = _NAME_RUN_TABLE

        table.Columns.Add(_COLUMN_RUN)
        table.Columns.Add(_COLUMN_SOURCE)

        ' Two width slots, for run and source.
        ReDim columnWidths(1)

        'Calculate column captions
        _reportFont = New Font(_reportFont, FontStyle.Bold)

        measureSize = _reportGraphics.MeasureString(_COLUMN_RUN, _reportFont)
        columnWidths(0) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_SOURCE, _reportFont)
        columnWidths(1) = CInt(Math.Ceiling(measureSize.Width)) + 4

        _reportFont = New Font(_reportFont, FontStyle.Regular)

        For Each sourceRun In _overlay.SourceRuns
            ' The source column holds the run's full file path, which is usually the widest text.
            table.Rows.Add(New Object() {sourceRun.DisplayName, sourceRun.FilenameIncludingPath})

            'mesure column widths
            measureSize = _reportGraphics.MeasureString(sourceRun.DisplayName, _reportFont)
            newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
            If newColumnWidth > columnWidths(0) Then
                columnWidths(0) = newColumnWidth
            End If

            measureSize = _reportGraphics.MeasureString(sourceRun.FilenameIncludingPath, _reportFont)
            newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
            If newColumnWidth > columnWidths(1) Then
                columnWidths(1) = newColumnWidth
            End If

            haveRun = True

            _progressForm.Progress += 1
        Next

        Return haveRun
    End Function

    ''' <summary>
    ''' Turns the template's property table into the runs table: it renames the node, rebinds its
    ''' data source, changes the sort to run ascending and replaces the columns with run and source
    ''' columns sized to the page.
    ''' </summary>
    Private Sub ModifyToRunsTable(ByRef reportXML As XmlDocument, ByVal columnWidths() As Integer)
        Dim maxIndex As Integer
        Dim propertyNode As XmlNode
        Dim node As XmlNode

        'Modify property table to runs table
        propertyNode = reportXML.SelectSingleNode("//" + _TYPE_TABLE + "[@" + _COLUMN_NAME + "='" + _NAME_PROPERTY_TABLE + "'" + "]")

        ' After the rename, the DataTable that CreateReport adds under the name "runs" fills this
        ' table.
        propertyNode.Attributes(_COLUMN_NAME).Value = _NAME_RUN_TABLE
        propertyNode.Attributes("dataSource").Value = _NAME_RUN_TABLE

        'Modify sort expression.
        node = reportXML.SelectSingleNode("//" + _TYPE_TABLE + "[@" + _COLUMN_NAME + "='" + _NAME_RUN_TABLE + "'" + "]/" + _NAME_DATA_ROWS + "/" + _NAME_SORTEXPRESSION)
        ' The sort expression node is looked up under the new name, so the rename must come first.
        node.Attributes(_COLUMN_VALUE).Value = _COLUMN_RUN + " asc"

        'change column header and text
        node = reportXML.SelectSingleNode("//" + _TYPE_TABLE + "[@" + _COLUMN_NAME + "='" + _NAME_RUN_TABLE + "'" + "]/" + _TYPE_COLUMN + "s")

        'Remove all columns
        node.RemoveAll()

        'adjust column width
        Do Until IntegerArraySum(columnWidths) <= _PAGE_WIDTH
            ' Columns shrink in the same 5 percent steps as in ModifyPropertiesTable.
            maxIndex = GetMaxValueIndex(columnWidths)
            columnWidths(maxIndex) = CInt(Math.Ceiling(columnWidths(maxIndex) * 0.95))
        Loop

        ' Source takes the remainder, so the two columns always total 727. Example: Run 120 and
        ' Source 900 sum to 1020; Source shrinks through 855, 813 and so on down to 601, bringing
        ' the sum to 721, and is then reset to 727 - 120 = 607.
        columnWidths(1) = _PAGE_WIDTH - columnWidths(0)

        ' RemoveAll above cleared the columns node, so these two appended nodes are its only
        ' columns.
        node.AppendChild(PrintTools.CreateColumnNode(reportXML, _COLUMN_RUN, _COLUMN_RUN_CAPTION, columnWidths(0), _COLUMN_ALIGN_LEFT, ""))
        node.AppendChild(PrintTools.CreateColumnNode(reportXML, _COLUMN_SOURCE, _COLUMN_SOURCE_CAPTION, columnWidths(1), _COLUMN_ALIGN_LEFT, ""))
    End Sub

    ''' <summary>
    ''' Fills the curve table with a color swatch, name, ligand, concentration, target, source run
    ''' and description for each curve, measuring every text column, and returns False when the run
    ''' has no curves.
    ''' </summary>
    Private Function CreateCurvesTable(ByRef table As DataTable, ByRef columnWidths() As Integer) As Boolean
        Dim curve As Curve
        Dim newColumnWidth As Integer
        Dim ligandConcentration As String
        Dim image As Byte()
        Dim measureSize As SizeF
        Dim haveItem As Boolean = False

        _progressForm.ProgressOperation = "Creating curve table..."
        _progressForm.Progress = 0
        ' The progress bar counts one step per curve.
        _progressForm.ProgressMax = _run.Curves.Count

        'Fill table with curve data
        table.TableName = _NAME_CURVE_TABLE

        ' The first column is typed Byte() so it can hold the PNG bytes of each swatch.
        table.Columns.Add(_COLUMN_COLOR, GetType(Byte()))
        table.Columns.Add(_COLUMN_NAME)
        table.Columns.Add(_COLUMN_LIGAND)
        table.Columns.Add(_COLUMN_LIGAND_CONC)
        table.Columns.Add(_COLUMN_TARGET)
        table.Columns.Add(_COLUMN_SOURCE)
        table.Columns.Add(_COLUMN_DESCRIPTION)

        ' Seven width slots; slot 0 is the swatch column.
        ReDim columnWidths(6)

        'Calculate column captions
        _reportFont = New Font(_reportFont, FontStyle.Bold)

        ' The swatch column has a fixed width instead of a measured one.
        columnWidths(0) = 17
        measureSize = _reportGraphics.MeasureString(_COLUMN_NAME, _reportFont)
        columnWidths(1) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_LIGAND, _reportFont)
        columnWidths(2) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_LIGAND_CONC, _reportFont)
        columnWidths(3) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_TARGET, _reportFont)
        columnWidths(4) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_SOURCE, _reportFont)
        columnWidths(5) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_DESCRIPTION, _reportFont)
        columnWidths(6) = CInt(Math.Ceiling(measureSize.Width)) + 4

        _reportFont = New Font(_reportFont, FontStyle.Regular)

        For Each curve In _run.Curves
            ' A zero concentration is written as "0" rather than in the scientific format used for
            ' the other values.
            If curve.LigandConcentration = 0 Then
                ligandConcentration = "0"
            Else
                ligandConcentration = curve.LigandConcentration.ToString(Global._preferences.NumberFormatScientific)
            End If

            ' A 12 by 12 transparent bitmap with a 10 by 10 square filled from (2,2) in the
            ' curve's color, leaving a 2-pixel transparent margin on the top and left. It is saved
            ' as PNG bytes because the color column holds Byte(); the Using blocks dispose the
            ' bitmap, graphics, brush and stream after each row.
            Using colorImage As New Bitmap(12, 12)

                Using g As Graphics = Graphics.FromImage(colorImage)
                    g.Clear(Color.Transparent)

                    Using colorBrush As New SolidBrush(curve.ZedGraphColor)
                        g.FillRectangle(colorBrush, New Rectangle(2, 2, 10, 10))
                    End Using
                End Using

                Using ms As New MemoryStream
                    colorImage.Save(ms, Imaging.ImageFormat.Png)

                    image = ms.ToArray
                End Using

                ' The source column holds the curve's RunID.
                table.Rows.Add(New Object() {image, curve.Name, curve.Ligand, ligandConcentration, curve.Target, _
                 curve.RunID, curve.Description})
            End Using

            'mesure column widths
            measureSize = _reportGraphics.MeasureString(curve.Name, _reportFont)
            newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
            If newColumnWidth > columnWidths(1) Then
                columnWidths(1) = newColumnWidth
            End If

            measureSize = _reportGraphics.MeasureString(curve.Ligand, _reportFont)
            newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
            If newColumnWidth > columnWidths(2) Then
                columnWidths(2) = newColumnWidth
            End If

            ' The width is always measured from the scientific-format string, even when the cell
            ' shows "0", so the column can be wider than its widest cell.
            measureSize = _reportGraphics.MeasureString(curve.LigandConcentration.ToString(Global._preferences.NumberFormatScientific), _reportFont)
            newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
            If newColumnWidth > columnWidths(3) Then
                columnWidths(3) = newColumnWidth
            End If

            measureSize = _reportGraphics.MeasureString(curve.Target, _reportFont)
            newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
            If newColumnWidth > columnWidths(4) Then
                columnWidths(4) = newColumnWidth
            End If

            measureSize = _reportGraphics.MeasureString(curve.RunID, _reportFont)
            newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
            If newColumnWidth > columnWidths(5) Then
                columnWidths(5) = newColumnWidth
            End If

            measureSize = _reportGraphics.MeasureString(curve.Description, _reportFont)
            newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
            If newColumnWidth > columnWidths(6) Then
                columnWidths(6) = newColumnWidth
            End If

            ' Set once per curve; it stays False only when the loop never runs.
            haveItem = True

            _progressForm.Progress += 1
        Next

        Return haveItem
    End Function

    ''' <summary>
    ''' Shrinks columns as ModifyPropertiesTable does, then, only if any shrinking happened, adds
    ''' the gap left by rounding to the column shrunk last so the total is exactly 727. A table that
    ''' already fits keeps its narrower natural total. Example: widths summing 740 whose widest is
    ''' 300 shrink it to 285, giving 725, and that column then gets 2 more for 287.
    ''' </summary>
    Private Sub ModifyCurvesTable(ByRef reportXML As XmlDocument, ByVal columnWidths() As Integer)
        Dim maxIndex As Integer
        Dim node As XmlNode
        Dim checkImage As Boolean

        'adjust column width
        Do Until IntegerArraySum(columnWidths) <= _PAGE_WIDTH
            maxIndex = GetMaxValueIndex(columnWidths)
            columnWidths(maxIndex) = CInt(Math.Ceiling(columnWidths(maxIndex) * 0.95))
            checkImage = True
        Loop

        ' maxIndex still points at the column shrunk in the last pass of the loop.
        If checkImage Then
            columnWidths(maxIndex) += _PAGE_WIDTH - IntegerArraySum(columnWidths)
        End If

        node = reportXML.SelectSingleNode("//" + _TYPE_TABLE + "[@" + _COLUMN_NAME + "='" + _NAME_CURVE_TABLE + _
         "'" + "]/" + _TYPE_COLUMN + "s")

        ' A color column is inserted as the first column and typed Image, because the first
        ' DataTable column holds PNG bytes; its width of 10 is replaced right away by
        ' columnWidths(0).
        node.InsertBefore(PrintTools.CreateColumnNode(reportXML, _COLUMN_COLOR, "", 10, _COLUMN_ALIGN_LEFT, "Image"), _
         node.FirstChild)
        PrintTools.ModifyColumnWidth(reportXML, _NAME_CURVE_TABLE, _COLUMN_COLOR, columnWidths(0))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_CURVE_TABLE, _COLUMN_NAME, columnWidths(1))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_CURVE_TABLE, _COLUMN_LIGAND, columnWidths(2))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_CURVE_TABLE, _COLUMN_LIGAND_CONC, columnWidths(3))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_CURVE_TABLE, _COLUMN_TARGET, columnWidths(4))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_CURVE_TABLE, _COLUMN_SOURCE, columnWidths(5))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_CURVE_TABLE, _COLUMN_DESCRIPTION, columnWidths(6))
    End Sub

    Private Function CreateCurveIntervalsTable(ByRef table As DataTable, ByRef columnWidths() As Integer) As Boolean
        Dim curve As Curve
        Dim curveInterval As CurveInterval
        Dim newColumnWidth As Integer
        Dim index As Integer
        Dim tempTable As DataTable
        Dim tempView As DataView
        Dim rowData(8) As Object
        Dim measureSize As SizeF
        Dim haveInterval As Boolean = False

        _progressForm.ProgressOperation = "Creating curve interval table..."
        _progressForm.Progress = 0
        _progressForm.ProgressMax = 1

        'Extend progress max count
        For Each curve In _run.Curves
            _progressForm.ProgressMax += curve.CurveIntervals.Count
        Next

        _progressForm.ProgressMax -= 1

        'Fill table with curve interval data
        table.TableName = _NAME_INTERVAL_TABLE

        table.Columns.Add(_COLUMN_NAME)
        table.Columns.Add(_COLUMN_CURVE)
        table.Columns.Add(_COLUMN_START_TIME)
        table.Columns.Add(_COLUMN_WIDTH)
        table.Columns.Add(_COLUMN_MEAN)
        table.Columns.Add(_COLUMN_SD)
        table.Columns.Add(_COLUMN_SLOPE)
        table.Columns.Add(_COLUMN_RELATIVE_TO)
        table.Columns.Add(_COLUMN_RELATIVE_MEAN)

        ReDim columnWidths(8)

        'Calculate column captions
        _reportFont = New Font(_reportFont, FontStyle.Bold)

        measureSize = _reportGraphics.MeasureString(_COLUMN_NAME, _reportFont)
        columnWidths(0) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_CURVE, _reportFont)
        columnWidths(1) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_START_TIME, _reportFont)
        columnWidths(2) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_WIDTH, _reportFont)
        columnWidths(3) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_MEAN, _reportFont)
        columnWidths(4) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_SD, _reportFont)
        columnWidths(5) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_SLOPE, _reportFont)
        columnWidths(6) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_RELATIVE_TO, _reportFont)
        columnWidths(7) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_RELATIVE_MEAN, _reportFont)
        columnWidths(8) = CInt(Math.Ceiling(measureSize.Width)) + 4

        _reportFont = New Font(_reportFont, FontStyle.Regular)

        For Each curve In _run.Curves
            For Each curveInterval In curve.CurveIntervals
                rowData(0) = curveInterval.Name
                rowData(1) = curveInterval.Curve.Name
                rowData(2) = curveInterval.StartTime.ToString(Global._preferences.NumberFormat)
                rowData(3) = curveInterval.Duration.ToString(Global._preferences.NumberFormat)
                rowData(4) = curveInterval.MeanValue.ToString(Global._preferences.NumberFormat)

                If curveInterval.HasSD Then
                    rowData(5) = curveInterval.SD.ToString(Global._preferences.NumberFormat)
                Else
                    rowData(5) = "-"
                End If

                If curveInterval.HasSlope Then
                    rowData(6) = curveInterval.Slope.ToString(Global._preferences.NumberFormat)
                Else
                    rowData(6) = "-"
                End If

                If curveInterval.HasBaseInterval Then
                    rowData(7) = curveInterval.BaseInterval.Name
                    rowData(8) = curveInterval.RelativeMeanValue.ToString(Global._preferences.NumberFormat)
                Else
                    rowData(7) = ""
                    rowData(8) = "-"
                End If

                table.Rows.Add(rowData)

                'mesure column widths
                measureSize = _reportGraphics.MeasureString(curveInterval.Name, _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(0) Then
                    columnWidths(0) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(curveInterval.Curve.Name, _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(1) Then
                    columnWidths(1) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(curveInterval.StartTime.ToString(Global._preferences.NumberFormat), _
                 _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(2) Then
                    columnWidths(2) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(curveInterval.Duration.ToString(Global._preferences.NumberFormat), _
                 _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(3) Then
                    columnWidths(3) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(curveInterval.MeanValue.ToString(Global._preferences.NumberFormat), _
                 _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(4) Then
                    columnWidths(4) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(CStr(IIf(curveInterval.HasSD, _
                 curveInterval.SD.ToString(Global._preferences.NumberFormat), "-")), _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(5) Then
                    columnWidths(5) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(CStr(IIf(curveInterval.HasSlope, _
                 curveInterval.Slope.ToString(Global._preferences.NumberFormat), "-")), _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(6) Then
                    columnWidths(6) = newColumnWidth
                End If

                If curveInterval.HasBaseInterval Then
                    measureSize = _reportGraphics.MeasureString(curveInterval.BaseInterval.Name, _reportFont)
                    newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                    If newColumnWidth > columnWidths(7) Then
                        columnWidths(7) = newColumnWidth
                    End If

                    measureSize = _reportGraphics.MeasureString(curveInterval.RelativeMeanValue.ToString( _
                     Global._preferences.NumberFormat), _reportFont)
                    newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                    If newColumnWidth > columnWidths(8) Then
                        columnWidths(8) = newColumnWidth
                    End If
                Else
                    measureSize = _reportGraphics.MeasureString(" ", _reportFont)
                    newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                    If newColumnWidth > columnWidths(7) Then
                        columnWidths(7) = newColumnWidth
                    End If

                    measureSize = _reportGraphics.MeasureString("-", _reportFont)
                    newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                    If newColumnWidth > columnWidths(8) Then
                        columnWidths(8) = newColumnWidth
                    End If
                End If

                haveInterval = True

                _progressForm.Progress += 1
            Next
        Next

        'Create default sort table
        tempTable = New DataTable
        tempTable.TableName = _NAME_INTERVAL_TABLE

        tempTable.Columns.Add(_COLUMN_NAME)
        tempTable.Columns.Add(_COLUMN_CURVE)
        tempTable.Columns.Add(_COLUMN_START_TIME)
        tempTable.Columns.Add(_COLUMN_WIDTH)
        tempTable.Columns.Add(_COLUMN_MEAN)
        tempTable.Columns.Add(_COLUMN_SD)
        tempTable.Columns.Add(_COLUMN_SLOPE)
        tempTable.Columns.Add(_COLUMN_RELATIVE_TO)
        tempTable.Columns.Add(_COLUMN_RELATIVE_MEAN)

        'Sort data table with default sort order
        tempView = table.DefaultView
        tempView.Sort = _COLUMN_CURVE + " ASC, " + _COLUMN_START_TIME + " ASC"

        For index = 0 To table.Rows.Count - 1
            tempTable.LoadDataRow(tempView(index).Row.ItemArray, True)
        Next

        'Replace table
        table = tempTable

        Return haveInterval
    End Function

    ''' <summary>
    ''' Fills the twelve-column interval table with name, curve, concentration, start time, width,
    ''' average, min, max, SD, slope, relative-to and relative mean for every interval of every
    ''' curve, measuring each column, then copies the rows sorted by curve and start time into a new
    ''' table that replaces the caller's. It returns False when no curve has an interval.
    ''' </summary>
    Private Function CreateCurveIntervalsTableWithConc(ByRef table As DataTable, ByRef columnWidths() As Integer) As Boolean
        Dim curve As Curve
        Dim curveInterval As CurveInterval
        Dim newColumnWidth As Integer
        Dim index As Integer
        Dim tempTable As DataTable
        Dim tempView As DataView
        Dim rowData(11) As Object
        Dim measureSize As SizeF
        Dim haveInterval As Boolean = False

        _progressForm.ProgressOperation = "Creating curve interval table..."
        _progressForm.Progress = 0
        ' Starts at 1, adds every curve's interval count and then subtracts 1, so the maximum
        ' equals the total number of intervals; curves with 3 and 4 intervals give 1 + 3 + 4 - 1 =
        ' 7.
        _progressForm.ProgressMax = 1

        'Extend progress max count
        For Each curve In _run.Curves
            _progressForm.ProgressMax += curve.CurveIntervals.Count
        Next

        _progressForm.ProgressMax -= 1

        'Fill table with curve interval data
        table.TableName = _NAME_INTERVAL_TABLE

        table.Columns.Add(_COLUMN_NAME)
        table.Columns.Add(_COLUMN_CURVE)
        table.Columns.Add(_COLUMN_CONC)
        table.Columns.Add(_COLUMN_START_TIME)
        table.Columns.Add(_COLUMN_WIDTH)
        table.Columns.Add(_COLUMN_MEAN)
        table.Columns.Add(_COLUMN_MIN)
        table.Columns.Add(_COLUMN_MAX)
        table.Columns.Add(_COLUMN_SD)
        table.Columns.Add(_COLUMN_SLOPE)
        table.Columns.Add(_COLUMN_RELATIVE_TO)
        table.Columns.Add(_COLUMN_RELATIVE_MEAN)

        ' Twelve width slots, one per column.
        ReDim columnWidths(11)

        'Calculate column captions
        _reportFont = New Font(_reportFont, FontStyle.Bold)

        measureSize = _reportGraphics.MeasureString(_COLUMN_NAME, _reportFont)
        columnWidths(0) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_CURVE, _reportFont)
        columnWidths(1) = CInt(Math.Ceiling(measureSize.Width)) + 4

        ' Three headers are measured on their display strings, Conc.(M), Average and Rel. mean;
        ' the others are measured on their column keys.
        measureSize = _reportGraphics.MeasureString(_COLUMN_CONC_DISLAY, _reportFont)
        columnWidths(2) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_START_TIME, _reportFont)
        columnWidths(3) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_WIDTH, _reportFont)
        columnWidths(4) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_MEAN_DISPLAY, _reportFont)
        columnWidths(5) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_MIN, _reportFont)
        columnWidths(6) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_MAX, _reportFont)
        columnWidths(7) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_SD, _reportFont)
        columnWidths(8) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_SLOPE, _reportFont)
        columnWidths(9) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_RELATIVE_TO, _reportFont)
        columnWidths(10) = CInt(Math.Ceiling(measureSize.Width)) + 4

        measureSize = _reportGraphics.MeasureString(_COLUMN_RELATIVE_MEAN_DISPLAY, _reportFont)
        columnWidths(11) = CInt(Math.Ceiling(measureSize.Width)) + 4

        _reportFont = New Font(_reportFont, FontStyle.Regular)

        ' rowData is reused for every row. Rows.Add copies its values into a new row, so
        ' overwriting the array on the next pass leaves earlier rows intact.
        For Each curve In _run.Curves
            For Each curveInterval In curve.CurveIntervals
                rowData(0) = curveInterval.Name
                rowData(1) = curveInterval.Curve.Name
                ' The concentration comes from the interval's curve, in scientific format.
                rowData(2) = curveInterval.Curve.LigandConcentration.ToString(Global._preferences.NumberFormatScientific)
                rowData(3) = curveInterval.StartTime.ToString(Global._preferences.NumberFormat)
                rowData(4) = curveInterval.Duration.ToString(Global._preferences.NumberFormat)
                rowData(5) = curveInterval.MeanValue.ToString(Global._preferences.NumberFormat)
                rowData(6) = curveInterval.MinValue.ToString(Global._preferences.NumberFormat)
                rowData(7) = curveInterval.MaxValue.ToString(Global._preferences.NumberFormat)

                ' A missing SD, slope or base interval is shown as "-", with an empty relative-to
                ' name, so no cell is left blank except that one.
                If curveInterval.HasSD Then
                    rowData(8) = curveInterval.SD.ToString(Global._preferences.NumberFormat)
                Else
                    rowData(8) = "-"
                End If

                If curveInterval.HasSlope Then
                    rowData(9) = curveInterval.Slope.ToString(Global._preferences.NumberFormat)
                Else
                    rowData(9) = "-"
                End If

                If curveInterval.HasBaseInterval Then
                    rowData(10) = curveInterval.BaseInterval.Name
                    rowData(11) = curveInterval.RelativeMeanValue.ToString(Global._preferences.NumberFormat)
                Else
                    rowData(10) = ""
                    rowData(11) = "-"
                End If

                table.Rows.Add(rowData)

                'mesure column widths
                measureSize = _reportGraphics.MeasureString(curveInterval.Name, _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(0) Then
                    columnWidths(0) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(curveInterval.Curve.Name, _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(1) Then
                    columnWidths(1) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString( _
                 curveInterval.Curve.LigandConcentration.ToString(Global._preferences.NumberFormatScientific), _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(2) Then
                    columnWidths(2) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(curveInterval.StartTime.ToString(Global._preferences.NumberFormat), _
                 _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(3) Then
                    columnWidths(3) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(curveInterval.Duration.ToString(Global._preferences.NumberFormat), _
                 _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(4) Then
                    columnWidths(4) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(curveInterval.MeanValue.ToString(Global._preferences.NumberFormat), _
                 _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(5) Then
                    columnWidths(5) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(curveInterval.MinValue.ToString(Global._preferences.NumberFormat), _
                 _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(6) Then
                    columnWidths(6) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(curveInterval.MaxValue.ToString(Global._preferences.NumberFormat), _
                 _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(7) Then
                    columnWidths(7) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(CStr(IIf(curveInterval.HasSD, _
                 curveInterval.SD.ToString(Global._preferences.NumberFormat), "-")), _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(8) Then
                    columnWidths(8) = newColumnWidth
                End If

                measureSize = _reportGraphics.MeasureString(CStr(IIf(curveInterval.HasSlope, _
                 curveInterval.Slope.ToString(Global._preferences.NumberFormat), "-")), _reportFont)
                newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                If newColumnWidth > columnWidths(9) Then
                    columnWidths(9) = newColumnWidth
                End If

                If curveInterval.HasBaseInterval Then
                    measureSize = _reportGraphics.MeasureString(curveInterval.BaseInterval.Name, _reportFont)
                    newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                    If newColumnWidth > columnWidths(10) Then
                        columnWidths(10) = newColumnWidth
                    End If

                    measureSize = _reportGraphics.MeasureString(curveInterval.RelativeMeanValue.ToString( _
                     Global._preferences.NumberFormat), _reportFont)
                    newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                    If newColumnWidth > columnWidths(11) Then
                        columnWidths(11) = newColumnWidth
                    End If
                Else
                    ' For an interval without a base interval, the relative-to column is measured
                    ' on a single space and the relative mean on "-", matching the placeholders
                    ' written above.
                    measureSize = _reportGraphics.MeasureString(" ", _reportFont)
                    newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                    If newColumnWidth > columnWidths(10) Then
                        columnWidths(10) = newColumnWidth
                    End If

                    measureSize = _reportGraphics.MeasureString("-", _reportFont)
                    newColumnWidth = CInt(Math.Ceiling(measureSize.Width)) + 4
                    If newColumnWidth > columnWidths(11) Then
                        columnWidths(11) = newColumnWidth
                    End If
                End If

                ' Set on the first interval, so a run whose curves have no intervals returns False
                ' and the section is removed.
                haveInterval = True

                _progressForm.Progress += 1
            Next
        Next

        'Create default sort table
        tempTable = New DataTable
        tempTable.TableName = _NAME_INTERVAL_TABLE

        tempTable.Columns.Add(_COLUMN_NAME)
        tempTable.Columns.Add(_COLUMN_CURVE)
        tempTable.Columns.Add(_COLUMN_CONC)
        tempTable.Columns.Add(_COLUMN_START_TIME)
        tempTable.Columns.Add(_COLUMN_WIDTH)
        tempTable.Columns.Add(_COLUMN_MEAN)
        tempTable.Columns.Add(_COLUMN_MIN)
        tempTable.Columns.Add(_COLUMN_MAX)
        tempTable.Columns.Add(_COLUMN_SD)
        tempTable.Columns.Add(_COLUMN_SLOPE)
        tempTable.Columns.Add(_COLUMN_RELATIVE_TO)
        tempTable.Columns.Add(_COLUMN_RELATIVE_MEAN)

        'Sort data table with default sort order
        tempView = table.DefaultView
        ' Both sort columns are string columns, so rows are ordered by the text of the curve name
        ' and then by the formatted start time.
        tempView.Sort = _COLUMN_CURVE + " ASC, " + _COLUMN_START_TIME + " ASC"

        For index = 0 To table.Rows.Count - 1
            tempTable.LoadDataRow(tempView(index).Row.ItemArray, True)
        Next

        'Replace table
        table = tempTable

        Return haveInterval
    End Function

    ''' <summary>
    ''' Applies the same shrink rule as ModifyCurvesTable to the twelve interval columns and writes
    ''' each width to the template by column key.
    ''' </summary>
    Private Sub ModifyCurveIntervalsTable(ByRef reportXML As XmlDocument, ByVal columnWidths() As Integer)
        Dim maxIndex As Integer
        Dim checkNameColumnWidth As Boolean

        'adjust column width
        Do Until IntegerArraySum(columnWidths) <= _PAGE_WIDTH
            maxIndex = GetMaxValueIndex(columnWidths)
            columnWidths(maxIndex) = CInt(Math.Ceiling(columnWidths(maxIndex) * 0.95))
            checkNameColumnWidth = True
        Loop

        ' The last column shrunk absorbs the rounding gap, so a shrunk table totals exactly 727.
        If checkNameColumnWidth Then
            columnWidths(maxIndex) += _PAGE_WIDTH - IntegerArraySum(columnWidths)
        End If

        ' Widths are applied in the same column order in which CreateCurveIntervalsTableWithConc
        ' built them.
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_NAME, columnWidths(0))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_CURVE, columnWidths(1))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_CONC, columnWidths(2))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_START_TIME, columnWidths(3))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_WIDTH, columnWidths(4))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_MEAN, columnWidths(5))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_MIN, columnWidths(6))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_MAX, columnWidths(7))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_SD, columnWidths(8))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_SLOPE, columnWidths(9))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_RELATIVE_TO, columnWidths(10))
        PrintTools.ModifyColumnWidth(reportXML, _NAME_INTERVAL_TABLE, _COLUMN_RELATIVE_MEAN, columnWidths(11))
    End Sub

    ''' <summary>
    ''' Plain sum of the widths; an empty array gives 0.
    ''' </summary>
    Private Function IntegerArraySum(ByVal integerArray() As Integer) As Integer
        Dim sum As Integer
        Dim integer1 As Integer

        For Each integer1 In integerArray
            sum += integer1
        Next

        Return sum
    End Function

    ''' <summary>
    ''' The strict comparison keeps the first of equal maxima, so {50, 80, 80} gives index 1; an
    ''' empty array returns 0.
    ''' </summary>
    Private Function GetMaxValueIndex(ByVal IntegerArray() As Integer) As Integer
        Dim blockIndex As Integer
        Dim index As Integer
        Dim maxValue As Integer = Integer.MinValue

        For index = 0 To IntegerArray.Length - 1
            If IntegerArray(index) > maxValue Then
                maxValue = IntegerArray(index)
                blockIndex = index
            End If
        Next

        Return blockIndex
    End Function
#End Region

#Region "Copy To Clipboard "
    ''' <summary>
    ''' Builds a rich-text copy of the selected parts in a scratch RichTextBox and puts bitmap, RTF
    ''' and plain-text formats on the clipboard. Images reach the document by being placed on the
    ''' clipboard and pasted, and tables by splicing RTF from PrintTools.BuildTableRTF into the
    ''' document's Rtf. The table builders are the same ones CreateReport uses, so the progress form
    ''' and measurement fields are set up first.
    ''' </summary>
    Private Sub CopyToClipboard()
        Dim picture As Bitmap
        Dim table As DataTable
        Dim columnWidths() As Integer
        Dim haveTable As Boolean
        Dim clipObject As New DataObject
        Dim rtfTable As String
        Dim evalResultFilename As String

        Try
            _progressForm = New ProgressForm("Copying data to clipboard")
            ' Progress is shown as unknown because the number of steps here is not counted.
            _progressForm.ProgressUnknown = True
            _progressForm.Show()

            evalResultFilename = ""
            picture = Nothing
            columnWidths = Nothing

            'Initialize measuring variables
            _rtfDoc = New RichTextBox()
            ' The measurement graphics come from the printer, as in CreateReport, so the table
            ' builders measure the same way for both outputs.
            _report.PrinterSettings = New PrinterSettings
            ' Mono's PrinterSettings.CreateMeasurementGraphics is not implemented; a bitmap's graphics measure the same text.
            _reportGraphics = Graphics.FromImage(New Bitmap(1, 1))
            _reportFont = New Font("Tahoma", 8)

            'Create document header
            _rtfDoc.AppendText(Global._runCollection.FileName)

            ' The file name is followed by a date and time line, the plain-text version of the
            ' printed header.
            _rtfDoc.AppendText( _
             System.Environment.NewLine + Now.ToShortDateString + " " + _
             Now.ToShortTimeString + System.Environment.NewLine)

            'Clear clipboard before inserting data
            Clipboard.SetDataObject(New Object)

            'Copy picture to document 
            If _chartCheckBox.Checked Then
                ' The graph reaches the document through the clipboard: Copy(False) places the
                ' chart image there without showing a message, it is read back as a Bitmap,
                ' rotated for landscape and put back, and Paste inserts it at the end of the
                ' document.
                _progressForm.ProgressOperation = "Copying graph..."
                ' Mono's clipboard gives no image back, so the graph is taken from the chart itself.
                picture = _printChartControl.MasterPane.GetImage()
                Clipboard.SetDataObject(New DataObject(DataFormats.Bitmap, picture))
                If _landscapeChartRadioButton.Checked Then
                    ' Same 270-degree rotation as the printed landscape graph.
                    picture.RotateFlip(RotateFlipType.Rotate270FlipNone)
                    Clipboard.SetDataObject(New Object)
                    Clipboard.SetDataObject(New DataObject(DataFormats.Bitmap, picture))
                End If

                ' Pasting only when a bitmap is present avoids pasting leftover clipboard content
                ' into the document.
                If Clipboard.GetDataObject.GetDataPresent(DataFormats.Bitmap) Then
                    _rtfDoc.Paste()
                End If
            End If

            'Copy description to document  
            _progressForm.ProgressOperation = "Copying description..."
            ' The heading and text are appended as plain text at the end of the document.
            If _descriptionCheck.Checked Then
                _rtfDoc.AppendText( _
                 System.Environment.NewLine + System.Environment.NewLine + "Description:")
                _rtfDoc.AppendText( _
                 System.Environment.NewLine + _run.Description)
            End If

            'Create evaulation result image and table
            _progressForm.ProgressOperation = "Copying results..."
            ' As in CreateReport, the type test keeps the hidden, still-checked results box from
            ' adding results for runs and overlays.
            If _evaluationResultCheck.Checked AndAlso _
             (_printDataType = RunCollection.DataType.Evaluation OrElse _
            _printDataType = RunCollection.DataType.Summary) Then
                _rtfDoc.AppendText( _
                 System.Environment.NewLine + System.Environment.NewLine + "Results:")
                'add evaluation image
                picture = _evaluation.PrintImage(evalResultFilename)
                'try to add image if exist
                If Not picture Is Nothing Then
                    ' The clipboard is cleared and loaded with just the result image so Paste
                    ' inserts that image.
                    Clipboard.SetDataObject(New Object)
                    Clipboard.SetDataObject(New DataObject(DataFormats.Bitmap, picture))
                    If Clipboard.GetDataObject.GetDataPresent(DataFormats.Bitmap) Then
                        _rtfDoc.AppendText(System.Environment.NewLine)
                        _rtfDoc.Paste()
                    End If
                End If

                'add result tables
                rtfTable = _rtfDoc.Rtf
                ' Rtf can end in null characters, which are trimmed first. The insertion point is
                ' two characters before the end of the trimmed text, which falls ahead of the
                ' document's final closing brace, so the table RTF becomes part of the document
                ' body; reassigning Rtf then parses the whole document again.
                rtfTable = rtfTable.TrimEnd(ControlChars.NullChar)
                rtfTable = rtfTable.Insert(rtfTable.Trim.Length - 2, _
                 _evaluation.PrintTablesRTF)
                _rtfDoc.Rtf = rtfTable
            End If

            'Create and add property table to document, if have one
            If _propertiesCheck.Checked Then
                ' A fresh table per copy, filled by the same builders the report uses.
                table = New DataTable
                haveTable = False

                ' The heading matches the kind of table, and it is written only when the builder
                ' found rows.
                Select Case _printDataType
                    Case RunCollection.DataType.Summary
                        _progressForm.ProgressOperation = "Copying evaluation table..."
                        haveTable = CreateRunsTable(table, columnWidths)
                        If haveTable Then
                            _rtfDoc.AppendText( _
                             System.Environment.NewLine + System.Environment.NewLine + "Evaluations:")
                        End If
                    Case RunCollection.DataType.Evaluation
                        _progressForm.ProgressOperation = "Copying overlay table..."
                        haveTable = CreateRunsTable(table, columnWidths)
                        If haveTable Then
                            _rtfDoc.AppendText( _
                             System.Environment.NewLine + System.Environment.NewLine + "Overlays:")
                        End If
                    Case RunCollection.DataType.Overlay
                        _progressForm.ProgressOperation = "Copying run table..."
                        haveTable = CreateRunsTable(table, columnWidths)
                        If haveTable Then
                            _rtfDoc.AppendText( _
                             System.Environment.NewLine + System.Environment.NewLine + "Runs:")
                        End If
                    Case RunCollection.DataType.Run
                        _progressForm.ProgressOperation = "Copying property table..."
                        haveTable = CreatePropertiesTable(table, columnWidths)
                        If haveTable Then
                            _rtfDoc.AppendText( _
                             System.Environment.NewLine + System.Environment.NewLine + "Properties:")
                        End If
                End Select

                ' The same splice as for the result tables, inserting the table ahead of the
                ' document's closing characters.
                If haveTable Then
                    rtfTable = _rtfDoc.Rtf
                    rtfTable = rtfTable.TrimEnd(ControlChars.NullChar)
                    rtfTable = rtfTable.Insert(rtfTable.Trim.Length - 2, _
                     PrintTools.BuildTableRTF(table, True, False))
                    _rtfDoc.Rtf = rtfTable
                End If
            End If

            'Create and add curve table to document, if have one
            table = New DataTable
            ' The builder runs only when the box is checked, and a run without curves adds neither
            ' heading nor table.
            If _curveTableCheck.Checked AndAlso CreateCurvesTable(table, columnWidths) Then
                _progressForm.ProgressOperation = "Copying curve table..."
                _rtfDoc.AppendText(System.Environment.NewLine + System.Environment.NewLine + "Curves:")
                rtfTable = _rtfDoc.Rtf
                rtfTable = rtfTable.TrimEnd(ControlChars.NullChar)
                rtfTable = rtfTable.Insert(rtfTable.Trim.Length - 2, PrintTools.BuildTableRTF(table, True, True))
                _rtfDoc.Rtf = rtfTable
            End If

            'Create and add curve interval table to document, if have one
            table = New DataTable
            ' The clipboard copy uses the same twelve-column interval table as the printed report.
            If _intervalTableCheck.Checked AndAlso CreateCurveIntervalsTableWithConc(table, columnWidths) Then
                _progressForm.ProgressOperation = "Copying curve interval table..."
                _rtfDoc.AppendText( _
                 System.Environment.NewLine + System.Environment.NewLine + "Curve intervals:")
                rtfTable = _rtfDoc.Rtf
                rtfTable = rtfTable.TrimEnd(ControlChars.NullChar)
                rtfTable = rtfTable.Insert(rtfTable.Trim.Length - 2, _
                 PrintTools.BuildTableRTF(table, True, False))
                _rtfDoc.Rtf = rtfTable
            End If

            ' Each SetData adds a format to the same DataObject, and each SetDataObject
            ' republishes it with copy set to True so the data outlives the application. The
            ' Bitmap format carries the last image assigned to picture: the evaluation image when
            ' results were copied, otherwise the graph, or Nothing when neither was taken.
            clipObject.SetData(DataFormats.Bitmap, picture)
            Clipboard.SetDataObject(clipObject, True)

            clipObject.SetData(DataFormats.Rtf, _rtfDoc.Rtf)
            Clipboard.SetDataObject(clipObject, True)

            clipObject.SetData(DataFormats.Text, _rtfDoc.Text)
            Clipboard.SetDataObject(clipObject, True)
        Finally
            ' Runs even if copying fails, so the progress form never stays open.
            _progressForm.Hide()
            _progressForm.Dispose()
            'Activate report form
            Activate()
        End Try
    End Sub
#End Region

#Region "Miscellaneous "
    Private Function GetColumnCaption(ByVal columnName As String) As String
        Dim _defaultCapation As String

        Select Case columnName
            Case _COLUMN_RUN
                _defaultCapation = _COLUMN_RUN_CAPTION
            Case _COLUMN_SOURCE
                _defaultCapation = _COLUMN_SOURCE_CAPTION
            Case _NAME_INTERVAL_TABLE
                _defaultCapation = _COLUMN_CURVE_INTERVALS_CAPTION
            Case _COLUMN_NAME
                _defaultCapation = _COLUMN_NAME_CAPTION
            Case _COLUMN_CURVE
                _defaultCapation = _COLUMN_CURVE_CAPTION
            Case _COLUMN_START_TIME
                _defaultCapation = _COLUMN_START_TIME_CAPTION
            Case _COLUMN_WIDTH
                _defaultCapation = _COLUMN_WIDTH_CAPTION
            Case _COLUMN_MEAN
                _defaultCapation = _COLUMN_MEAN_DISPLAY
            Case _COLUMN_MIN
                _defaultCapation = _COLUMN_MIN_CAPTION
            Case _COLUMN_MAX
                _defaultCapation = _COLUMN_MAX_CAPTION
            Case _COLUMN_SD
                _defaultCapation = _COLUMN_SD_CAPTION
            Case _COLUMN_SLOPE
                _defaultCapation = _COLUMN_SLOPE_CAPTION
            Case _COLUMN_RELATIVE_TO
                _defaultCapation = _COLUMN_RELATIVE_TO_CAPTION
            Case _COLUMN_RELATIVE_MEAN
                _defaultCapation = _COLUMN_RELATIVE_MEAN_CAPTION
            Case _COLUMN_LIGAND
                _defaultCapation = _COLUMN_LIGAND_CAPTION
            Case _COLUMN_LIGAND_CONC
                _defaultCapation = _COLUMN_LIGAND_CONC_CAPTION
            Case _COLUMN_TARGET
                _defaultCapation = _COLUMN_TARGET_CAPTION
            Case _COLUMN_DESCRIPTION
                _defaultCapation = _COLUMN_DESCRIPTION_CAPTION
            Case _COLUMN_CATEGORY
                _defaultCapation = _COLUMN_CATEGORY_CAPTION
            Case _COLUMN_PROPERTY
                _defaultCapation = _COLUMN_PROPERTY_CAPTION
            Case _COLUMN_VALUE
                _defaultCapation = _COLUMN_VALUE_CAPTION
            Case Else
                Throw New Exception("Unknown column name: " + columnName)
        End Select

        Return _defaultCapation
    End Function

    ''' <summary>
    ''' Drops the tables and parameters loaded into _report once a preview or print has finished
    ''' with them.
    ''' </summary>
    Private Sub ClearReport()
        _report.ClearTables()
        _report.SetParameters(New Hashtable)
    End Sub
#End Region

#Region "Event Handlers "
    ''' <summary>
    ''' Wraps the copy in a wait cursor and sends any exception to Global.OnException, so a
    ''' clipboard failure leaves the dialog open.
    ''' </summary>
    Private Sub _copyToClipboardButton_Click(ByVal sender As System.Object, _
     ByVal e As System.EventArgs) Handles _copyToClipboardButton.Click

        Try
            Me.Cursor = Cursors.WaitCursor
            CopyToClipboard()

        Catch ex As Exception
            Global.OnException(ex)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Create report and show it in print preview dialog.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _printPreviewButton_Click(ByVal sender As System.Object, _
     ByVal e As System.EventArgs) Handles _printPreviewButton.Click

        Try
            Cursor = Cursors.WaitCursor

            ' A new dialog for every preview, also kept in the field so print dialogs can use it
            ' as owner.
            _printPreviewDialog = New PrintPreviewDialog

            ' The report is rebuilt from the current checkbox states for every preview.
            CreateReport()

            ' display the document using the PrintPreviewDialog 
            If _report Is Nothing Then
                MsgBox("The selected report is not found.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                'Get preview toolbar
                ' Mono's preview has an old-style ToolBar first instead, whose print button does nothing
                ' itself: its click goes to the same handler.
                _previewToolbar = TryCast(_printPreviewDialog.Controls(1), ToolStrip)

                'Get printbutton 
                If _previewToolbar IsNot Nothing Then
                    _previewPrintButton = CType(_previewToolbar.Items(0), ToolStripButton)
                Else
                    Dim bar As ToolBar = CType(_printPreviewDialog.Controls(0), ToolBar)
                    AddHandler bar.ButtonClick, Sub(s, a) If a.Button Is bar.Buttons(0) Then _previewPrintButton_Click(s, a)
                End If

                ' display the document using the PrintPreviewDialog 
                _printPreviewDialog.Document = _report
                ' The toolbar and print button fetched above depend on the dialog's control order,
                ' with the toolbar at index 1 and print as its first item. Assigning them to
                ' WithEvents fields hooks the handlers that send printing through this form's own
                ' print dialog.
                _printPreviewDialog.Document.PrinterSettings = New PrinterSettings
                _printPreviewDialog.ShowInTaskbar = False
                'Set start position to center parent
                _printPreviewDialog.StartPosition = FormStartPosition.CenterParent
                'Double the size
                _printPreviewDialog.Height *= 2
                ' The doubled size is what the dialog restores to; opened maximized, it fills the
                ' screen at first.
                _printPreviewDialog.Width *= 2
                _printPreviewDialog.Text += ": " + _run.DisplayName
                ' Owner must be set, which the ShowDialog(parent) overload ensures.
                _printPreviewDialog.Icon = Owner.Icon
                _printPreviewDialog.WindowState = FormWindowState.Maximized
                ' The cancel flag starts cleared for each preview and is raised only by the
                ' toolbar's MouseDown and Click events.
                _cancelPrint = False

                'Show modal dialog
                _printPreviewDialog.ShowDialog(Me)

                'release toolbar objects
                _previewToolbar = Nothing
                ' Setting the WithEvents fields to Nothing unhooks their handlers from the closed
                ' dialog.
                _previewPrintButton = Nothing

                ' The document's tables and parameters are released after the preview closes.
                ClearReport()
            End If
        Catch ex As Exception
            Global.OnException(ex)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub _printButton_Click(ByVal sender As System.Object, _
     ByVal e As System.EventArgs) Handles _printButton.Click

        ' Prints straight from the dialog without a preview, rebuilding the report first just like
        ' the preview does.
        Dim printDialog As New PrintDialog
        Dim selectedPrinter As String = ""

        Try
            Cursor = Cursors.WaitCursor

            CreateReport()

            ' print the document
            If _report Is Nothing Then
                MsgBox("The selected report is not found.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                printDialog.Document = _report
                ' The user may pick a page range or a selection in the print dialog.
                printDialog.AllowSomePages = True
                printDialog.AllowSelection = True

                'Get last selected printer
                If Global._sessionState.TryGetState(_SESSION_STATE_SELECTED_PRINTER, selectedPrinter) Then
                    ' The printer chosen last time is preselected when one has been stored.
                    printDialog.PrinterSettings.PrinterName = selectedPrinter
                End If

                'Show print dialog
                If printDialog.ShowDialog(_printPreviewDialog) = Windows.Forms.DialogResult.OK Then
                    'Add selected printer to SessionState
                    Global._sessionState.AddState(_SESSION_STATE_SELECTED_PRINTER, printDialog.PrinterSettings.PrinterName)
                    ' The printer settings chosen in the dialog replace the defaults the document
                    ' was built with.
                    _report.PrinterSettings = printDialog.PrinterSettings
                    ' A click on a closed preview's toolbar may have left the flag raised; cleared
                    ' here, _report_BeginPrint lets this job through.
                    _cancelPrint = False
                    _report.Print()
                    ' Setting DialogResult ends the modal ShowDialog, and the overload then saves
                    ' the session state.
                    Me.DialogResult = DialogResult.OK
                End If
                ClearReport()
            End If
        Catch ex As Exception
            ' A Win32Exception is reported as an unavailable printer; any other failure gets a
            ' generic message, and both are logged.
            If TypeOf (ex) Is System.ComponentModel.Win32Exception Then
                MsgBox("Failed to print." + vbLf + "Printer unavailable.", MsgBoxStyle.Exclamation, _
                 "TraceDrawer")
            Else
                MsgBox("Failed to print." + vbLf + "Unknown error.", MsgBoxStyle.Exclamation, "TraceDrawer")
            End If
            'Log the exception
            Global._log.ExceptionLog(ex)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub _closeButton_Click(ByVal sender As System.Object, _
     ByVal e As System.EventArgs) Handles _closeButton.Click
        Try
            ' Setting DialogResult closes the modal dialog, after which the ShowDialog overload
            ' saves the choices.
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    Private Sub _chartCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _chartCheckBox.CheckedChanged
        Try
            ' The orientation buttons are usable only while the graph is selected.
            If _chartCheckBox.Checked Then
                _landscapeChartRadioButton.Enabled = True
                _portraitChartRadioButton.Enabled = True
            Else
                _landscapeChartRadioButton.Enabled = False
                _portraitChartRadioButton.Enabled = False
            End If

            ' The thumbnails follow the graph choice at once.
            UpdateReportView()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the portrait button is hooked, because choosing landscape unchecks portrait in the same
    ''' group, so this event fires for either orientation.
    ''' </summary>
    Private Sub _portraitChartRadioButton_CheckedChanged( _
     ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _portraitChartRadioButton.CheckedChanged, _
        _descriptionCheck.CheckedChanged, _propertiesCheck.CheckedChanged, _curveTableCheck.CheckedChanged, _
                _intervalTableCheck.CheckedChanged, _evaluationResultCheck.CheckedChanged

        Try
            UpdateReportView()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Print document.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _previewPrintButton_Click(ByVal sender As System.Object, _
     ByVal e As System.EventArgs) Handles _previewPrintButton.Click

        ' Runs in place of the preview's own print action: it shows a print dialog with page range
        ' and selection allowed and the last printer preselected, then prints the same document.
        Dim printDialog As New PrintDialog
        Dim selectedPrinter As String = Nothing

        'Set dialog properties
        printDialog.Document = _report
        printDialog.AllowSomePages = True
        printDialog.AllowSelection = True

        'Get last selected printer
        If Global._sessionState.TryGetState(_SESSION_STATE_SELECTED_PRINTER, selectedPrinter) Then
            ' The stored printer name is restored, as in the main print button.
            printDialog.PrinterSettings.PrinterName = selectedPrinter
        End If

        'Show print dialog
        If printDialog.ShowDialog(_printPreviewDialog) = Windows.Forms.DialogResult.OK Then
            'Add selected printer to SessionState
            Global._sessionState.AddState(_SESSION_STATE_SELECTED_PRINTER, printDialog.PrinterSettings.PrinterName)
            ' The flag raised on MouseDown is cleared just before Print, so _report_BeginPrint
            ' lets this job through.
            _cancelPrint = False
            _report.PrinterSettings = printDialog.PrinterSettings
            ' Mono's preview leaves its own controller on the document: a new document's default prints.
            _report.PrintController = New PrintDocument().PrintController
            _report.Print()
            ' A successful print from the preview also closes this dialog with OK.
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' Toggles cancel printing property (cancel print once).
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _previewPrintButton_MouseDown(ByVal sender As System.Object, _
     ByVal e As System.Windows.Forms.MouseEventArgs) _
      Handles _previewPrintButton.MouseDown
        ' MouseDown comes before Click, so the flag is already raised when the preview's own print
        ' action starts, and BeginPrint cancels that job; the Click handler then prints through
        ' its own dialog.
        _cancelPrint = True
    End Sub

    ''' <summary>
    ''' Toggles cancel printing property (cancel print once).
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _previewToolbar_Click(ByVal sender As System.Object, _
     ByVal e As System.EventArgs) Handles _previewToolbar.Click
        ' Any click on the preview toolbar also raises the flag.
        _cancelPrint = True
    End Sub

    ''' <summary>
    ''' Toggles cancel printing property (cancel print once).
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _previewToolbar_MouseDown(ByVal sender As System.Object, _
     ByVal e As System.Windows.Forms.MouseEventArgs) _
      Handles _previewToolbar.MouseDown
        ' Any press on the preview toolbar also raises the flag.
        _cancelPrint = True
    End Sub

    ''' <summary>
    ''' Cancel printing when toggle enabled.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _report_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) _
     Handles _report.BeginPrint
        ' Cancels a job whenever the flag is raised; _previewPrintButton_Click and
        ' _printButton_Click clear it before printing.
        If _cancelPrint Then
            e.Cancel = True
        End If
    End Sub

#End Region

    Private Enum rtfFormat As Integer
        Normal = 0
        Bold = 1
        Italic = 2
        Underline = 3
    End Enum
End Class
