Option Strict On
Option Explicit On 

Imports rmathif
Imports SourceGrid2

''' <summary>
''' Edits a working copy of a Kinetics item's fit arguments and its curve-to-set-id table in five
''' SourceGrid grids: scope, global, local, constant and per set. Every grid is rebuilt from
''' _fitArguments after each change. The item itself is written only in ShowDialog's OK branch, so
''' Cancel, closing the window or a Finalized item leave it as it was.
''' </summary>
Public Class FitDialog

    ''' <summary>
    ''' Header captions. _ARGUMENT_NAME heads column 0 of every grid, and _ARGUMENT_SET_ID labels
    ''' row 1 of the per-set grid, where each curve's set id is shown.
    ''' </summary>
    Private Const _ARGUMENT_SET_ID As String = "Set ID"
    Private Const _ARGUMENT_NAME As String = "Argument name"
    Private Const _ARGUMENT_TYPE As String = "Fit type"
    Private Const _ARGUMENT_START_VALUE As String = "Start value"

    ''' <summary>
    ''' Both the type column and the start value column are 1: the type sits in column 1 of the
    ''' scope grid and the single global value in column 1 of the global grid. OnCellEndEdit
    ''' subtracts _ARGUMENT_START_VALUE_COLUMN from the grid column to get the fitVariable index, so
    ''' global column 1 maps to index 0 and local or constant column c+1 maps to curve c.
    ''' </summary>
    Private Const _ARGUMENT_NAME_COLUMN As Integer = 0
    Private Const _ARGUMENT_TYPE_COLUMN As Integer = 1
    Private Const _ARGUMENT_START_VALUE_COLUMN As Integer = 1

    ''' <summary>
    ''' Per-set grid layout: row 0 holds curve names and row 1 holds set ids, so argument i sits at
    ''' row i+2 (_ARGUMENT_PER_SET_ROW + 1 + i). OnCellEndEdit also uses _ARGUMENT_PER_SET_ROW,
    ''' which is 1, as the header offset of the other grids, where argument i sits at row i+1.
    ''' </summary>
    Private Const _ARGUMENT_CURVE_NAME_ROW As Integer = 0
    Private Const _ARGUMENT_PER_SET_ROW As Integer = 1

    ''' <summary>
    ''' The only public way to build the dialog. It refuses an item without FitArguments, because
    ''' ShowDialog copies them and every grid is sized from that copy.
    ''' </summary>
    Public Sub New(ByVal kineticsItem As Kinetics)
        Me.New()

        _kineticsItem = kineticsItem
        If _kineticsItem.FitArguments Is Nothing Then
            Throw New KineticException(KineticException.KineticExceptionType.FitArgumentsMissing)
        End If
    End Sub

    ''' <summary>
    ''' Reachable only through the public constructor, so _kineticsItem is set before ShowDialog can
    ''' run.
    ''' </summary>
    Private Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Private _kineticsItem As Kinetics
    Private _dialogResult As DialogResult
    ''' <summary>
    ''' Working copy of the item's arguments. Index i is scope and global row i+1 and per-set row
    ''' i+2.
    ''' </summary>
    Private _fitArguments() As FitArgument
    ''' <summary>
    ''' Curve name to set id. Per-set fitVariable arrays are indexed by these ids, so ids and array
    ''' lengths must change together.
    ''' </summary>
    Private _perSetIDHash As Hashtable
    ''' <summary>
    ''' Id handed to the next set made by the Define set button.
    ''' </summary>
    Private _nextSetId As Integer
    ''' <summary>
    ''' Cleared by ShowDialog and set by the OK handler; FitDialog_Closing reads it to decide between OK and Cancel.
    ''' </summary>
    Private _okButtonClicked As Boolean
    ''' <summary>
    ''' The order of curves here fixes the curve column order in the local, constant and per-set
    ''' grids, and the index into local and constant fitVariable arrays.
    ''' </summary>
    Private _visibleCurves As ArrayList
    ''' <summary>
    ''' Recomputed by every PopulatePerSetGrid; True when at least one argument has the perSet type.
    ''' </summary>
    Private _perSetExists As Boolean

    ''' <summary>
    ''' Copies the item's data, lays out and fills the grids, and shows the form modally until an
    ''' OK, Cancel or close handler hides or closes it. It then commits on OK. The value returned is
    ''' _dialogResult as set by those handlers, not the base ShowDialog result.
    ''' </summary>
    Public Function ShowDialog(ByVal parent As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult

        ' Edits go into this copy and the cloned hashtable. The item's own FitArguments and ids
        ' are assigned only in the OK branch below.
        _fitArguments = _kineticsItem.CopyFitArguments(_kineticsItem.FitArguments)
        _perSetIDHash = CType(_kineticsItem.PerSetIds.Clone(), Hashtable)
        _visibleCurves = _kineticsItem.VisibleCurves(True)
        _okButtonClicked = False

        ' Initialize lays out and fills the grids first. The height is then clamped to the
        ' screen's working area, and the form is moved to the top when it was taller.
        Initialize()
        If Me.Height > Screen.FromControl(Me).WorkingArea.Height Then
            Me.Height = Screen.FromControl(Me).WorkingArea.Height
            Me.Top = 0
        End If
        ' Blocks until the form is hidden or closed; the base return value is not used.
        MyBase.ShowDialog(parent)

        ' Each name/id pair in the working hashtable is handed to the item's AddPersetId one at a
        ' time.
        If _dialogResult = DialogResult.OK Then
            _kineticsItem.FitArguments() = _fitArguments
            Dim de As DictionaryEntry
            Dim enumerator As IDictionaryEnumerator = _perSetIDHash.GetEnumerator()
            While enumerator.MoveNext()
                de = CType(enumerator.Current, DictionaryEntry)
                _kineticsItem.AddPersetId(CType(de.Key, String), CType(de.Value, Integer))

            End While
        End If
        ' AddHandlers runs on every Initialize, so the handlers are detached here. Otherwise a
        ' second ShowDialog would attach them twice. RemoveHandler with a new delegate works
        ' because .NET delegates compare equal by target and method.
        RemoveHandlers()

        Return _dialogResult
    End Function

    ''' <summary>
    ''' Runs the resize handler once so the grids are stacked before they are filled. The OK button
    ''' stays disabled for a Finalized item, which leaves only Cancel or closing.
    ''' </summary>
    Private Sub Initialize()

        Me.FitDialog_Resize(Me, New EventArgs)
        _modelLabel.Text = "Using model: " + _kineticsItem.FitModel.ToString()
        InitlializeGrids()
        PopulateGrids(True)
        _okButton.Enabled = Not _kineticsItem.Finalized
    End Sub

    Private Sub InitlializeGrids()
        ' The per-set grid is left out of the focus settings; its whole columns are selected,
        ' several at once, to define sets.
        _scopeGrid.FocusStyle = FocusStyle.RemoveFocusCellOnLeave Or FocusStyle.RemoveSelectionOnLeave
        _globalGrid.FocusStyle = FocusStyle.RemoveFocusCellOnLeave Or FocusStyle.RemoveSelectionOnLeave
        _localGrid.FocusStyle = FocusStyle.RemoveFocusCellOnLeave Or FocusStyle.RemoveSelectionOnLeave
        _constantGrid.FocusStyle = FocusStyle.RemoveFocusCellOnLeave Or FocusStyle.RemoveSelectionOnLeave
        _perSetGrid.Selection.SelectionMode = GridSelectionMode.Column
        _perSetGrid.Selection.EnableMultiSelection = True

        AddHandlers()
    End Sub

#Region " Handlers "

    ''' <summary>
    ''' One header behavior and one cell behavior per grid. Header behaviors are added to every
    ''' header cell and cell behaviors only to editable value cells, so one handler per behavior
    ''' serves the whole grid.
    ''' </summary>
    Private _scopeCustomEvent As New BehaviorModels.CustomEvents
    Private _scopeHeaderEvent As New BehaviorModels.CustomEvents
    Private _globalcustomEvent As New BehaviorModels.CustomEvents
    Private _globalheaderEvent As New BehaviorModels.CustomEvents
    Private _localscustomEvent As New BehaviorModels.CustomEvents
    Private _localsheaderEvent As New BehaviorModels.CustomEvents
    Private _constantcustomEvent As New BehaviorModels.CustomEvents
    Private _constantheaderEvent As New BehaviorModels.CustomEvents
    Private _perSetcustomEvent As New BehaviorModels.CustomEvents
    Private _perSetheaderEvent As New BehaviorModels.CustomEvents
    ''' <summary>
    ''' Per-set column indexes chosen by header mouse-downs; OnPerSetHeaderClick turns them into
    ''' grid selection.
    ''' </summary>
    Private _selectedColumns As New ArrayList

    ''' <summary>
    ''' Scope cells commit through OnScopeEndEdit only. Global, local and constant value cells
    ''' commit through OnCellEndEdit on both EditEnded and ValueChanged, and per-set cells through
    ''' their own pair.
    ''' </summary>
    Private Sub AddHandlers()

        AddHandler _scopeHeaderEvent.Click, New PositionEventHandler(AddressOf OnHeaderClick)
        AddHandler _scopeCustomEvent.EditEnded, New PositionCancelEventHandler(AddressOf OnScopeEndEdit)

        AddHandler _globalheaderEvent.Click, New PositionEventHandler(AddressOf OnHeaderClick)
        AddHandler _globalcustomEvent.EditEnded, New PositionCancelEventHandler(AddressOf OnCellEndEdit)
        AddHandler _globalcustomEvent.ValueChanged, New PositionEventHandler(AddressOf OnValueChanged)

        AddHandler _localsheaderEvent.Click, New PositionEventHandler(AddressOf OnHeaderClick)
        AddHandler _localscustomEvent.EditEnded, New PositionCancelEventHandler(AddressOf OnCellEndEdit)
        AddHandler _localscustomEvent.ValueChanged, New PositionEventHandler(AddressOf OnValueChanged)

        AddHandler _constantheaderEvent.Click, New PositionEventHandler(AddressOf OnHeaderClick)
        AddHandler _constantcustomEvent.EditEnded, New PositionCancelEventHandler(AddressOf OnCellEndEdit)
        AddHandler _constantcustomEvent.ValueChanged, New PositionEventHandler(AddressOf OnValueChanged)

        AddHandler _perSetheaderEvent.Click, New PositionEventHandler(AddressOf OnPerSetHeaderClick)
        AddHandler _perSetheaderEvent.MouseDown, New PositionMouseEventHandler(AddressOf OnPerSetHeaderMouseDown)
        AddHandler _perSetcustomEvent.EditEnded, New PositionCancelEventHandler(AddressOf OnPerSetCellEndEdit)
        AddHandler _perSetcustomEvent.ValueChanged, New PositionEventHandler(AddressOf OnPerSetValueChanged)

    End Sub

    ''' <summary>
    ''' Must list the same event/handler pairs as AddHandlers, or handlers stay attached after the
    ''' dialog closes.
    ''' </summary>
    Private Sub RemoveHandlers()
        RemoveHandler _scopeHeaderEvent.Click, New PositionEventHandler(AddressOf OnHeaderClick)
        RemoveHandler _scopeCustomEvent.EditEnded, New PositionCancelEventHandler(AddressOf OnScopeEndEdit)

        RemoveHandler _globalheaderEvent.Click, New PositionEventHandler(AddressOf OnHeaderClick)
        RemoveHandler _globalcustomEvent.EditEnded, New PositionCancelEventHandler(AddressOf OnCellEndEdit)
        RemoveHandler _globalcustomEvent.ValueChanged, New PositionEventHandler(AddressOf OnValueChanged)

        RemoveHandler _localsheaderEvent.Click, New PositionEventHandler(AddressOf OnHeaderClick)
        RemoveHandler _localscustomEvent.EditEnded, New PositionCancelEventHandler(AddressOf OnCellEndEdit)
        RemoveHandler _localscustomEvent.ValueChanged, New PositionEventHandler(AddressOf OnValueChanged)

        RemoveHandler _constantheaderEvent.Click, New PositionEventHandler(AddressOf OnHeaderClick)
        RemoveHandler _constantcustomEvent.EditEnded, New PositionCancelEventHandler(AddressOf OnCellEndEdit)
        RemoveHandler _constantcustomEvent.ValueChanged, New PositionEventHandler(AddressOf OnValueChanged)

        RemoveHandler _perSetheaderEvent.Click, New PositionEventHandler(AddressOf OnPerSetHeaderClick)
        RemoveHandler _perSetheaderEvent.MouseDown, New PositionMouseEventHandler(AddressOf OnPerSetHeaderMouseDown)
        RemoveHandler _perSetcustomEvent.EditEnded, New PositionCancelEventHandler(AddressOf OnPerSetCellEndEdit)
        RemoveHandler _perSetcustomEvent.ValueChanged, New PositionEventHandler(AddressOf OnPerSetValueChanged)
    End Sub

#End Region

#Region " Grid population "

    ''' <summary>
    ''' The per-set grid is filled last because it may renumber or clear set ids.
    ''' UpdateForScopeChange passes False, so the scope grid keeps its cells while the other four
    ''' are rebuilt from _fitArguments.
    ''' </summary>
    Private Sub PopulateGrids(ByVal doPopulateScopeGrid As Boolean)
        If doPopulateScopeGrid Then
            PopulateScopeGrid()
        End If
        PopulateGlobalsGrid()
        PopulateLocalsGrid()
        PopulateConstantsGrid()
        PopulatePerSetGrid()
    End Sub

    ''' <summary>
    ''' Builds one row per argument with a combo cell listing the FitArgumentType names. The cell
    ''' holds the name as a string, which OnScopeEndEdit turns back into the enum with Enum.Parse.
    ''' One EditorComboBox instance is shared by every type cell.
    ''' </summary>
    Private Sub PopulateScopeGrid()
        Dim vStrings As New DataModels.EditorComboBox(GetType(String), System.Enum.GetNames(GetType(rmathif.FitArgument.FitArgumentType)), True)
        Dim cellHeader As Cells.Real.ColumnHeader

        _scopeGrid.ColumnsCount = 2
        ' Plus one for the header row, so argument i lands at row i+1.
        _scopeGrid.RowsCount = _fitArguments.Length + 1

        'Add the headers.
        cellHeader = New Cells.Real.ColumnHeader(_ARGUMENT_NAME)
        cellHeader.Behaviors.Add(_scopeHeaderEvent)
        _scopeGrid(0, _ARGUMENT_NAME_COLUMN) = cellHeader

        cellHeader = New Cells.Real.ColumnHeader(_ARGUMENT_TYPE)
        cellHeader.Behaviors.Add(_scopeHeaderEvent)
        _scopeGrid(0, _ARGUMENT_TYPE_COLUMN) = cellHeader

        Dim i As Integer
        For i = 0 To _fitArguments.Length - 1
            ' Name cells are unselectable and grey so only the type column takes focus.
            _scopeGrid(i + 1, _ARGUMENT_NAME_COLUMN) = New Cells.Real.Cell(_fitArguments(i).name, GetType(String))
            _scopeGrid(i + 1, _ARGUMENT_NAME_COLUMN).Behaviors.Add(New BehaviorModels.Unselectable)
            CType(_scopeGrid(i + 1, 0), Cells.Real.Cell).BackColor = Color.FromKnownColor(KnownColor.Control)

            _scopeGrid(i + 1, _ARGUMENT_TYPE_COLUMN) = New Cells.Real.Cell(_fitArguments(i).argumentType.ToString())
            CType(_scopeGrid(i + 1, 1), Cells.Real.Cell).DataModel = vStrings
            vStrings.AllowStringConversion = False
            vStrings.EditableMode = EditableMode.F2Key Or EditableMode.Focus
            _scopeGrid(i + 1, _ARGUMENT_TYPE_COLUMN).Behaviors.Add(_scopeCustomEvent)
        Next

        _scopeGrid.AutoSizeAll()
    End Sub

    ''' <summary>
    ''' Every argument gets a name row so row h+1 always maps to argument h. Only global arguments
    ''' get a value cell, holding fitVariable(0), their single value. The format comes from
    ''' UseScientificNotation for the argument's name.
    ''' </summary>
    Private Sub PopulateGlobalsGrid()
        Dim cellheader As Cells.Real.ColumnHeader
        Dim h As Integer
        Dim startValue As String

        ' Redim(0, 0) drops every old cell and its behaviors before the grid is rebuilt, so no
        ' stale value cell keeps an edit handler.
        _globalGrid.Redim(0, 0)
        _globalGrid.ColumnsCount = 2
        _globalGrid.RowsCount = _fitArguments.Length + 1

        'Add the headers.
        cellheader = New Cells.Real.ColumnHeader(_ARGUMENT_NAME)
        cellheader.Behaviors.Add(_globalheaderEvent)
        _globalGrid(0, 0) = cellheader

        cellheader = New Cells.Real.ColumnHeader(_ARGUMENT_START_VALUE)
        cellheader.Behaviors.Add(_globalheaderEvent)
        _globalGrid(0, 1) = cellheader

        For h = 0 To _fitArguments.Length - 1
            _globalGrid(h + 1, 0) = New Cells.Real.Cell(_fitArguments(h).name, GetType(String))
            _globalGrid(h + 1, 0).Behaviors.Add(New BehaviorModels.Unselectable)
            CType(_globalGrid(h + 1, 0), Cells.Real.Cell).BackColor = Color.FromKnownColor(KnownColor.Control)
            If _fitArguments(h).argumentType = rmathif.FitArgument.FitArgumentType.global Then
                If Kinetics.UseScientificNotation(_fitArguments(h).name) Then
                    startValue = _fitArguments(h).fitVariable(0).ToString(_preferences.NumberFormatScientific)
                Else
                    startValue = _fitArguments(h).fitVariable(0).ToString(_preferences.NumberFormat)
                End If
                _globalGrid(h + 1, 1) = New Cells.Real.Cell(startValue, GetType(String))
                _globalGrid(h + 1, 1).Behaviors.Add(_globalcustomEvent)
            End If
        Next
        _globalGrid.AutoSizeAll()
    End Sub

    ''' <summary>
    ''' Puts value c of each local argument in column c+1, headed by visible curve c, and adds the
    ''' curve columns the first time they are needed. With two local arguments of three values each,
    ''' the first adds columns 1 to 3 and the second finds them by name and reuses them. Assumes
    ''' fitVariable has no more entries than _visibleCurves, since index c is used for both.
    ''' </summary>
    Private Sub PopulateLocalsGrid()
        Dim curveColumn As Integer
        Dim cellHeader As Cells.Real.ColumnHeader
        Dim startValue As String

        _localGrid.Redim(0, 0)
        _localGrid.ColumnsCount = 1
        _localGrid.RowsCount = _fitArguments.Length + 1

        'Add the headers.
        cellHeader = New Cells.Real.ColumnHeader(_ARGUMENT_NAME)
        cellHeader.Behaviors.Add(_localsheaderEvent)
        _localGrid(0, 0) = cellHeader

        For i As Integer = 0 To _fitArguments.Length - 1
            _localGrid(i + 1, 0) = New Cells.Real.Cell(_fitArguments(i).name, GetType(String))
            _localGrid(i + 1, 0).Behaviors.Add(New BehaviorModels.Unselectable)
            CType(_localGrid(i + 1, 0), Cells.Real.Cell).BackColor = Color.FromKnownColor(KnownColor.Control)
            If _fitArguments(i).argumentType = rmathif.FitArgument.FitArgumentType.local Then
                For c As Integer = 0 To _fitArguments(i).fitVariable.Length - 1
                    ' A column is reused only when it already exists and its header text equals
                    ' the curve name; otherwise a new column is appended.
                    If _localGrid.ColumnsCount >= c + 2 AndAlso _localGrid(0, c + 1).DisplayText.Equals(CType(_visibleCurves(c), Curve).Name) Then
                        curveColumn = c + 1
                    Else
                        _localGrid.ColumnsCount += 1
                        cellHeader = New Cells.Real.ColumnHeader(CType(_visibleCurves(c), Curve).Name)
                        cellHeader.Behaviors.Add(_localsheaderEvent)
                        _localGrid(0, _localGrid.ColumnsCount - 1) = cellHeader
                        curveColumn = _localGrid.ColumnsCount - 1
                    End If

                    If Kinetics.UseScientificNotation(_fitArguments(i).name) Then
                        startValue = _fitArguments(i).fitVariable(c).ToString(_preferences.NumberFormatScientific)
                    Else
                        startValue = _fitArguments(i).fitVariable(c).ToString(_preferences.NumberFormat)
                    End If
                    _localGrid(i + 1, curveColumn) = New Cells.Real.Cell(startValue, GetType(String))
                    _localGrid(i + 1, curveColumn).Behaviors.Add(_localscustomEvent)
                Next
            End If
        Next

        _localGrid.AutoSizeAll()
    End Sub

    ''' <summary>
    ''' Same column scheme as PopulateLocalsGrid, applied to arguments of the constant type.
    ''' </summary>
    Private Sub PopulateConstantsGrid()
        Dim curveColumn As Integer
        Dim cellHeader As Cells.Real.ColumnHeader
        Dim startValue As String

        _constantGrid.Redim(0, 0)
        _constantGrid.ColumnsCount = 1
        _constantGrid.RowsCount = _fitArguments.Length + 1

        'Add the headers.
        cellHeader = New Cells.Real.ColumnHeader(_ARGUMENT_NAME)
        cellHeader.Behaviors.Add(_constantheaderEvent)
        _constantGrid(0, 0) = cellHeader


        For i As Integer = 0 To _fitArguments.Length - 1
            _constantGrid(i + 1, 0) = New Cells.Real.Cell(_fitArguments(i).name, GetType(String))
            _constantGrid(i + 1, 0).Behaviors.Add(New BehaviorModels.Unselectable)
            CType(_constantGrid(i + 1, 0), Cells.Real.Cell).BackColor = Color.FromKnownColor(KnownColor.Control)
            If _fitArguments(i).argumentType = rmathif.FitArgument.FitArgumentType.constant Then
                For c As Integer = 0 To _fitArguments(i).fitVariable.Length - 1
                    If _constantGrid.ColumnsCount >= c + 2 AndAlso _constantGrid(0, c + 1).DisplayText.Equals(CType(_visibleCurves(c), Curve).Name) Then
                        curveColumn = c + 1
                    Else
                        _constantGrid.ColumnsCount += 1
                        cellHeader = New Cells.Real.ColumnHeader(CType(_visibleCurves(c), Curve).Name)
                        cellHeader.Behaviors.Add(_constantheaderEvent)
                        _constantGrid(0, _constantGrid.ColumnsCount - 1) = cellHeader
                        curveColumn = _constantGrid.ColumnsCount - 1
                    End If

                    If Kinetics.UseScientificNotation(_fitArguments(i).name) Then
                        startValue = _fitArguments(i).fitVariable(c).ToString(_preferences.NumberFormatScientific)
                    Else
                        startValue = _fitArguments(i).fitVariable(c).ToString(_preferences.NumberFormat)
                    End If
                    _constantGrid(i + 1, curveColumn) = New Cells.Real.Cell(startValue, GetType(String))
                    _constantGrid(i + 1, curveColumn).Behaviors.Add(_constantcustomEvent)
                Next
            End If
        Next

        _constantGrid.AutoSizeAll()
    End Sub

    ''' <summary>
    ''' Shows one column per visible curve. A curve's cell holds fitVariable(set id of that curve),
    ''' so curves in the same set show the same value, and row 1 shows each curve's set id. The
    ''' column selection is saved first and restored at the end, because Redim clears it.
    ''' </summary>
    Private Sub PopulatePerSetGrid()
        Dim curveColumn As Integer
        Dim curve As Curve
        Dim cellHeader As Cells.Real.ColumnHeader
        Dim id As Integer
        Dim startValue As String
        Dim selectedColumns As New ArrayList
        For Each col As ColumnInfo In _perSetGrid.Selection.SelectedColumns
            selectedColumns.Add(col.Index)
        Next
        _perSetExists = False
        _perSetGrid.Redim(0, 0)
        _perSetGrid.Selection.SelectionMode = GridSelectionMode.Column
        _perSetGrid.ColumnsCount = 1
        ' Two header rows (curve names and set ids), then one row per argument.
        _perSetGrid.RowsCount = _fitArguments.Length + 2

        'Add the headers.
        cellHeader = New Cells.Real.ColumnHeader(_ARGUMENT_NAME)
        cellHeader.Behaviors.Add(_perSetheaderEvent)
        _perSetGrid(0, 0) = cellHeader

        cellHeader = New Cells.Real.ColumnHeader(_ARGUMENT_SET_ID)
        cellHeader.Behaviors.Add(_perSetheaderEvent)
        _perSetGrid(1, 0) = cellHeader

        'Fields headers using all curves.
        For i As Integer = 0 To _fitArguments.Length - 1
            _perSetGrid(i + 2, 0) = New Cells.Real.Cell(_fitArguments(i).name, GetType(String))
            CType(_perSetGrid(i + 2, 0), Cells.Real.Cell).BackColor = Color.FromKnownColor(KnownColor.Control)
            If _fitArguments(i).argumentType = rmathif.FitArgument.FitArgumentType.perSet Then
                _perSetExists = True
                ' Compacts the ids in _perSetIDHash and this argument's array before anything
                ' reads them. It is passed ByRef as an array element, so the resized fitVariable
                ' lands in _fitArguments(i).
                CheckFitVariablesAndCurveIDs(_fitArguments(i))

                curveColumn = 0

                For Each curve In _visibleCurves
                    'Make sure that the column is only added once.
                    If _perSetGrid.ColumnsCount >= _visibleCurves.Count + 1 AndAlso _perSetGrid(0, curveColumn + 1).DisplayText.Equals(curve.Name) Then
                        curveColumn = curveColumn + 1
                    Else
                        _perSetGrid.ColumnsCount += 1
                        cellHeader = New Cells.Real.ColumnHeader(curve.Name)
                        cellHeader.Behaviors.Add(_perSetheaderEvent)
                        _perSetGrid(0, _perSetGrid.ColumnsCount - 1) = cellHeader
                        curveColumn = _perSetGrid.ColumnsCount - 1
                    End If

                    If Kinetics.UseScientificNotation(_fitArguments(i).name) Then
                        ' A curve missing from the hash reads slot 0, because Hashtable.Item
                        ' returns Nothing and CInt(Nothing) is 0.
                        startValue = _fitArguments(i).fitVariable(GetPerSetID(curve.Name)).ToString(_preferences.NumberFormatScientific)
                    Else
                        startValue = _fitArguments(i).fitVariable(GetPerSetID(curve.Name)).ToString(_preferences.NumberFormat)
                    End If
                    _perSetGrid(i + 2, curveColumn) = New Cells.Real.Cell(startValue, GetType(String))
                    _perSetGrid(i + 2, curveColumn).Behaviors.Add(_perSetcustomEvent)

                    'Add a header for the value if it exists.
                    If _perSetIDHash.ContainsKey(curve.Name) Then
                        ' Keeps _nextSetId ahead of the ids shown; with _nextSetId 1 and id 3 it
                        ' becomes 4.
                        id = GetPerSetID(curve.Name)
                        If _nextSetId <= id Then
                            _nextSetId = id + 1
                        End If
                        cellHeader = New Cells.Real.ColumnHeader(id.ToString())
                        cellHeader.Behaviors.Add(_perSetheaderEvent)
                        _perSetGrid(1, curveColumn) = cellHeader
                    End If
                Next
            End If
        Next
        ' With no per-set argument left, the ids are dropped and numbering restarts at 1, so a
        ' later per-set argument starts from a clean table.
        If _perSetExists Then
            _createSetButton.Enabled = True
        Else
            _createSetButton.Enabled = False

            'Remove the columns with set id.
            ClearPerSetIDs()
            _nextSetId = 1
        End If

        _perSetGrid.AutoSizeAll()
        ' Restores each saved column as a full-height range.
        _perSetGrid.Selection.Clear()
        For Each col As Integer In selectedColumns
            _perSetGrid.Selection.AddRange(New Range(0, col, _perSetGrid.Rows.Count - 1, col))
        Next
    End Sub

    ''' <summary>
    ''' Makes fitArg.fitVariable hold exactly one slot per set id in use, with ids numbered 0 to
    ''' n-1. The array is first grown to the largest id, then unused slots are removed and higher
    ''' ids shifted down. Example: curves A=0 and B=2 with values [v0, v1]: the array grows to 3,
    ''' slot 1 is unused, v2 moves to slot 1, the array shrinks to 2 and B becomes 1. Curves without
    ''' an id count as id 0.
    ''' </summary>
    Private Sub CheckFitVariablesAndCurveIDs(ByRef fitArg As FitArgument)
        Dim curve As Curve
        Dim i As Integer
        Dim curveId As Integer
        Dim j As Integer
        Dim curveIdList As New ArrayList
        Dim removedArrayList As New ArrayList
        Dim idEmpty As Boolean
        Dim newCurveId As Integer

        idEmpty = False
        'Make sure that all curves have a curve id.
        For Each curve In _visibleCurves
            curveId = GetPerSetID(curve.Name)
            If Not curveIdList.Contains(curveId) Then
                curveIdList.Add(curveId)
            End If
            'Add more fit variables if necessary.
            If curveId > fitArg.fitVariable.Length - 1 Then
                ReDim Preserve fitArg.fitVariable(curveId)
            End If
        Next

        'Collect the fit variable that we will remove.
        For i = 0 To fitArg.fitVariable.Length - 1
            If Not curveIdList.Contains(i) Then
                removedArrayList.Add(i)
                idEmpty = True
            End If
        Next

        'Remove the values and set the id's so that there are no empty values in the arrays.
        If idEmpty Then
            ' Removing higher indexes first keeps the lower indexes still in the list pointing at
            ' the same slots.
            removedArrayList.Reverse()
            For Each i In removedArrayList
                For j = i To fitArg.fitVariable.Length - 2
                    fitArg.fitVariable(j) = fitArg.fitVariable(j + 1)
                Next
                ReDim Preserve fitArg.fitVariable(fitArg.fitVariable.Length - 2)
                For a As Integer = 0 To _fitArguments.Length - 1
                    If _fitArguments(a).argumentType = FitArgument.FitArgumentType.PerSet AndAlso Not _fitArguments(a).name = fitArg.name AndAlso i < _fitArguments(a).fitVariable.Length Then
                        For j = i To _fitArguments(a).fitVariable.Length - 2
                            _fitArguments(a).fitVariable(j) = _fitArguments(a).fitVariable(j + 1)
                        Next
                        ReDim Preserve _fitArguments(a).fitVariable(_fitArguments(a).fitVariable.Length - 2)
                    End If
                Next
                For Each curve In _visibleCurves
                    newCurveId = GetPerSetID(curve.Name)
                    If newCurveId > i Then
                        AddPersetId(curve.Name, newCurveId - 1)
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replace-or-add: Hashtable.Add throws on a duplicate key, so an existing entry is removed
    ''' first.
    ''' </summary>
    Private Sub AddPersetId(ByVal curveName As String, ByVal id As Integer)
        If _perSetIDHash.ContainsKey(curveName) Then
            _perSetIDHash.Remove(curveName)
        End If
        _perSetIDHash.Add(curveName, id)
    End Sub

    ''' <summary>
    ''' Replaces the reference; the item's PerSetIds was cloned in ShowDialog and is not touched
    ''' here.
    ''' </summary>
    Private Sub ClearPerSetIDs()
        _perSetIDHash = New Hashtable
    End Sub

    ''' <summary>
    ''' Missing names give 0 (CInt of Nothing), so a curve without a set id reads as set 0.
    ''' </summary>
    Private Function GetPerSetID(ByVal curveName As String) As Integer
        Return CInt(_perSetIDHash.Item(curveName))
    End Function

