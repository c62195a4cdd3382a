Option Strict On

Imports System.Data
Imports System.Collections
Imports Microsoft.VisualBasic.Interaction
Imports System.ComponentModel

Imports SourceGrid2
Imports SourceGrid2.Cells
Imports SourceLibrary.ComponentModel.Validator
Imports SourceGrid2.Cells.Real

Imports rmathif.FitArgument

''' <summary>
''' Works on copies of a kinetics item's fit arguments and per-set ids, and writes them back only
''' when the dialog ends with OK. Every grid is rebuilt from _fitArguments whenever a value or a
''' scope changes. Scope grid rows map to argument index row-1, and so do the global, local and
''' constant grids. Per-set grid rows map to index row-2.
''' </summary>
Public Class ReversedFitDialog

#Region " Windows Form Designer generated code "

#Region " Internal global variables "
    ''' <summary>
    ''' Source of the fit arguments, model, defaults and per-set ids; it is only written to in
    ''' ShowDialog after OK.
    ''' </summary>
    Dim _reversedKineticsItem As ReversedKinetics

    ''' <summary>
    ''' Returned by ShowDialog in place of the base form's result; set by the OK and Cancel handlers
    ''' and forced to Cancel on Closing unless OK was pressed.
    ''' </summary>
    Private _dialogResult As DialogResult
    ''' <summary>
    ''' Working set of arguments edited by every grid; scope decides the length of each fitVariable:
    ''' 1 for Global, one per visible curve for Local and Constant, one per set id for PerSet.
    ''' </summary>
    Private _fitArguments() As rmathif.FitArgument
    ''' <summary>
    ''' Maps curve name to set id; a PerSet argument's value for a curve is fitVariable(set id of
    ''' that curve).
    ''' </summary>
    Private _perSetIDHash As Hashtable
    ''' <summary>
    ''' Id handed to the next set made with the Define set button; PopulatePerSetGrid keeps it above
    ''' every id it shows and resets it to 1 when no PerSet argument exists.
    ''' </summary>
    Private _nextSetId As Integer
    ''' <summary>
    ''' Lets the Closing handler tell an OK close from any other close.
    ''' </summary>
    Private _okButtonClicked As Boolean
    ''' <summary>
    ''' Column order of the local, constant and per-set grids follows this list, so fitVariable(i)
    ''' of a Local or Constant argument belongs to curve i.
    ''' </summary>
    Private _visibleCurves As ArrayList
    ''' <summary>
    ''' Recomputed by every PopulatePerSetGrid; UpdateForScopeChange reads it to know whether
    ''' another argument already has the PerSet scope.
    ''' </summary>
    Private _perSetExists As Boolean
    ''' <summary>
    ''' One behavior instance per grid is shared by all its cells, so handlers are attached once in
    ''' AddHandlers and detached once in RemoveHandlers.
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
    ''' Per-set column indexes picked through header mouse-down with Shift or Ctrl;
    ''' OnPerSetHeaderClick applies them to the grid selection.
    ''' </summary>
    Private _selectedColumns As New ArrayList
    ''' <summary>
    ''' Cell and position of a rejected non-numeric entry, kept so the timer tick can reopen the
    ''' editor after the message box.
    ''' </summary>
    Private _editedCell As ICellVirtual
    Private _editedPos As Position
#End Region

    ''' <summary>
    ''' Header text of per-set grid row 1, the row that shows each curve's set id.
    ''' </summary>
    Private Const _ARGUMENT_SET_ID As String = "Set ID"

    Private Const _ARGUMENT_NAME As String = "Argument name"
    Private Const _ARGUMENT_TYPE As String = "Fit type"
    Private Const _ARGUMENT_START_VALUE As String = "Start value"

    ''' <summary>
    ''' Column 1 holds the type in the scope grid and the start value in the global grid, so both
    ''' constants share that index.
    ''' </summary>
    Private Const _ARGUMENT_NAME_COLUMN As Integer = 0
    Private Const _ARGUMENT_TYPE_COLUMN As Integer = 1
    Private Const _ARGUMENT_START_VALUE_COLUMN As Integer = 1

    ''' <summary>
    ''' Per-set grid layout: row 0 has curve names, row 1 set ids, and argument rows start at 2.
    ''' </summary>
    Private Const _ARGUMENT_CURVE_NAME_ROW As Integer = 0
    Private Const _ARGUMENT_PER_SET_ROW As Integer = 1

    ''' <summary>
    ''' Builds only the controls; the public constructor chains here and adds the item.
    ''' </summary>
    Private Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Sub New(ByVal kineticsItem As ReversedKinetics)
        Me.New()

        'Add any initialization after the InitializeComponent() call

        _reversedKineticsItem = kineticsItem

        ' Fails at construction so ShowDialog can copy the arguments without a null check.
        If _reversedKineticsItem.FitArguments Is Nothing Then
            Throw New KineticException(KineticException.KineticExceptionType.FitArgumentsMissing)
        End If

    End Sub

#End Region

#Region " Show Dialog "
    ''' <summary>
    ''' Copies the item's state, builds the grids, shows the form modally, then commits only on OK
    ''' and always detaches the grid handlers.
    ''' </summary>
    Overloads Function ShowDialog(ByVal parent As System.Windows.Forms.Form) As DialogResult
        Dim _perSetIDEntry As DictionaryEntry

        ' The dialog edits only what CopyFitArguments returns and a clone of the id table; the
        ' clone is shallow, but its keys are strings and its values boxed integers, so edits to it
        ' don't reach the item's table.
        _fitArguments = _reversedKineticsItem.CopyFitArguments(_reversedKineticsItem.FitArguments)
        _perSetIDHash = CType(_reversedKineticsItem.PerSetIds.Clone, Hashtable)
        _visibleCurves = _reversedKineticsItem.VisibleCurves(True)
        _okButtonClicked = False
        _dialogResult = Windows.Forms.DialogResult.Cancel
        Initialize()

        ' Keeps a tall dialog on screen; the Resize handler then shrinks the grids to fit the new
        ' height.
        If Me.Height > System.Windows.Forms.Screen.FromControl(Me).WorkingArea.Height Then
            Me.Height = System.Windows.Forms.Screen.FromControl(Me).WorkingArea.Height
            Me.Top = 0
        End If

        ' Blocks until the form is hidden or closed; the base result is ignored because
        ' _dialogResult carries the outcome.
        MyBase.ShowDialog(parent)

        If _dialogResult = Windows.Forms.DialogResult.OK Then
            _reversedKineticsItem.FitArguments = _fitArguments

            ' Pushes each curve's set id into the item through its own AddPersetId.
            Dim _perSetIDHashEnumerator As IDictionaryEnumerator = _perSetIDHash.GetEnumerator()
            While _perSetIDHashEnumerator.MoveNext()
                _perSetIDEntry = CType(_perSetIDHashEnumerator.Current, DictionaryEntry)
                _reversedKineticsItem.AddPersetId(CStr(_perSetIDEntry.Key), CInt(_perSetIDEntry.Value))
            End While

        End If

        ' Paired with AddHandlers in Initialize, so a repeated ShowDialog has one subscription per
        ' event and the behaviors stop calling this form once it ends.
        RemoveHandlers()

        Return _dialogResult

    End Function