#End Region

#Region " Grid event handlers "

    ' For mouse selection of columns.
    Private selectedColumn As Integer

    ''' <summary>
    ''' Keeps _selectedColumns like list-box selection. Shift selects from the anchor to the clicked
    ''' column inclusive (anchor 2 and click 5 gives [2,3,4,5]; anchor 3 and click 1 gives [3,2,1]).
    ''' Ctrl alone toggles the clicked column, and a plain click replaces the list. An anchor of 0
    ''' means none yet, since column 0 holds the names.
    ''' </summary>
    Private Sub OnPerSetHeaderMouseDown(ByVal sender As Object, ByVal e As PositionMouseEventArgs)
        Try


            If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                Dim direction As Integer

                If selectedColumn = 0 Then
                    If _selectedColumns.Count = 0 Then
                        selectedColumn = e.Position.Column
                    Else
                        selectedColumn = CInt(_selectedColumns(_selectedColumns.Count - 1))
                    End If
                End If

                If selectedColumn > e.Position.Column Then
                    direction = -1
                Else
                    direction = 1
                End If
                _selectedColumns.Clear()
                Dim i As Integer
                For i = selectedColumn To e.Position.Column Step direction
                    _selectedColumns.Add(i)
                Next
            Else


                ' Equality test, so Ctrl combined with another modifier other than Shift takes the
                ' plain-click branch.
                If Control.ModifierKeys = Keys.Control Then
                    If _selectedColumns.Contains(e.Position.Column) Then
                        _selectedColumns.Remove(e.Position.Column)
                    Else
                        _selectedColumns.Add(e.Position.Column)
                    End If
                Else
                    _selectedColumns.Clear()
                    _selectedColumns.Add(e.Position.Column)
                End If
            End If
            selectedColumn = e.Position.Column
        Catch exc As Exception
            OnException(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid, which restores the previous selection. It then selects every column in
    ''' _selectedColumns and keeps in _selectedColumns only those that were not already selected.
    ''' The clicked header is a new cell after the rebuild, and it gets SortMode None.
    ''' </summary>
    Private Sub OnPerSetHeaderClick(ByVal sender As Object, ByVal e As PositionEventArgs)
        Dim col As Integer
        Dim tempArray As New ArrayList
        Try
            PopulatePerSetGrid()

            CType(_perSetGrid(e.Position.Row, e.Position.Column), Cells.Real.ColumnHeader).SortMode = GridSortMode.None
            For Each col In _selectedColumns
                If Not _perSetGrid.Columns(col).Select Then
                    tempArray.Add(col)
                End If
                _perSetGrid.Columns(col).Select = True
            Next
            _selectedColumns = tempArray
        Catch exc As Exception
            OnException(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds whichever grid raised the click, matched by control name, then sets SortMode None
    ''' on the clicked header cell of the rebuilt grid. Also called directly by OnPerSetCellEndEdit
    ''' to refresh the per-set grid.
    ''' </summary>
    Private Sub OnHeaderClick(ByVal sender As Object, ByVal e As PositionEventArgs)
        Try
            If e.Grid Is Nothing Then
                Exit Sub
            End If

            Select Case e.Grid.Name
                Case _scopeGrid.Name
                    PopulateScopeGrid()
                    CType(_scopeGrid(e.Position.Row, e.Position.Column), Cells.Real.ColumnHeader).SortMode = GridSortMode.None
                Case _globalGrid.Name
                    PopulateGlobalsGrid()
                    CType(_globalGrid(e.Position.Row, e.Position.Column), Cells.Real.ColumnHeader).SortMode = GridSortMode.None
                Case _localGrid.Name
                    PopulateLocalsGrid()
                    CType(_localGrid(e.Position.Row, e.Position.Column), Cells.Real.ColumnHeader).SortMode = GridSortMode.None
                Case _constantGrid.Name
                    PopulateConstantsGrid()
                    CType(_constantGrid(e.Position.Row, e.Position.Column), Cells.Real.ColumnHeader).SortMode = GridSortMode.None
                Case _perSetGrid.Name
                    PopulatePerSetGrid()
                    CType(_perSetGrid(e.Position.Row, e.Position.Column), Cells.Real.ColumnHeader).SortMode = GridSortMode.None
            End Select
        Catch exc As Exception
            OnException(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Parses the edited text and writes it into the fitVariable slot of the edited curve's set id,
    ''' found from the curve name in row 0. Example: row 3, column headed "B" whose id is 1, writes
    ''' _fitArguments(1).fitVariable(1). Columns with the same set id read that slot, so the refresh
    ''' below shows the value in all of them. On bad input the edit is cancelled and the timer
    ''' reports it.
    ''' </summary>
    Private Sub OnPerSetCellEndEdit(ByVal sender As Object, ByVal e As PositionCancelEventArgs)
        Dim col As ColumnInfo
        Dim tempPos As Position
        Dim rowInGrid As Integer = _ARGUMENT_PER_SET_ROW + 1
        Dim doubleCellValue As Double
        Dim fitArg As FitArgument

        tempPos = e.Position
        'Validate input.
        If StringToDouble(e.Cell.GetDisplayText(e.Position), doubleCellValue) Then
            fitArg = _fitArguments(e.Position.Row - rowInGrid)
            fitArg.fitVariable(GetPerSetID(_perSetGrid(0, e.Position.Column).DisplayText)) = doubleCellValue
            _fitArguments(e.Position.Row - rowInGrid) = fitArg

            'If an other fit variable has the same set id then update that fit variable as well.
            For Each col In _perSetGrid.Columns
                If Not _perSetGrid(1, col.Index) Is Nothing AndAlso Not _perSetGrid(1, e.Position.Column) Is Nothing Then
                    If e.Position.Column <> col.Index Then
                        If _perSetGrid(1, col.Index).DisplayText = _perSetGrid(1, e.Position.Column).DisplayText Then
                            fitArg = _fitArguments(e.Position.Row - rowInGrid)
                            fitArg.fitVariable(GetPerSetID(_perSetGrid(0, e.Position.Column).DisplayText)) = doubleCellValue
                            _fitArguments(e.Position.Row - rowInGrid) = fitArg
                        End If
                    End If
                End If
            Next
        Else
            ' The message is shown from the timer tick, after the grid has finished the cancelled
            ' edit; the position and cell are kept for restarting it.
            _validateTimer.Enabled = True
            _editedPos = e.Position
            _editedCell = e.Cell
            e.Cancel = True
            Exit Sub
        End If
        ' Synthetic header click at row 0 of the edited column rebuilds the grid; the new cell at
        ' the saved position then gets focus.
        Me.OnHeaderClick(e.Grid, New PositionEventArgs(New Position(0, e.Position.Column), _perSetGrid(0, e.Position.Column)))
        _perSetGrid(tempPos.Row, tempPos.Column).Focus()

    End Sub

    ''' <summary>
    ''' Serves the global, local and constant grids. Grid row minus 1 is the argument index and grid
    ''' column minus 1 is the value index, so local row 2 column 3 writes
    ''' _fitArguments(1).fitVariable(2). Valid text is rewritten as the parsed number's default
    ''' ToString.
    ''' </summary>
    Private Sub OnCellEndEdit(ByVal sender As Object, ByVal e As PositionCancelEventArgs)
        Try


            Dim fitArg As FitArgument
            Dim rowInGrid As Integer
            Dim doubleCellValue As Double

            rowInGrid = _ARGUMENT_PER_SET_ROW
            'Validate input.
            If StringToDouble(e.Cell.GetDisplayText(e.Position), doubleCellValue) Then
                e.Cell.SetValue(e.Position, doubleCellValue.ToString())

                fitArg = _fitArguments(e.Position.Row - rowInGrid)
                fitArg.fitVariable(e.Position.Column - _ARGUMENT_START_VALUE_COLUMN) = doubleCellValue
                _fitArguments(e.Position.Row - rowInGrid) = fitArg
            Else
                _validateTimer.Enabled = True
                _editedPos = e.Position
                _editedCell = e.Cell
                e.Cancel = True
            End If
        Catch exc As Exception
            OnException(exc)
        End Try
    End Sub
    ''' <summary>
    ''' Turns the combo text back into the enum; unknown text makes Enum.Parse throw, which goes to
    ''' OnException. The grid row is passed as is; UpdateForScopeChange subtracts 1.
    ''' </summary>
    Private Sub OnScopeEndEdit(ByVal sender As Object, ByVal e As PositionCancelEventArgs)
        Try
            Dim fitType As rmathif.FitArgument.FitArgumentType = DirectCast([Enum].Parse(GetType(rmathif.FitArgument.FitArgumentType), CStr(e.Cell.GetValue(e.Position))), rmathif.FitArgument.FitArgumentType)
            UpdateForScopeChange(e.Position.Row, fitType)
        Catch exc As Exception
            OnException(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Reentrancy guard shared by both ValueChanged handlers. A ValueChanged raised while a
    ''' forwarded end-edit is running returns at once instead of starting another.
    ''' </summary>
    Dim called As Boolean
    ''' <summary>
    ''' Commits values as they change by forwarding to the end-edit handler with a new
    ''' PositionCancelEventArgs; any Cancel set on it is dropped.
    ''' </summary>
    Private Sub OnValueChanged(ByVal sender As Object, ByVal e As PositionEventArgs)
        If called Then Return
        called = True
        OnCellEndEdit(sender, New PositionCancelEventArgs(e.Position, e.Cell))
        called = False
    End Sub

    Private Sub OnPerSetValueChanged(ByVal sender As Object, ByVal e As PositionEventArgs)
        If called Then Return
        called = True
        OnPerSetCellEndEdit(sender, New PositionCancelEventArgs(e.Position, e.Cell))
        called = False
    End Sub

    ''' <summary>
    ''' Resizes the argument's fitVariable for its new type. Global gets one slot and local or
    ''' constant one per visible curve, filled from GetFitArgument when it returns True, otherwise
    ''' with the current first value (2.5 switched to local with three curves gives [2.5, 2.5,
    ''' 2.5]). Per set either starts set 0 for all curves or copies the slot count of another
    ''' per-set argument.
    ''' </summary>
    Private Sub UpdateForScopeChange(ByVal row As Integer, ByVal fitType As rmathif.FitArgument.FitArgumentType)
        Dim curve As Curve
        Dim fitArg As FitArgument
        Dim oldFitArg As New FitArgument
        Dim i As Integer
        Dim tempDouble As Double
        Dim tempArrayDouble As Double()
        Dim j As Integer

        fitArg = _fitArguments(row - 1)
        'Set the new argument type.
        fitArg.argumentType = fitType

        Select Case fitArg.argumentType

            Case rmathif.FitArgument.FitArgumentType.global
                ReDim tempArrayDouble(0)
                'Try to get old values.
                If _kineticsItem.GetFitArgument(_kineticsItem.FitModel, fitArg.name, rmathif.FitArgument.FitArgumentType.global, oldFitArg) Then
                    tempArrayDouble(0) = oldFitArg.fitVariable(0)
                    'Use the first value as a new value.
                Else
                    tempArrayDouble(0) = fitArg.fitVariable(0)
                End If
                fitArg.fitVariable = tempArrayDouble

            Case rmathif.FitArgument.FitArgumentType.local
                ReDim tempArrayDouble(_visibleCurves.Count - 1)
                'Try to get old values.
                If _kineticsItem.GetFitArgument(_kineticsItem.FitModel, fitArg.name, rmathif.FitArgument.FitArgumentType.local, oldFitArg) Then
                    tempArrayDouble = oldFitArg.fitVariable
                Else
                    For i = 0 To _visibleCurves.Count - 1
                        tempArrayDouble(i) = fitArg.fitVariable(0)
                    Next
                End If
                fitArg.fitVariable = tempArrayDouble

            Case rmathif.FitArgument.FitArgumentType.constant
                ReDim tempArrayDouble(_visibleCurves.Count - 1)
                'Try to get old values.
                If _kineticsItem.GetFitArgument(_kineticsItem.FitModel, fitArg.name, rmathif.FitArgument.FitArgumentType.constant, oldFitArg) Then
                    tempArrayDouble = oldFitArg.fitVariable
                Else
                    For j = 0 To _visibleCurves.Count - 1
                        tempArrayDouble(j) = fitArg.fitVariable(0)
                    Next
                End If
                fitArg.fitVariable = tempArrayDouble

            Case rmathif.FitArgument.FitArgumentType.perSet
                ' _perSetExists reflects the last rebuild, before this change. With no per-set
                ' argument yet, every curve goes into set 0 and the argument keeps its first value
                ' only.
                If Not _perSetExists Then

                    For Each curve In _visibleCurves
                        AddPersetId(curve.Name, 0)
                    Next
                    'Remove the other values.
                    ReDim tempArrayDouble(0)
                    tempArrayDouble(0) = fitArg.fitVariable(0)
                    fitArg.fitVariable = tempArrayDouble

                Else
                    ' Copies the length of the first other per-set argument found, filling every
                    ' slot with this argument's first value. All per-set arrays are indexed by the
                    ' same ids, so they must have the same length.
                    For Each oldFitArg In _fitArguments
                        If oldFitArg.argumentType = rmathif.FitArgument.FitArgumentType.perSet AndAlso Not oldFitArg.name = fitArg.name Then
                            tempDouble = fitArg.fitVariable(0)
                            ReDim tempArrayDouble(oldFitArg.fitVariable.Length - 1)
                            For i = 0 To tempArrayDouble.Length - 1
                                tempArrayDouble(i) = tempDouble
                            Next
                            fitArg.fitVariable = tempArrayDouble
                            Exit For
                        End If
                    Next
                End If
        End Select
        ' Written back before the rebuild, since every grid reads _fitArguments.
        _fitArguments(row - 1) = fitArg
        Me.PopulateGrids(False)
    End Sub

#End Region

#Region " Button event handler "

    ''' <summary>
    ''' Entering any other grid drops the per-set selection and _selectedColumns, so Define set acts
    ''' only on columns selected after returning to the per-set grid.
    ''' </summary>
    Private Sub _grid_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles _scopeGrid.Enter, _globalGrid.Enter, _localGrid.Enter, _constantGrid.Enter
        Try
            _perSetGrid.Selection.Clear()
            _selectedColumns = New ArrayList
        Catch exc As Exception
            OnException(exc)
        End Try
    End Sub

    'Add a persetid to the selected per set.
    Private Sub _createSetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _createSetButton.Click
        ' Puts the selected curve columns into a new set with id _nextSetId. It appends one slot
        ' per per-set argument, seeded from the first selected column, then closes gaps in the id
        ' numbering. Example: ids [0,2,3] become [0,1,2], and the per-set arrays are trimmed to
        ' length 3.
        Dim error1 As Boolean = False
        Dim record As Boolean = True
        Dim recordedColumn As Integer
        Dim setId As Integer
        Dim curveName As String
        Dim tempHash As New Hashtable
        Dim existingPerSetId As ArrayList = New ArrayList
        Dim maxSetIdInActualSet As Integer = Integer.MinValue
        Dim maxSetIdInAllSets As Integer = Integer.MinValue
        Dim emptySetId As Boolean = False
        Dim newColumn As Boolean = True
        Dim selectedColumns As String
        Dim fitArg As FitArgument

        Try
            ' AndAlso binds tighter than OrElse, so this is "nothing selected, or only the name
            ' column selected".
            If _perSetGrid.Selection.SelectedColumns.Length = 0 OrElse _perSetGrid.Selection.SelectedColumns.Length = 1 AndAlso _perSetGrid.Selection.SelectedColumns(0).Index = 0 Then
                MsgBox("At least one curve column must be selected to create a set.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            Dim col As ColumnInfo
            For Each col In _perSetGrid.Selection.SelectedColumns
                ' Column 0 holds argument names and is skipped. The first curve column met is
                ' recorded as the source of the new set's start values.
                If col.Index > 0 Then
                    curveName = _perSetGrid(0, col.Index).Value.ToString()
                    AddPersetId(curveName, _nextSetId)
                    error1 = True
                    If record Then
                        recordedColumn = col.Index
                        record = False
                    End If
                End If
            Next

            'Update the fit variables for the new set.
            For i As Integer = _ARGUMENT_PER_SET_ROW + 1 To _perSetGrid.Rows.Count - 1
                ' Only per-set arguments have cells in curve columns, so only their arrays grow by
                ' one slot here. Row i maps to argument i-2.
                If Not _perSetGrid(i, recordedColumn) Is Nothing Then
                    ReDim Preserve _fitArguments(i - (_ARGUMENT_PER_SET_ROW + 1)).fitVariable(_fitArguments(i - (_ARGUMENT_PER_SET_ROW + 1)).fitVariable.Length)
                    _fitArguments(i - (_ARGUMENT_PER_SET_ROW + 1)).fitVariable(_fitArguments(i - (_ARGUMENT_PER_SET_ROW + 1)).fitVariable.Length - 1) = StringToDouble(_perSetGrid(i, recordedColumn).DisplayText)
                End If
            Next
            selectedColumns = ""
            For Each setId In _perSetIDHash.Values
                If Not existingPerSetId.Contains(setId) Then
                    existingPerSetId.Add(setId)
                    selectedColumns = selectedColumns & " " & setId.ToString()
                End If

                If setId > maxSetIdInActualSet Then
                    maxSetIdInActualSet = setId
                End If
            Next

            ' Sorted ascending so that RemoveAt(0) at the end of each pass keeps the smallest
            ' unhandled id at index 0 as setId counts up.
            existingPerSetId.Sort()
            'Remove empty fit variables in all fit arguments of the perSet kind.
            For setId = 0 To maxSetIdInActualSet
                ' If set id is empty.
                If existingPerSetId.Count > 0 AndAlso Not existingPerSetId.Contains(setId) Then
                    ' Remove the set id from all fit arguments.

                    For Each fitArg In _fitArguments

                        If fitArg.argumentType = rmathif.FitArgument.FitArgumentType.perSet Then

                            ' Remove from fit variable.
                            fitArg.fitVariable(setId) = fitArg.fitVariable(CInt(existingPerSetId(0)))

                        End If
                    Next

                    'Remove from curve id list.
                    Dim curve As Curve
                    For Each curve In _visibleCurves
                        If GetPerSetID(curve.Name) = CInt(existingPerSetId(0)) Then
                            AddPersetId(curve.Name, setId)
                            maxSetIdInAllSets = setId
                        End If
                    Next
                End If
                If existingPerSetId.Count > 0 Then
                    existingPerSetId.RemoveAt(0)
                End If
            Next

            'Remove all fit variables above the max set of columns.
            If maxSetIdInAllSets <> Integer.MinValue Then
                For setId = 0 To _fitArguments.Length - 1
                    If _fitArguments(setId).argumentType = rmathif.FitArgument.FitArgumentType.perSet Then
                        ReDim Preserve _fitArguments(setId).fitVariable(maxSetIdInAllSets)
                    End If
                Next
            End If

            ' Without gaps setId holds the value one past the For loop's end, max + 1; ids [0,1]
            ' give 2. After renumbering, the next id follows the highest id used.
            If maxSetIdInAllSets = Integer.MinValue Then
                _nextSetId = setId
            Else
                _nextSetId = maxSetIdInAllSets + 1
            End If

            ' The rebuild also runs CheckFitVariablesAndCurveIDs, which compacts ids and arrays
            ' again.
            PopulatePerSetGrid()
        Catch exc As Exception
            OnException(exc)
        End Try
    End Sub

    'Reset fit arguments to the original values when the model was chosen.
    'Fit arguments are reset even if the model was changed.
    Private Sub _resetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _resetButton.Click
        Try
            ' Replaces the working copy with the model's defaults and empties the id table, so
            ' every curve reads as set 0 until new sets are defined. The item is still untouched
            ' until OK.
            If MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TraceDrawer") = MsgBoxResult.Yes Then
                _fitArguments = _kineticsItem.CopyFitArguments(_kineticsItem.GetDefaultFitValues(_kineticsItem.FitModel))
                _perSetIDHash = New Hashtable
                PopulateGrids(True)
            End If
        Catch exc As Exception
            OnException(exc)
        End Try
    End Sub

    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        Try
            ' Hide ends the modal ShowDialog; the designer also makes this the form's
            ' CancelButton, so Escape goes through here.
            _dialogResult = DialogResult.Cancel
            Me.Hide()
        Catch exc As Exception
            OnException(exc)
        End Try
    End Sub

    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Try
            Dim showMsg As Boolean = True
            Dim row, column As Integer
            Dim hasPerset As Boolean


            ' hasPerset becomes True when the grid has curve columns and some argument row has no
            ' cell in column 1.
            For row = _ARGUMENT_PER_SET_ROW + 1 To _perSetGrid.RowsCount - 1
                If _perSetGrid.ColumnsCount > 1 AndAlso _perSetGrid(row, 1) Is Nothing Then
                    hasPerset = True
                    Exit For
                End If
            Next

            If hasPerset Then
                ' In that case every column must carry a set id header in row 1. A curve missing
                ' from the id table leaves that cell empty and keeps the dialog open.
                For column = 1 To _perSetGrid.ColumnsCount - 1
                    If _perSetGrid(_ARGUMENT_CURVE_NAME_ROW + 1, column) Is Nothing Then
                        showMsg = False
                    End If
                Next
            End If

            If Not showMsg Then
                MsgBox("All curves must have an per set id." + vbLf + "Please update the per set table. ", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            _okButtonClicked = True
            _dialogResult = DialogResult.OK
            Me.DialogResult = DialogResult.OK
        Catch exc As Exception
            OnException(exc)
        End Try
    End Sub

#End Region

#Region " Validation "

    ''' <summary>
    ''' Set by the end-edit handlers when text fails to parse, and read by the timer tick to restart
    ''' that edit.
    ''' </summary>
    Private _editedPos As Position
    Private _editedCell As Cells.ICellVirtual

    ''' <summary>
    ''' The designer gives the timer a 10 ms interval. Switching it off first makes each failed edit
    ''' show the message once. Editing then restarts at the saved cell with its current text, so the
    ''' user can correct it.
    ''' </summary>
    Private Sub _validateTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _validateTimer.Tick
        Try
            _validateTimer.Enabled = False
            MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
            'http://www.codeproject.com/macro/Macro_Item_Bug_Report.asp?FAQTitle=Why%20a%20Cell%20takes%20the%20focus%20on%20MsgBox%20or%20Dialog&amp;FAQUrl=Cell_Takes_Focus_on_MessageBox.html
            _editedCell.StartEdit(_editedPos, _editedCell.GetDisplayText(_editedPos))

        Catch exc As Exception
            OnException(exc)
        End Try
    End Sub

#End Region

#Region " Resize "
    ''' <summary>
    ''' Stacks the five grids with 8 pixel gaps, each label at its grid's top and each description
    ''' 16 pixels lower. Every grid gets 112 plus a share of the height difference. Example: height
    ''' 776 gives (776-726)/5 = 10, so each grid is 122 high. Height 600 gives CInt(-126/4) = -32
    ''' (banker's rounding), so each grid is 80 high.
    ''' </summary>
    Private Sub FitDialog_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        Dim resizeAmount As Integer
        Dim staticDim As Integer

        staticDim = 112
        Try
            resizeAmount = Me.Height - 726
            If Me.Height > 644 Then
                resizeAmount = CInt(resizeAmount / 5)
            Else
                resizeAmount = CInt(resizeAmount / 4)
            End If

            _scopeGrid.Top = 32
            _scopeGrid.Height = staticDim + resizeAmount
            _globalLabel.Top = _scopeGrid.Top + _scopeGrid.Height + 8
            _globalDescLabel.Top = _globalLabel.Top + 16
            _globalGrid.Top = _scopeGrid.Top + _scopeGrid.Height + 8
            _globalGrid.Height = staticDim + resizeAmount

            _localLabel.Top = _globalGrid.Top + _globalGrid.Height + 8
            _localDescLabel.Top = _localLabel.Top + 16
            _localGrid.Top = _globalGrid.Top + _globalGrid.Height + 8
            _localGrid.Height = staticDim + resizeAmount

            _constantLabel.Top = _localGrid.Top + _localGrid.Height + 8
            _constantDescLabel.Top = _constantLabel.Top + 16
            _constantGrid.Top = _localGrid.Top + _localGrid.Height + 8
            _constantGrid.Height = staticDim + resizeAmount

            _perSetLabel.Top = _constantGrid.Top + _constantGrid.Height + 8
            _perSetDescLabel.Top = _perSetLabel.Top + 16
            _perSetGrid.Top = _constantGrid.Top + _constantGrid.Height + 8
            ' The per-set grid's height is changed only above 644, and then it is 24 taller than
            ' the others.
            If Me.Height > 644 Then
                _perSetGrid.Height = staticDim + 24 + resizeAmount
            End If
        Catch exc As Exception
            OnException(exc)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Any close that did not come from the OK button reports Cancel, so ShowDialog skips the
    ''' commit.
    ''' </summary>
    Private Sub FitDialog_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If _okButtonClicked = False Then
            _dialogResult = DialogResult.Cancel
        End If
    End Sub

End Class