#End Region

#Region " Initialize "
    ''' <summary>
    ''' Order matters: layout first, then grid settings and handlers, then contents built from
    ''' _fitArguments.
    ''' </summary>
    Private Sub Initialize()
        FitDialog_Resize(Me, New System.EventArgs)
        _modelLabel.Text = "Using model: " & _reversedKineticsItem.FitModel.ToString
        InitlializeGrids()
        PopulateGrids(True)

        ' A finalized item can be viewed and edited here, but its changes can't be committed.
        _okButton.Enabled = Not _reversedKineticsItem.Finalized
    End Sub

    ''' <summary>
    ''' The per-set grid keeps its designer focus style and selects whole columns, several at once,
    ''' so a set is picked by curve columns.
    ''' </summary>
    Private Sub InitlializeGrids()
        _scopeGrid.FocusStyle = SourceGrid2.FocusStyle.RemoveFocusCellOnLeave Or SourceGrid2.FocusStyle.RemoveSelectionOnLeave
        _globalGrid.FocusStyle = SourceGrid2.FocusStyle.RemoveFocusCellOnLeave Or SourceGrid2.FocusStyle.RemoveSelectionOnLeave
        _localGrid.FocusStyle = SourceGrid2.FocusStyle.RemoveFocusCellOnLeave Or SourceGrid2.FocusStyle.RemoveSelectionOnLeave
        _constantGrid.FocusStyle = SourceGrid2.FocusStyle.RemoveFocusCellOnLeave Or SourceGrid2.FocusStyle.RemoveSelectionOnLeave

        _perSetGrid.Selection.SelectionMode = SourceGrid2.GridSelectionMode.Column
        _perSetGrid.Selection.EnableMultiSelection = True

        AddHandlers()
    End Sub
#End Region

#Region " Add/Remove handlers "
    ''' <summary>
    ''' Global, local and constant grids share one end-edit handler because all three map row-1 to
    ''' the argument and column-1 to the value index; the per-set grid has its own handlers because
    ''' its values are indexed by set id.
    ''' </summary>
    Private Sub AddHandlers()
        AddHandler _scopeHeaderEvent.Click, AddressOf OnHeaderClick
        AddHandler _scopeCustomEvent.EditEnded, AddressOf OnScopeEndEdit

        AddHandler _globalheaderEvent.Click, AddressOf OnHeaderClick
        AddHandler _globalcustomEvent.EditEnded, AddressOf OnCellEndEdit
        AddHandler _globalcustomEvent.ValueChanged, AddressOf OnValueChanged

        AddHandler _localsheaderEvent.Click, AddressOf OnHeaderClick
        AddHandler _localscustomEvent.EditEnded, AddressOf OnCellEndEdit
        AddHandler _localscustomEvent.ValueChanged, AddressOf OnValueChanged

        AddHandler _constantheaderEvent.Click, AddressOf OnHeaderClick
        AddHandler _constantcustomEvent.EditEnded, AddressOf OnCellEndEdit
        AddHandler _constantcustomEvent.ValueChanged, AddressOf OnValueChanged

        AddHandler _perSetheaderEvent.Click, AddressOf OnPerSetHeaderClick
        AddHandler _perSetheaderEvent.MouseDown, AddressOf OnPerSetHeaderMouseDown
        AddHandler _perSetcustomEvent.EditEnded, AddressOf OnPerSetCellEndEdit
        AddHandler _perSetcustomEvent.ValueChanged, AddressOf OnPerSetValueChanged
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler _scopeHeaderEvent.Click, AddressOf OnHeaderClick
        RemoveHandler _scopeCustomEvent.EditEnded, AddressOf OnScopeEndEdit

        RemoveHandler _globalheaderEvent.Click, AddressOf OnHeaderClick
        RemoveHandler _globalcustomEvent.EditEnded, AddressOf OnCellEndEdit
        RemoveHandler _globalcustomEvent.ValueChanged, AddressOf OnValueChanged

        RemoveHandler _localsheaderEvent.Click, AddressOf OnHeaderClick
        RemoveHandler _localscustomEvent.EditEnded, AddressOf OnCellEndEdit
        RemoveHandler _localscustomEvent.ValueChanged, AddressOf OnValueChanged

        RemoveHandler _constantheaderEvent.Click, AddressOf OnHeaderClick
        RemoveHandler _constantcustomEvent.EditEnded, AddressOf OnCellEndEdit
        RemoveHandler _constantcustomEvent.ValueChanged, AddressOf OnValueChanged

        RemoveHandler _perSetheaderEvent.Click, AddressOf OnPerSetHeaderClick
        RemoveHandler _perSetheaderEvent.MouseDown, AddressOf OnPerSetHeaderMouseDown
        RemoveHandler _perSetcustomEvent.EditEnded, AddressOf OnPerSetCellEndEdit
        RemoveHandler _perSetcustomEvent.ValueChanged, AddressOf OnPerSetValueChanged
    End Sub
#End Region

#Region " Populate grids "

    ''' <summary>
    ''' UpdateForScopeChange passes False so the scope cell being edited is not replaced while its
    ''' edit ends.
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
    ''' Lists each argument with a combo of FitArgumentType names; OnScopeEndEdit parses the chosen
    ''' name back to the enum.
    ''' </summary>
    Private Sub PopulateScopeGrid()
        ' One combo editor serves every type cell; its settings are set inside the loop but apply
        ' to all cells that use it.
        Dim _fitTypeModel As New SourceGrid2.DataModels.EditorComboBox(GetType(String), System.Enum.GetNames(GetType(FitArgumentType)), True)
        Dim _cell As ColumnHeader

        _scopeGrid.ColumnsCount = 2

        ' One header row plus one row per argument, e.g. 3 arguments give 4 rows.
        _scopeGrid.RowsCount = _fitArguments.Length + 1

        _cell = New ColumnHeader(_ARGUMENT_NAME)
        _cell.Behaviors.Add(_scopeHeaderEvent)
        _scopeGrid(0, 0) = _cell

        _cell = New ColumnHeader(_ARGUMENT_TYPE)
        _cell.Behaviors.Add(_scopeHeaderEvent)
        _scopeGrid(0, 1) = _cell

        For index As Integer = 0 To _fitArguments.Length - 1
            'name
            _scopeGrid(index + 1, 0) = New Cell(_fitArguments(index).name, GetType(String))
            ' Name cells can't be selected and are greyed, so focus only lands on editable cells.
            _scopeGrid(index + 1, 0).Behaviors.Add(New SourceGrid2.BehaviorModels.Unselectable)
            CType(_scopeGrid(index + 1, 0), Real.Cell).BackColor = Color.FromKnownColor(KnownColor.Control)

            'type
            _scopeGrid(index + 1, 1) = New Cell(_fitArguments(index).argumentType.ToString)
            _scopeGrid(index + 1, 1).DataModel = _fitTypeModel
            _fitTypeModel.AllowStringConversion = False
            _fitTypeModel.EditableMode = SourceGrid2.EditableMode.Focus Or SourceGrid2.EditableMode.F2Key
            _scopeGrid(index + 1, 1).Behaviors.Add(_scopeCustomEvent)

        Next 'next index
        _scopeGrid.AutoSizeAll()

    End Sub

    ''' <summary>
    ''' Rebuilds the global grid: Redim(0, 0) drops all old cells, and only Global arguments get a
    ''' value cell, holding fitVariable(0).
    ''' </summary>
    Private Sub PopulateGlobalsGrid()
        Dim _cell As ColumnHeader
        Dim _fitValue As String

        _globalGrid.Redim(0, 0)

        _globalGrid.ColumnsCount = 2

        _globalGrid.RowsCount = _fitArguments.Length + 1

        _cell = New ColumnHeader(_ARGUMENT_NAME)
        _cell.Behaviors.Add(_globalheaderEvent)
        _globalGrid(0, 0) = _cell

        _cell = New ColumnHeader(_ARGUMENT_START_VALUE)
        _cell.Behaviors.Add(_globalheaderEvent)
        _globalGrid(0, 1) = _cell

        For index As Integer = 0 To _fitArguments.Length - 1
            'name
            _globalGrid(index + 1, 0) = New Cell(_fitArguments(index).name, GetType(String))
            _globalGrid(index + 1, 0).Behaviors.Add(New SourceGrid2.BehaviorModels.Unselectable)
            CType(_globalGrid(index + 1, 0), Real.Cell).BackColor = Color.FromKnownColor(KnownColor.Control)

            'start value
            If _fitArguments(index).argumentType = FitArgumentType.Global Then
                ' Format is chosen per argument name, with both formats taken from
                ' Global._preferences.
                If ReversedKinetics.UseScientificNotation(_fitArguments(index).name) Then
                    _fitValue = _fitArguments(index).fitVariable(0).ToString(Global._preferences.NumberFormatScientific)
                Else
                    _fitValue = _fitArguments(index).fitVariable(0).ToString(Global._preferences.NumberFormat)
                End If

                _globalGrid(index + 1, 1) = New Cell(_fitValue, GetType(String))
                _globalGrid(index + 1, 1).Behaviors.Add(_globalcustomEvent)
            End If
        Next 'next index
        _globalGrid.AutoSizeAll()

    End Sub

    ''' <summary>
    ''' Rebuilds the local grid; curve columns are added only as Local arguments need them, so the
    ''' grid has no value columns when no argument is Local.
    ''' </summary>
    Private Sub PopulateLocalsGrid()
        Dim _column As Integer
        Dim _cell As ColumnHeader
        Dim _fitValue As String

        _localGrid.Redim(0, 0)

        _localGrid.ColumnsCount = 1

        _localGrid.RowsCount = _fitArguments.Length + 1

        _cell = New ColumnHeader(_ARGUMENT_NAME)
        _cell.Behaviors.Add(_localsheaderEvent)
        _localGrid(0, 0) = _cell

        For index As Integer = 0 To _fitArguments.Length - 1

            'name
            _localGrid(index + 1, 0) = New Cell(_fitArguments(index).name, GetType(String))
            _localGrid(index + 1, 0).Behaviors.Add(New SourceGrid2.BehaviorModels.Unselectable)
            CType(_localGrid(index + 1, 0), Real.Cell).BackColor = Color.FromKnownColor(KnownColor.Control)

            'Start value
            If _fitArguments(index).argumentType = FitArgumentType.Local Then
                ' fitVariable must not be longer than _visibleCurves, since Item(innerIndex)
                ' throws when the index is past the list.
                For innerIndex As Integer = 0 To _fitArguments(index).fitVariable.Length - 1
                    ' A column is reused when it exists and its header already names this curve,
                    ' e.g. a second Local argument reuses the columns the first one made; AndAlso
                    ' keeps the header from being read when the column doesn't exist yet.
                    If _localGrid.ColumnsCount >= innerIndex + 2 AndAlso _localGrid(0, innerIndex + 1).DisplayText.Equals( _
                        CType(_visibleCurves.Item(innerIndex), Curve).Name) Then
                        _column = innerIndex + 1
                    Else
                        _localGrid.ColumnsCount += 1
                        _cell = New ColumnHeader(CType(_visibleCurves.Item(innerIndex), Curve).Name)
                        _cell.Behaviors.Add(_localsheaderEvent)
                        _localGrid(0, _localGrid.ColumnsCount - 1) = _cell
                        _column = _localGrid.ColumnsCount - 1
                    End If
                    If ReversedKinetics.UseScientificNotation(_fitArguments(index).name) Then
                        _fitValue = _fitArguments(index).fitVariable(innerIndex).ToString(Global._preferences.NumberFormatScientific)
                    Else
                        _fitValue = _fitArguments(index).fitVariable(innerIndex).ToString(Global._preferences.NumberFormat)
                    End If
                    ' Column c holds fitVariable(c-1), the mapping OnCellEndEdit relies on when
                    ' writing an edit back.
                    _localGrid(index + 1, _column) = New Cell(_fitValue, GetType(String))
                    _localGrid(index + 1, _column).Behaviors.Add(_localscustomEvent)
                Next 'next innerIndex
            End If
        Next 'next index

        _localGrid.AutoSizeAll()
    End Sub

    ''' <summary>
    ''' Rebuilds the constant grid in the same way as the local grid, but for Constant arguments.
    ''' </summary>
    Private Sub PopulateConstantsGrid()
        Dim _column As Integer
        Dim _cell As ColumnHeader
        Dim _fitValue As String

        _constantGrid.Redim(0, 0)

        _constantGrid.ColumnsCount = 1

        _constantGrid.RowsCount = _fitArguments.Length + 1

        _cell = New ColumnHeader(_ARGUMENT_NAME)
        _cell.Behaviors.Add(_constantheaderEvent)
        _constantGrid(0, 0) = _cell

        For index As Integer = 0 To _fitArguments.Length - 1

            'name
            _constantGrid(index + 1, 0) = New Cell(_fitArguments(index).name, GetType(String))
            _constantGrid(index + 1, 0).Behaviors.Add(New SourceGrid2.BehaviorModels.Unselectable)
            CType(_constantGrid(index + 1, 0), Real.Cell).BackColor = Color.FromKnownColor(KnownColor.Control)

            'start value
            If _fitArguments(index).argumentType = FitArgumentType.Constant Then
                For innerIndex As Integer = 0 To _fitArguments(index).fitVariable.Length - 1
                    If _constantGrid.ColumnsCount >= innerIndex + 2 AndAlso _constantGrid(0, innerIndex + 1).DisplayText.Equals( _
                        CType(_visibleCurves.Item(innerIndex), Curve).Name) Then
                        _column = innerIndex + 1
                    Else
                        _constantGrid.ColumnsCount += 1
                        _cell = New ColumnHeader(CType(_visibleCurves.Item(innerIndex), Curve).Name)
                        _cell.Behaviors.Add(_constantheaderEvent)
                        _constantGrid(0, _constantGrid.ColumnsCount - 1) = _cell
                        _column = _constantGrid.ColumnsCount - 1
                    End If
                    If ReversedKinetics.UseScientificNotation(_fitArguments(index).name) Then
                        _fitValue = _fitArguments(index).fitVariable(innerIndex).ToString(Global._preferences.NumberFormatScientific)
                    Else
                        _fitValue = _fitArguments(index).fitVariable(innerIndex).ToString(Global._preferences.NumberFormat)
                    End If
                    _constantGrid(index + 1, _column) = New Cell(_fitValue, GetType(String))
                    _constantGrid(index + 1, _column).Behaviors.Add(_constantcustomEvent)
                Next 'next innerIndex
            End If

        Next 'next row index

        _constantGrid.AutoSizeAll()
    End Sub

    ''' <summary>
    ''' Rebuilds the per-set grid; each curve column shows fitVariable(set id of that curve), so
    ''' every curve of one set shows the same value.
    ''' </summary>
    Private Sub PopulatePerSetGrid()
        Dim _column As Integer
        Dim _curve As Curve
        Dim _cell As ColumnHeader
        Dim _fitValue As String
        Dim _setId As Integer
        Dim _selectedColumnsIndexes As New ArrayList
        ' Redim discards the selection, so the selected column indexes are saved first and
        ' re-applied at the end.
        For Each _selectedColumn As SourceGrid2.ColumnInfo In _perSetGrid.Selection.SelectedColumns
            _selectedColumnsIndexes.Add(_selectedColumn.Index)
        Next

        _perSetExists = False
        _perSetGrid.Redim(0, 0)
        _perSetGrid.Selection.SelectionMode = SourceGrid2.GridSelectionMode.Column

        _perSetGrid.ColumnsCount = 1

        ' Two header rows, curve names and set ids, plus one row per argument.
        _perSetGrid.RowsCount = _fitArguments.Length + 2

        _cell = New ColumnHeader(_ARGUMENT_NAME)
        _cell.Behaviors.Add(_perSetheaderEvent)
        _perSetGrid(_ARGUMENT_CURVE_NAME_ROW, 0) = _cell

        _cell = New ColumnHeader(_ARGUMENT_SET_ID)
        _cell.Behaviors.Add(_perSetheaderEvent)
        _perSetGrid(_ARGUMENT_PER_SET_ROW, 0) = _cell

        For index As Integer = 0 To _fitArguments.Length - 1
            'name
            _perSetGrid(index + 2, 0) = New Cell(_fitArguments(index).name, GetType(String))
            CType(_perSetGrid(index + 2, 0), Real.Cell).BackColor = Color.FromKnownColor(KnownColor.Control)

            'start value
            If _fitArguments(index).argumentType = FitArgumentType.PerSet Then
                _perSetExists = True
                ' Runs before values are read, so fitVariable has one slot for every set id in use
                ' and no slot that no curve uses.
                CheckFitVariablesAndCurveIDs(_fitArguments(index))
                _column = 0
                For Each _curve In _visibleCurves
                    ' Columns are reused only once an earlier PerSet argument has built all curve
                    ' columns; otherwise each curve appends a column, and _column counts up with
                    ' the curve.
                    If _perSetGrid.ColumnsCount >= _visibleCurves.Count + 1 AndAlso _perSetGrid(0, _column + 1).DisplayText.Equals(_curve.Name) Then
                        _column = _column + 1
                    Else

                        _perSetGrid.ColumnsCount += 1
                        _cell = New ColumnHeader(_curve.Name)
                        _cell.Behaviors.Add(_perSetheaderEvent)
                        _perSetGrid(0, _perSetGrid.ColumnsCount - 1) = _cell
                        _column = _perSetGrid.ColumnsCount - 1
                    End If
                    If ReversedKinetics.UseScientificNotation(_fitArguments(index).name) Then
                        ' GetPerSetID gives 0 for a curve missing from the table, so such a curve
                        ' reads slot 0.
                        _fitValue = _fitArguments(index).fitVariable(GetPerSetID(_curve.Name)).ToString(Global._preferences.NumberFormatScientific)
                    Else
                        _fitValue = _fitArguments(index).fitVariable(GetPerSetID(_curve.Name)).ToString(Global._preferences.NumberFormat)
                    End If
                    _perSetGrid(index + 2, _column) = New Cell(_fitValue, GetType(String))
                    _perSetGrid(index + 2, _column).Behaviors.Add(_perSetcustomEvent)

                    'set id
                    If _perSetIDHash.ContainsKey(_curve.Name) Then
                        _setId = GetPerSetID(_curve.Name)
                        ' E.g. shown ids 0 and 2 raise _nextSetId to at least 3.
                        If _nextSetId <= _setId Then
                            _nextSetId = _setId + 1
                        End If
                        _cell = New ColumnHeader(_setId.ToString)
                        _cell.Behaviors.Add(_perSetheaderEvent)
                        _perSetGrid(_ARGUMENT_PER_SET_ROW, _column) = _cell
                    End If
                Next 'next _curve
            End If

        Next '_next index

        If _perSetExists Then
            _createSetButton.Enabled = True
        Else
            _createSetButton.Enabled = False
            ' With no PerSet argument left, all set ids are dropped and numbering starts again at
            ' 1.
            ClearPerSetIDs()
            _nextSetId = 1
        End If

        _perSetGrid.AutoSizeAll()

        _perSetGrid.Selection.Clear()

        For Each _column In _selectedColumnsIndexes
            ' Each saved column is selected again as a full-height range.
            _perSetGrid.Selection.AddRange(New Range(0, _column, _perSetGrid.Rows.Count - 1, _column))
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Makes fitVariable match the set ids used by visible curves: it grows to cover the highest
    ''' id, with new slots at 0, then removes every slot no curve uses, shifts later slots down and
    ''' lowers the ids above it. E.g. curve ids {0, 2} with 3 slots: slot 1 goes, the array becomes
    ''' [v0, v2], and id 2 becomes 1.
    ''' </summary>
    Private Sub CheckFitVariablesAndCurveIDs(ByRef fitArg As rmathif.FitArgument)
        Dim _localId As Integer
        Dim _curve As Curve
        Dim _setID As Integer
        Dim _currentSetIDs As New ArrayList
        Dim _toBeRemoved As New ArrayList
        Dim _removeCurveID As Boolean = False

        For Each _curve In _visibleCurves
            _setID = GetPerSetID(_curve.Name)
            If Not _currentSetIDs.Contains(_setID) Then _currentSetIDs.Add(_setID)
            If _setID > fitArg.fitVariable.Length - 1 Then
                ReDim Preserve fitArg.fitVariable(_setID)
            End If

        Next

        ' The unused ids are collected in descending order before anything is shifted.
        For _id As Integer = fitArg.fitVariable.Length - 1 To 0 Step -1
            If Not _currentSetIDs.Contains(_id) Then
                _toBeRemoved.Add(_id)
                _removeCurveID = True
            End If
        Next

        If _removeCurveID Then

            For Each _setID In _toBeRemoved

                For _index As Integer = _setID To fitArg.fitVariable.Length - 2
                    fitArg.fitVariable(_index) = fitArg.fitVariable(_index + 1)
                Next
                ReDim Preserve fitArg.fitVariable(fitArg.fitVariable.Length - 2)
                For _arg As Integer = 0 To _fitArguments.Length - 1
                    If _fitArguments(_arg).argumentType = FitArgumentType.PerSet AndAlso Not _fitArguments(_arg).name = fitArg.name AndAlso _setID < _fitArguments(_arg).fitVariable.Length Then
                        For _index As Integer = _setID To _fitArguments(_arg).fitVariable.Length - 2
                            _fitArguments(_arg).fitVariable(_index) = _fitArguments(_arg).fitVariable(_index + 1)
                        Next
                        ReDim Preserve _fitArguments(_arg).fitVariable(_fitArguments(_arg).fitVariable.Length - 2)
                    End If
                Next

                'change all set ids greater than one memorezed to be removed
                For Each _curve In _visibleCurves
                    _localId = GetPerSetID(_curve.Name)
                    If _localId > _setID Then AddPersetId(_curve.Name, _localId - 1)
                Next

            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaces an existing entry, since Hashtable.Add throws on a key that is already present.
    ''' </summary>
    Private Sub AddPersetId(ByVal curveName As String, ByVal id As Integer)
        If _perSetIDHash.ContainsKey(curveName) Then
            _perSetIDHash.Remove(curveName)
        End If
        _perSetIDHash.Add(curveName, id)
    End Sub

    Private Sub ClearPerSetIDs()
        _perSetIDHash = New Hashtable
    End Sub

    ''' <summary>
    ''' A missing key gives Nothing, which converts to 0.
    ''' </summary>
    Private Function GetPerSetID(ByVal curveName As String) As Integer
        Return CType(_perSetIDHash.Item(curveName), Integer)
    End Function

    ''' <summary>
    ''' Keeps _selectedColumns in step with header clicks: Shift selects a range from the anchor
    ''' column, Ctrl alone toggles one column, and a plain click selects only the clicked column.
    ''' The static i is the anchor, kept across calls.
    ''' </summary>
    Private Sub OnPerSetHeaderMouseDown(ByVal sender As Object, ByVal e As SourceGrid2.PositionMouseEventArgs)
        Static i As Integer
        Try
            If (System.Windows.Forms.Control.ModifierKeys And System.Windows.Forms.Keys.Shift) = System.Windows.Forms.Keys.Shift Then
                ' Comparing an Integer with Nothing compares with 0, so an anchor of 0, the name
                ' column, counts as unset; the anchor then becomes the last tracked column, or the
                ' clicked one when none is tracked.
                If i = Nothing Then
                    If _selectedColumns.Count = Nothing Then
                        i = e.Position.Column
                    Else
                        i = CInt(_selectedColumns.Item(_selectedColumns.Count - 1))
                    End If
                End If

                Dim _stepValue As Integer

                ' The step follows the click direction, e.g. anchor 2 and click 5 give 2, 3, 4, 5,
                ' while a click on 1 gives 2, 1.
                If i > e.Position.Column Then
                    _stepValue = -1
                Else
                    _stepValue = 1
                End If

                Dim _column As Integer
                _selectedColumns.Clear()

                For _column = i To e.Position.Column Step _stepValue
                    _selectedColumns.Add(_column)
                Next

            ElseIf System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.Control Then

                If _selectedColumns.Contains(e.Position.Column) Then
                    _selectedColumns.Remove(e.Position.Column)
                Else
                    _selectedColumns.Add(e.Position.Column)
                End If
            Else
                _selectedColumns.Clear()
                _selectedColumns.Add(e.Position.Column)
            End If

            ' Every click moves the anchor, so the next Shift click measures from here.
            i = e.Position.Column
        Catch _ex As Exception
            OnException(_ex)
        End Try
    End Sub

#Region " Event handlers "
    ''' <summary>
    ''' Runs after the mouse-down handler has updated _selectedColumns. It rebuilds the grid, turns
    ''' off sorting on the clicked header, then selects the tracked columns; only those not already
    ''' selected after the rebuild stay in the list.
    ''' </summary>
    Private Sub OnPerSetHeaderClick(ByVal sender As Object, ByVal e As SourceGrid2.PositionEventArgs)
        Dim _currentIndex As Integer
        Dim _newSelectedColumnsIndex As New ArrayList
        Try
            PopulatePerSetGrid()

            CType(_perSetGrid(e.Position.Row, e.Position.Column), ColumnHeader).SortMode = SourceGrid2.GridSortMode.None

            For Each _currentIndex In _selectedColumns
                If Not _perSetGrid.Columns(_currentIndex).Select Then _newSelectedColumnsIndex.Add(_currentIndex)
                _perSetGrid.Columns(_currentIndex).Select = True
            Next
            _selectedColumns = _newSelectedColumnsIndex

        Catch _ex As Exception
            OnException(_ex)
        End Try

    End Sub

    ''' <summary>
    ''' OnCellEndEdit writes the cell back with SetValue, which can raise ValueChanged again; the
    ''' called flag cuts that loop to one pass.
    ''' </summary>
    Private Sub OnValueChanged(ByVal sender As Object, ByVal e As SourceGrid2.PositionEventArgs)
        If called Then Return
        called = True
        OnCellEndEdit(sender, New PositionCancelEventArgs(e.Position, e.Cell))
        called = False
    End Sub

    ''' <summary>
    ''' Same guard for the per-set grid, whose end-edit handler rebuilds the grid.
    ''' </summary>
    Private Sub OnPerSetValueChanged(ByVal sender As Object, ByVal e As SourceGrid2.PositionEventArgs)
        If called Then Return
        called = True
        OnPerSetCellEndEdit(sender, New PositionCancelEventArgs(e.Position, e.Cell))
        called = False
    End Sub

    ''' <summary>
    ''' Shared by both ValueChanged handlers, so one guarded call also blocks the other handler
    ''' until it returns.
    ''' </summary>
    Private called As Boolean
    ''' <summary>
    ''' Rebuilds the grid whose name matches the event from _fitArguments, then turns off sorting on
    ''' the header at the same position in the new cells. OnPerSetCellEndEdit also calls it to
    ''' refresh the per-set grid.
    ''' </summary>
    Private Sub OnHeaderClick(ByVal sender As Object, ByVal e As SourceGrid2.PositionEventArgs)
        Try
            If e.Grid Is Nothing Then Return
            Select Case e.Grid.Name
                Case _scopeGrid.Name
                    PopulateScopeGrid()
                    CType(_scopeGrid(e.Position.Row, e.Position.Column), ColumnHeader).SortMode = SourceGrid2.GridSortMode.None
                Case _globalGrid.Name
                    PopulateGlobalsGrid()
                    CType(_globalGrid(e.Position.Row, e.Position.Column), ColumnHeader).SortMode = SourceGrid2.GridSortMode.None
                Case _localGrid.Name
                    PopulateLocalsGrid()
                    CType(_localGrid(e.Position.Row, e.Position.Column), ColumnHeader).SortMode = SourceGrid2.GridSortMode.None
                Case _constantGrid.Name
                    PopulateConstantsGrid()
                    CType(_constantGrid(e.Position.Row, e.Position.Column), ColumnHeader).SortMode = SourceGrid2.GridSortMode.None
                Case _perSetGrid.Name
                    PopulatePerSetGrid()
                    CType(_perSetGrid(e.Position.Row, e.Position.Column), ColumnHeader).SortMode = SourceGrid2.GridSortMode.None
            End Select
        Catch _ex As Exception
            OnException(_ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes an edited per-set value into fitVariable(set id of the column's curve), then rebuilds
    ''' the grid so every curve of that set shows it. E.g. curves A and B in set 1: entering 2.5
    ''' under A sets fitVariable(1) to 2.5, and B shows 2.5 after the refresh.
    ''' </summary>
    Private Sub OnPerSetCellEndEdit(ByVal sender As Object, ByVal e As SourceGrid2.PositionCancelEventArgs)
        Dim _currentColumn As SourceGrid2.ColumnInfo
        Dim _position As Position = e.Position

        Dim _argument As rmathif.FitArgument
        Dim _offset As Integer = 2

        Dim _newPerSetValue As Double

        ' Non-numeric text cancels the edit and starts the timer, so the message box and the
        ' reopened editor come after this event returns.
        If Global.StringToDouble(e.Cell.GetDisplayText(e.Position), _newPerSetValue) Then

            'First update the current item
            _argument = _fitArguments(e.Position.Row - _offset)
            _argument.fitVariable(GetPerSetID(_perSetGrid(0, e.Position.Column).DisplayText)) = _newPerSetValue
            _fitArguments(e.Position.Row - _offset) = _argument

            'First update the each per set column from this set
            For Each _currentColumn In _perSetGrid.Columns
                If _perSetGrid(1, _currentColumn.Index) IsNot Nothing AndAlso _
                    _perSetGrid(1, e.Position.Column) IsNot Nothing AndAlso _
                    e.Position.Column <> _currentColumn.Index AndAlso _
                    _perSetGrid(1, _currentColumn.Index).DisplayText = _perSetGrid(1, e.Position.Column).DisplayText Then

                    _argument = _fitArguments(e.Position.Row - _offset)
                    _argument.fitVariable(GetPerSetID(_perSetGrid(0, e.Position.Column).DisplayText)) = _newPerSetValue
                    _fitArguments(e.Position.Row - _offset) = _argument
                End If
            Next
        Else
            _validateTimer.Enabled = True
            _editedPos = e.Position
            _editedCell = e.Cell
            e.Cancel = True
            Return
        End If

        ' The rebuild replaces every cell, so the new cell at the saved position gets focus.
        OnHeaderClick(e.Grid, New SourceGrid2.PositionEventArgs(New Position(0, e.Position.Column), _perSetGrid(0, e.Position.Column)))
        _perSetGrid(_position.Row, _position.Column).Focus()
    End Sub

    ''' <summary>
    ''' Writes a global, local or constant edit back: row-1 picks the argument and column-1 the
    ''' value slot, e.g. local grid row 3, column 2 sets _fitArguments(2).fitVariable(1).
    ''' </summary>
    Private Sub OnCellEndEdit(ByVal sender As Object, ByVal e As SourceGrid2.PositionCancelEventArgs)
        Dim _argument As rmathif.FitArgument
        Dim _offset As Integer = 1

        Dim _newValue As Double

        Try
            If Global.StringToDouble(e.Cell.GetDisplayText(e.Position), _newValue) Then
                ' The cell is rewritten with the parsed number's default ToString text.
                e.Cell.SetValue(e.Position, _newValue.ToString)
                _argument = _fitArguments(e.Position.Row - _offset)
                _argument.fitVariable(e.Position.Column - 1) = CDbl(_newValue)
                _fitArguments(e.Position.Row - _offset) = _argument
            Else
                ' Cancels the bad edit and lets the timer show the message and reopen the editor.
                _validateTimer.Enabled = True
                _editedPos = e.Position
                _editedCell = e.Cell
                e.Cancel = True
            End If

        Catch _ex As Exception

            OnException(_ex)

        End Try
    End Sub

    ''' <summary>
    ''' The combo holds enum names, so Enum.Parse turns the text back into the scope; any parse
    ''' failure goes to OnException.
    ''' </summary>
    Private Sub OnScopeEndEdit(ByVal sender As Object, ByVal e As SourceGrid2.PositionCancelEventArgs)
        Dim _type As rmathif.FitArgument.FitArgumentType
        Try
            _type = CType(System.Enum.Parse(GetType(rmathif.FitArgument.FitArgumentType), CStr(e.Cell.GetValue(e.Position))), rmathif.FitArgument.FitArgumentType)
            UpdateForScopeChange(e.Position.Row, _type)
        Catch _ex As Exception
            OnException(_ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changes an argument's scope and reshapes fitVariable to match, then rebuilds every grid but
    ''' the scope grid whose combo is still ending its edit.
    ''' </summary>
    Private Sub UpdateForScopeChange(ByVal row As Integer, ByVal fitType As rmathif.FitArgument.FitArgumentType)
        Dim _prevFitArgAdded As New rmathif.FitArgument
        Dim _currentArg As rmathif.FitArgument = _fitArguments(row - 1)
        _currentArg.argumentType = fitType

        Select Case _currentArg.argumentType

            Case rmathif.FitArgument.FitArgumentType.Global
                Dim _fitValue(0) As Double
                ' A value stored for this model, name and scope is preferred; otherwise the
                ' argument keeps its first value.
                If _reversedKineticsItem.GetFitArgument(_reversedKineticsItem.FitModel, _currentArg.name, FitArgumentType.Global, _prevFitArgAdded) Then
                    _fitValue(0) = _prevFitArgAdded.fitVariable(0)
                Else
                    _fitValue(0) = _currentArg.fitVariable(0)
                End If
                _currentArg.fitVariable = _fitValue

            Case rmathif.FitArgument.FitArgumentType.Local

                ' One slot per visible curve. Without a stored value, the first value is copied to
                ' every curve, e.g. 0.5 with 3 curves gives [0.5, 0.5, 0.5]; a stored array is
                ' taken at its own length.
                Dim _fitValue(_visibleCurves.Count - 1) As Double
                Dim _index As Integer

                If _reversedKineticsItem.GetFitArgument(_reversedKineticsItem.FitModel, _currentArg.name, FitArgumentType.Local, _prevFitArgAdded) Then
                    _fitValue = _prevFitArgAdded.fitVariable
                Else
                    For _index = 0 To _visibleCurves.Count - 1
                        _fitValue(_index) = _currentArg.fitVariable(0)
                    Next
                End If
                _currentArg.fitVariable = _fitValue

            Case rmathif.FitArgument.FitArgumentType.Constant
                Dim _fitValue(_visibleCurves.Count - 1) As Double
                Dim _index As Integer

                If _reversedKineticsItem.GetFitArgument(_reversedKineticsItem.FitModel, _currentArg.name, FitArgumentType.Constant, _prevFitArgAdded) Then
                    _fitValue = _prevFitArgAdded.fitVariable
                Else
                    For _index = 0 To _visibleCurves.Count - 1
                        _fitValue(_index) = _currentArg.fitVariable(0)
                    Next
                End If
                _currentArg.fitVariable = _fitValue

            Case rmathif.FitArgument.FitArgumentType.PerSet

                Dim _tmpfitArg As rmathif.FitArgument

                ' _perSetExists still reflects the grid built before this change, so it says
                ' whether another argument already has the PerSet scope.
                If Not _perSetExists Then
                    'first argument wit scople perSet to be created
                    'create setIDs for all curves in hash table
                    For Each _currentCurve As Curve In _visibleCurves
                        ' The first PerSet argument puts every visible curve in set 0 with one
                        ' slot.
                        AddPersetId(_currentCurve.Name, 0)
                    Next
                    Dim _fitValue(0) As Double
                    _fitValue(0) = _currentArg.fitVariable(0)
                    _currentArg.fitVariable = _fitValue

                Else
                    'some perSet argument exists, lets search for it
                    For Each _tmpfitArg In _fitArguments
                        ' The argument being changed is skipped by name, so it copies its slot
                        ' count from another PerSet argument, with the start value in every slot.
                        If _tmpfitArg.argumentType = FitArgumentType.PerSet AndAlso _tmpfitArg.name <> _currentArg.name Then
                            Dim _startValue As Double
                            _startValue = _currentArg.fitVariable(0) 'get start value from current fit argument

                            'creata an fitArray according to the length of the fitVariable array of existing perSet argument
                            Dim _fitValue(_tmpfitArg.fitVariable.Length - 1) As Double
                            'populate array with start value
                            For _index As Integer = 0 To _fitValue.Length - 1
                                _fitValue(_index) = _startValue
                            Next
                            'update the current fit argument with the new fit array
                            _currentArg.fitVariable = _fitValue
                            Exit For 'terminate at first found perSet
                        End If
                    Next 'next _tmpfitArg

                End If
        End Select
        _fitArguments(row - 1) = _currentArg

        PopulateGrids(False)
    End Sub

    ''' <summary>
    ''' Entering any other grid clears the per-set selection and the tracked columns, so Define set
    ''' works only on a fresh selection.
    ''' </summary>
    Private Sub _grid_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles _globalGrid.Enter, _localGrid.Enter, _constantGrid.Enter, _scopeGrid.Enter
        Try
            _perSetGrid.Selection.Clear()
            _selectedColumns = New ArrayList
        Catch _ex As Exception
            OnException(_ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Moves the selected curves into a new set and gives every PerSet argument a slot for it, then
    ''' renumbers the ids to 0..n-1 without gaps and shrinks the arrays to match. E.g. A in set 0
    ''' and B in set 1 with [v0, v1]; defining A alone as set 2 yields B in 0, A in 1 and [v1, vA].
    ''' </summary>
    Private Sub _createSetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _createSetButton.Click
        Dim _added As Boolean = False
        Dim _nextArgIndex As Boolean = True
        Dim _nextArgCount As Integer
        Dim _curve As Curve
        Dim _key As String
        Dim _perSetIDHashtable As New Hashtable
        Dim _perSetIdArray As New ArrayList
        Dim _minCurvePerSetId As Integer = Int32.MinValue
        Dim _maxCurvePerSetId As Integer = Int32.MinValue
        Dim _newSetSelected As Boolean = False
        Dim _addArgument As Boolean = True

        Dim _perSetIdMessage As String
        Dim _localId As Integer

        Try

            ' Column 0 holds argument names, so a selection of only that column has no curve in
            ' it.
            If _perSetGrid.Selection.SelectedColumns.Length = 0 OrElse _
                (_perSetGrid.Selection.SelectedColumns.Length = 1 AndAlso _
                _perSetGrid.Selection.SelectedColumns(0).Index = 0) Then
                MsgBox("At least one curve column must be selected to create a set.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            'examine if the curve is already registered per set id
            For Each _selectedColumn As SourceGrid2.ColumnInfo In _perSetGrid.Selection.SelectedColumns()
                If _selectedColumn.Index > 0 Then
                    _key = _perSetGrid(0, _selectedColumn.Index).Value.ToString
                    AddPersetId(_key, _nextSetId)
                    _added = True
                    ' The first curve column in the selection supplies the start values of the new
                    ' set.
                    If _nextArgIndex Then
                        _nextArgCount = _selectedColumn.Index
                        _nextArgIndex = False
                    End If
                End If
            Next

            ' Only PerSet rows have cells in curve columns, so each PerSet argument gets one
            ' appended slot holding the value that curve showed.
            For _index As Integer = 2 To _perSetGrid.Rows.Count - 1
                If _perSetGrid(_index, _nextArgCount) IsNot Nothing Then
                    ReDim Preserve _fitArguments(_index - 2).fitVariable(_fitArguments(_index - 2).fitVariable.Length)
                    _fitArguments(_index - 2).fitVariable(_fitArguments(_index - 2).fitVariable.Length - 1) = Global.StringToDouble(_perSetGrid(_index, _nextArgCount).DisplayText)
                End If
            Next

            _perSetIdMessage = ""
            'create index range array
            For Each _localId In _perSetIDHash.Values
                If Not _perSetIdArray.Contains(_localId) Then
                    _perSetIdArray.Add(_localId)
                    _perSetIdMessage = _perSetIdMessage & " " & _localId.ToString
                End If
                If _localId > _maxCurvePerSetId Then
                    _maxCurvePerSetId = _localId
                End If
            Next
            _perSetIdArray.Sort()
            ' Walks ids 0..max. The sorted list loses its front at each step, so its front is the
            ' smallest id not yet placed; when id k is unused, that front id's slot and curves
            ' move to k.
            For _localId = 0 To _maxCurvePerSetId
                If _perSetIdArray.Count > 0 AndAlso Not _perSetIdArray.Contains(_localId) Then
                    'we must remove array element with index localId
                    For Each _currentArg As rmathif.FitArgument In _fitArguments
                        'remeber to remove array element with setID on all perset fit arguments
                        If _currentArg.argumentType = FitArgumentType.PerSet Then
                            ' The loop variable shares the fitVariable array with the stored
                            ' argument, so this write lands in _fitArguments.
                            _currentArg.fitVariable(_localId) = _currentArg.fitVariable(CType(_perSetIdArray(0), Integer))
                        End If
                    Next 'end For

                    For Each _curve In _visibleCurves
                        If GetPerSetID(_curve.Name) = CType(_perSetIdArray(0), Integer) Then
                            AddPersetId(_curve.Name, _localId)
                            _minCurvePerSetId = _localId
                        End If
                    Next 'next _curve
                End If
                If _perSetIdArray.Count > 0 Then
                    _perSetIdArray.RemoveAt(0)
                End If
            Next 'next _index

            ' Renumbering left the highest id at _minCurvePerSetId, so every PerSet array is cut
            ' to that many plus one slots.
            If _minCurvePerSetId <> Int32.MinValue Then
                For _localId = 0 To _fitArguments.Length - 1
                    If _fitArguments(_localId).argumentType = FitArgumentType.PerSet Then
                        ReDim Preserve _fitArguments(_localId).fitVariable(CInt(_minCurvePerSetId))
                    End If
                Next
            End If

            ' Without renumbering the walk ends one past the highest id, e.g. ids {0, 1} leave
            ' _localId at 2, the next free id.
            If _minCurvePerSetId = Int32.MinValue Then
                _nextSetId = _localId
            Else
                _nextSetId = _minCurvePerSetId + 1
            End If

            PopulatePerSetGrid()

        Catch _ex As Exception
            OnException(_ex)
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, replaces the working arguments with the model's defaults and clears all
    ''' set ids; the item is still untouched until OK.
    ''' </summary>
    Private Sub _resetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _resetButton.Click
        Try
            If MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TraceDrawer") = MsgBoxResult.Yes Then
                _fitArguments = _reversedKineticsItem.CopyFitArguments(_reversedKineticsItem.GetDefaultFitValues(_reversedKineticsItem.FitModel))
                _perSetIDHash = New Hashtable
                PopulateGrids(True)
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hide ends the modal ShowDialog, which then returns Cancel.
    ''' </summary>
    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        Try
            _dialogResult = DialogResult.Cancel
            Me.Hide()

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refuses OK while a curve column has no set id. The check runs only when the per-set grid has
    ''' curve columns and some argument row has no cell in the first of them.
    ''' </summary>
    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim allCurvesHaveSetId As Boolean = True
        Dim emptyCellFound As Boolean

        Try

            For _index As Integer = 2 To _perSetGrid.RowsCount - 1
                'check if perSetgrid is not populated
                If _perSetGrid.ColumnsCount > 1 AndAlso _
                    _perSetGrid(_index, 1) Is Nothing Then
                    emptyCellFound = True
                    Exit For
                End If
            Next
            If emptyCellFound Then
                For _index As Integer = 1 To _perSetGrid.ColumnsCount - 1
                    If _perSetGrid(1, _index) Is Nothing Then
                        allCurvesHaveSetId = False
                    End If
                Next

            End If
            If Not allCurvesHaveSetId Then
                MsgBox("All curves must have an per set id." & vbLf & "Please update the per set table. ", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            _okButtonClicked = True
            _dialogResult = DialogResult.OK
            Me.DialogResult = DialogResult.OK

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disabled first, so the tick fires once per rejected edit; the editor reopens on the stored
    ''' cell with its current text.
    ''' </summary>
    Private Sub _validateTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _validateTimer.Tick
        Try
            _validateTimer.Enabled = False
            MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
            _editedCell.StartEdit(_editedPos, _editedCell.GetDisplayText(_editedPos))
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stacks the five grids with 8-pixel gaps and splits the height beyond 726 equally among them.
    ''' E.g. height 826 gives 100/5 = 20, so grids 132 high and per-set 156. Height 600 gives
    ''' CInt(-126/4) = -32 and grids 80 high, with the per-set height left as it was.
    ''' </summary>
    Private Sub FitDialog_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Dim _incrementFromPerSet As Integer
        Dim _basicScopeGridHeight As Integer = 112
        Try
            _incrementFromPerSet = Me.Height - 726

            If Me.Height > 644 Then
                _incrementFromPerSet = CInt(_incrementFromPerSet / 5)
            Else
                _incrementFromPerSet = CInt(_incrementFromPerSet / 4)
            End If

            'scope stuff
            _scopeGrid.Top = 32
            _scopeGrid.Height = _basicScopeGridHeight + _incrementFromPerSet

            'model stuff
            _globalLabel.Top = _scopeGrid.Top + _scopeGrid.Height + 8
            _globalDescLabel.Top = _globalLabel.Top + 16

            _globalGrid.Top = _scopeGrid.Top + _scopeGrid.Height + 8
            _globalGrid.Height = _basicScopeGridHeight + _incrementFromPerSet

            _localLabel.Top = _globalGrid.Top + _globalGrid.Height + 8
            _localDescLabel.Top = _localLabel.Top + 16
            _localGrid.Top = _globalGrid.Top + _globalGrid.Height + 8
            _localGrid.Height = _basicScopeGridHeight + _incrementFromPerSet

            _constantLabel.Top = _localGrid.Top + _localGrid.Height + 8
            _constantDescLabel.Top = _constantLabel.Top + 16
            _constantGrid.Top = _localGrid.Top + _localGrid.Height + 8
            _constantGrid.Height = _basicScopeGridHeight + _incrementFromPerSet

            _perSetLabel.Top = _constantGrid.Top + _constantGrid.Height + 8
            _perSetDescLabel.Top = _perSetLabel.Top + 16
            _perSetGrid.Top = _constantGrid.Top + _constantGrid.Height + 8

            If Me.Height > 644 Then
                _perSetGrid.Height = _basicScopeGridHeight + 24 + _incrementFromPerSet
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A close that didn't follow the OK button makes the result Cancel, so nothing is written
    ''' back.
    ''' </summary>
    Private Sub FitDialog_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not _okButtonClicked Then _dialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

End Class
