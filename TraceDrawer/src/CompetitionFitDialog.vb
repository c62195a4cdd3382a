Imports System.ComponentModel
Imports rmathif
Imports SourceGrid2
Imports SourceGrid2.Cells
Imports SourceGrid2.Cells.Real
Imports SourceGrid2.BehaviorModels
Imports SourceGrid2.DataModels

''' <summary>
''' Modal editor for the fit arguments of one KineticsCompetition. ShowDialog copies the item's
''' arguments and per-set ids, every grid edit changes only those copies, and the copies are written
''' back only when the dialog ends with OK. Each of the five grids is rebuilt from _fitArguments
''' after a change, so the grids hold no state of their own; row i+1 (row i+2 in the per-set grid)
''' always shows _fitArguments(i), and the end-edit handlers rely on that mapping.
''' </summary>
Public Class CompetitionFitDialog
   Inherits Form

   ''' <summary>
   ''' Source of the arguments, per-set ids, visible curves and defaults; it is only written to at
   ''' the end of ShowDialog, and only after OK.
   ''' </summary>
   Private _kineticsItem As KineticsCompetition
   ''' <summary>
   ''' Result returned by ShowDialog; set by the OK and Cancel handlers and forced to Cancel on
   ''' closing unless OK was clicked. The value from MyBase.ShowDialog is ignored.
   ''' </summary>
   Private _dialogResult As DialogResult
   ''' <summary>
   ''' Working copy of the fit arguments. fitVariable holds one slot for Global, one per visible
   ''' curve for Local and Constant, and one per set id for PerSet arguments.
   ''' </summary>
   Private _fitArguments() As FitArgument
   ''' <summary>
   ''' Maps a curve name to its set id, and that id is the index into fitVariable of every PerSet
   ''' argument. Curves in the same set therefore share one value.
   ''' </summary>
   Private _perSetIDHash As Hashtable
   ''' <summary>
   ''' Id given to the next set made with the Define set button. PopulatePerSetGrid raises it to at
   ''' least the largest id shown plus one, and resets it to 1 when no argument is PerSet.
   ''' </summary>
   Private _nextSetId As Integer
   ''' <summary>
   ''' Lets the Closing handler tell an OK exit from any other way of closing the form.
   ''' </summary>
   Private _okButtonClicked As Boolean

   ''' <summary>
   ''' Curves in display order. For Local and Constant arguments, fitVariable(j) belongs to the
   ''' curve at position j and is shown in grid column j+1.
   ''' </summary>
   Private _visibleCurves As ArrayList
   ''' <summary>
   ''' Recomputed on every PopulatePerSetGrid. OnScopeEndEdit reads it to decide whether a new
   ''' PerSet argument must seed set ids or copy the layout of an existing one.
   ''' </summary>
   Private _perSetExists As Boolean
   'behaviors
   Private _scopeCustomEvent As New CustomEvents()
   ''' <summary>
   ''' Each CustomEvents instance is attached to every header cell or value cell of one grid, so a
   ''' single AddHandler on it covers all those cells.
   ''' </summary>
   Private _scopeHeaderEvent As New CustomEvents()

   Private _globalcustomEvent As New CustomEvents()
   Private _globalheaderEvent As New CustomEvents()

   Private _localscustomEvent As New CustomEvents()
   Private _localsheaderEvent As New CustomEvents()

   Private _constantcustomEvent As New CustomEvents()
   Private _constantheaderEvent As New CustomEvents()

   Private _perSetcustomEvent As New CustomEvents()
   Private _perSetheaderEvent As New CustomEvents()


   ''' <summary>
   ''' Column indexes picked in the per-set header with plain, Shift or Ctrl clicks.
   ''' OnPerSetHeaderClick re-applies them after the grid is rebuilt.
   ''' </summary>
   Private _selectedColumns As New ArrayList
   ''' <summary>
   ''' Cell and position of an edit rejected as non-numeric, kept until _validateTimer_Tick restarts
   ''' the edit there.
   ''' </summary>
   Private _editedCell As SourceGrid2.Cells.ICellVirtual
   Private _editedPos As SourceGrid2.Position

   ''' <summary>
   ''' Header captions and fixed positions. In the per-set grid, row 0 holds curve names, row 1
   ''' holds set ids and the arguments start at row 2.
   ''' </summary>
   Private Const _ARGUMENT_SET_ID = "Set ID"
   Private Const _ARGUMENT_NAME = "Argument name"
   Private Const _ARGUMENT_TYPE = "Fit type"
   Private Const _ARGUMENT_START_VALUE = "Start value"
   Private Const _ARGUMENT_NAME_COLUMN = 0
   Private Const _ARGUMENT_TYPE_COLUMN = 1
   Private Const _ARGUMENT_START_VALUE_COLUMN = 1
   Private Const _ARGUMENT_CURVE_NAME_ROW = 0
   Private Const _ARGUMENT_PER_SET_ROW = 1

   ''' <summary>
   ''' Fails early with a KineticException when the item has no fit arguments, because ShowDialog
   ''' copies and indexes them without checking.
   ''' </summary>
   Public Sub New(ByVal kineticsItem As KineticsCompetition)
      Me.New()
      _kineticsItem = kineticsItem
      If _kineticsItem.FitArguments Is Nothing Then
         Throw New KineticException(KineticException.KineticExceptionType.FitArgumentsMissing)
      End If
   End Sub

   ''' <summary>
   ''' Only reachable through the public constructor, so every instance has a kinetics item.
   ''' </summary>
   Private Sub New()
      MyBase.New()

      'This call is required by the Windows Form Designer.
      InitializeComponent()

      'Add any initialization after the InitializeComponent() call
   End Sub

   ''' <summary>
   ''' Shadows Form.ShowDialog so each call takes fresh copies, builds the grids, and writes back
   ''' only on OK. Cancel or close leaves the item as it was.
   ''' </summary>
   Public Shadows Function ShowDialog(ByVal parent As Form) As DialogResult
      _okButtonClicked = False
      'backup for cancel
      _fitArguments = _kineticsItem.CopyFitArguments(_kineticsItem.FitArguments)
      _perSetIDHash = CType(_kineticsItem.PerSetIds.Clone, Hashtable)
      _visibleCurves = _kineticsItem.VisibleCurves(True)
      Initialize()

      ' A form taller than the screen's working area is shrunk to fit and moved to the top. The
      ' Resize handler then lays the grids out again for the new height.
      If Me.Height > Screen.FromControl(Me).WorkingArea.Height Then
         Me.Height = Screen.FromControl(Me).WorkingArea.Height
         Me.Top = 0
      End If

      MyBase.ShowDialog(parent)
      If _dialogResult = Windows.Forms.DialogResult.OK Then
         _kineticsItem.FitArguments = _fitArguments

         Dim de As DictionaryEntry
         ' Each curve's set id is written back one at a time through AddPersetId, so the item's
         ' mapping is updated from the edited table.
         For Each de In _perSetIDHash
            _kineticsItem.AddPersetId(CStr(de.Key), CInt(de.Value))
         Next
      End If

      ' Handlers are added again by every ShowDialog through Initialize, so removing them here
      ' keeps a second ShowDialog on the same instance from firing each handler twice.
      RemoveHandlers()
      Return _dialogResult
   End Function

   'perform all initialization here
   Private Sub Initialize()
      ' Runs the layout for the current height before the grids are filled.
      FitDialog_Resize(Me, New EventArgs)
      _modelLabel.Text = "Using model: " + _kineticsItem.FitModel.ToString
      InitlializeGrids()
      PopulateGrids(True)

      ' For a finalized item the settings can be viewed but not applied, because OK stays
      ' disabled.
      _okButton.Enabled = Not _kineticsItem.Finalized
   End Sub

   Private Sub InitlializeGrids()
      ' Overrides the focus style the designer gives the four single-value grids. The per-set grid
      ' instead gets whole-column multi-selection, which Define set needs.
      _scopeGrid.FocusStyle = CType(3, FocusStyle)
      _globalGrid.FocusStyle = CType(3, FocusStyle)
      _localGrid.FocusStyle = CType(3, FocusStyle)
      _constantGrid.FocusStyle = CType(3, FocusStyle)
      _perSetGrid.Selection.SelectionMode = GridSelectionMode.Column
      _perSetGrid.Selection.EnableMultiSelection = True
      AddHandlers()
   End Sub

   ''' <summary>
   ''' Header clicks on the first four grids share OnHeaderClick, which finds the grid by its Name.
   ''' The per-set grid has its own click, mouse-down and end-edit handlers.
   ''' </summary>
   Private Sub AddHandlers()
      '****scope
      '---add header handler
      AddHandler _scopeHeaderEvent.Click, AddressOf OnHeaderClick
      '***add cell handler
      AddHandler _scopeCustomEvent.EditEnded, AddressOf OnScopeEndEdit

      '*****global
      '---add header handler
      AddHandler _globalheaderEvent.Click, AddressOf OnHeaderClick
      '***add cell handler
      AddHandler _globalcustomEvent.EditEnded, AddressOf OnCellEndEdit

      '******Local
      '---add header handler
      AddHandler _localsheaderEvent.Click, AddressOf OnHeaderClick
      '***add cell handler
      AddHandler _localscustomEvent.EditEnded, AddressOf OnCellEndEdit

      '****constant
      '---add header handler
      AddHandler _constantheaderEvent.Click, AddressOf OnHeaderClick
      '***add cell handler
      AddHandler _constantcustomEvent.EditEnded, AddressOf OnCellEndEdit


      '****perSet
      '---add header handler
      AddHandler _perSetheaderEvent.Click, AddressOf OnPerSetHeaderClick
      AddHandler _perSetheaderEvent.MouseDown, AddressOf OnPerSetHeaderMouseDown
      '***add cell handler
      AddHandler _perSetcustomEvent.EditEnded, AddressOf OnPerSetCellEndEdit

   End Sub

   ''' <summary>
   ''' Must stay the mirror of AddHandlers, with the same instances and delegates; otherwise
   ''' handlers stay attached to the behavior fields across calls.
   ''' </summary>
   Private Sub RemoveHandlers()
      '****scope
      '---remove header handler
      RemoveHandler _scopeHeaderEvent.Click, AddressOf OnHeaderClick
      '***remove cell handler
      RemoveHandler _scopeCustomEvent.EditEnded, AddressOf OnScopeEndEdit

      '*****global
      '---remove header handler
      RemoveHandler _globalheaderEvent.Click, AddressOf OnHeaderClick
      '***remove cell handler
      RemoveHandler _globalcustomEvent.EditEnded, AddressOf OnCellEndEdit

      '******Local
      '---remove header handler
      RemoveHandler _localsheaderEvent.Click, AddressOf OnHeaderClick
      '***remove cell handler
      RemoveHandler _localscustomEvent.EditEnded, AddressOf OnCellEndEdit

      '****constant
      '---remove header handler
      RemoveHandler _constantheaderEvent.Click, AddressOf OnHeaderClick
      '***remove cell handler
      RemoveHandler _constantcustomEvent.EditEnded, AddressOf OnCellEndEdit

      '****perSet
      '---remove header handler
      RemoveHandler _perSetheaderEvent.Click, AddressOf OnPerSetHeaderClick
      RemoveHandler _perSetheaderEvent.MouseDown, AddressOf OnPerSetHeaderMouseDown
      '---remove cell handler
      RemoveHandler _perSetcustomEvent.EditEnded, AddressOf OnPerSetCellEndEdit
   End Sub

   ''' <summary>
   ''' OnScopeEndEdit passes False, because the scope cell just edited already shows the new type
   ''' and only the value grids depend on it.
   ''' </summary>
   Private Sub PopulateGrids(ByVal doPopulateScopeGrid As Boolean)
      If doPopulateScopeGrid Then PopulateScopeGrid()
      PopulateGlobalsGrid()
      PopulateLocalsGrid()
      PopulateConstantsGrid()
      PopulatePerSetGrid()
   End Sub

   Private Sub PopulateScopeGrid()
      ' One combo editor, listing the FitArgumentType names, is shared by every editable type
      ' cell. With AllowStringConversion off, only listed names can be entered, so the Enum.Parse
      ' in OnScopeEndEdit gets a valid name.
      Dim fittypeValidator As New EditorComboBox(GetType(String), System.Enum.GetNames(GetType(FitArgument.FitArgumentType)), True)

      _scopeGrid.ColumnsCount = 2
      ' Row 0 is the header, so argument i sits on row i+1.
      _scopeGrid.RowsCount = _fitArguments.Length + 1

      Dim cell1 As New Cells.Real.ColumnHeader(_ARGUMENT_NAME)
      cell1.Behaviors.Add(_scopeHeaderEvent)
      _scopeGrid(0, 0) = cell1

      Dim cell2 As New Cells.Real.ColumnHeader(_ARGUMENT_TYPE)
      cell2.Behaviors.Add(_scopeHeaderEvent)
      _scopeGrid(0, 1) = cell2

      Dim i As Integer
      For i = 0 To _fitArguments.Length - 1

         'argument/fittype
         _scopeGrid(i + 1, 0) = New Cell(_fitArguments(i).name, GetType(String))
         _scopeGrid.Item(i + 1, 0).Behaviors.Add(New Unselectable)
         CType(_scopeGrid.Item(i + 1, 0), Cell).BackColor = Color.FromKnownColor(KnownColor.Control)
         _scopeGrid(i + 1, 1) = New Cell(_fitArguments(i).argumentType.ToString())

         ' The type of s1 and s2 cannot be changed here: their type cell is unselectable and gets
         ' no combo editor.
         If _fitArguments(i).name.Equals("s1") OrElse _fitArguments(i).name.Equals("s2") Then 'make read only
            _scopeGrid(i + 1, 1).Behaviors.Add(New Unselectable)
            CType(_scopeGrid(i + 1, 1), Cell).BackColor = Color.FromKnownColor(KnownColor.Control)
         Else
            _scopeGrid(i + 1, 1).DataModel = fittypeValidator
            fittypeValidator.AllowStringConversion = False
            fittypeValidator.EditableMode = EditableMode.Focus Or EditableMode.F2Key
         End If

         'add cell change handler
         _scopeGrid(i + 1, 1).Behaviors.Add(_scopeCustomEvent)
      Next
      _scopeGrid.AutoSizeAll()
   End Sub

   Private Sub PopulateGlobalsGrid()
      ' Clearing to 0x0 first drops cells from an earlier build, so an argument whose type changed
      ' leaves no stale value behind.
      _globalGrid.Redim(0, 0)
      _globalGrid.ColumnsCount = 2
      _globalGrid.RowsCount = _fitArguments.Length + 1

      Dim cell1 As New Cells.Real.ColumnHeader(_ARGUMENT_NAME)
      cell1.Behaviors.Add(_globalheaderEvent)
      _globalGrid(0, 0) = cell1

      Dim cell2 As New Cells.Real.ColumnHeader(_ARGUMENT_START_VALUE)
      cell2.Behaviors.Add(_globalheaderEvent)
      _globalGrid(0, 1) = cell2

      Dim i As Integer
      For i = 0 To _fitArguments.Length - 1

         'argument 
         _globalGrid(i + 1, 0) = New Cell(_fitArguments(i).name, GetType(String))
         _globalGrid(i + 1, 0).Behaviors.Add(New Unselectable)
         CType(_globalGrid(i + 1, 0), Cell).BackColor = Color.FromKnownColor(KnownColor.Control)

         ' Only Global arguments get a value cell. Other rows keep just their name, so row numbers
         ' still match argument indexes.
         If _fitArguments(i).argumentType = FitArgument.FitArgumentType.Global Then
            Dim value As String
            ' Arguments flagged by UseScientificNotation are shown in the scientific number
            ' format, and all others in the plain one.
            If KineticsCompetition.UseScientificNotation(_fitArguments(i).name) Then
               value = _fitArguments(i).fitVariable(0).ToString(_preferences.NumberFormatScientific)
            Else
               value = _fitArguments(i).fitVariable(0).ToString(_preferences.NumberFormat)
            End If
            _globalGrid(i + 1, 1) = New Cell(value, GetType(String))
            _globalGrid(i + 1, 1).Behaviors.Add(_globalcustomEvent)
         End If
      Next

      _globalGrid.AutoSizeAll()
   End Sub

   ''' <summary>
   ''' Curve columns are created on demand. Example with curves A, B, C: the first Local argument
   ''' finds only column 0, so it adds columns 1 to 3 headed A, B, C. Later Local arguments find
   ''' header (0, j+1) equal to curve j's name and reuse that column.
   ''' </summary>
   Private Sub PopulateLocalsGrid()
      Dim cIndex As Integer 'curvecolumn
      _localGrid.Redim(0, 0)
      _localGrid.ColumnsCount = 1
      _localGrid.RowsCount = _fitArguments.Length + 1

      Dim cell1 As New Cells.Real.ColumnHeader(_ARGUMENT_NAME)
      cell1.Behaviors.Add(_localsheaderEvent)
      _localGrid(0, 0) = cell1

      Dim i As Integer, j As Integer
      Dim value As String
      For i = 0 To _fitArguments.Length - 1

         'argument 
         _localGrid(i + 1, 0) = New Cell(_fitArguments(i).name, GetType(String))
         _localGrid(i + 1, 0).Behaviors.Add(New Unselectable)
         CType(_localGrid(i + 1, 0), Cell).BackColor = Color.FromKnownColor(KnownColor.Control)

         If _fitArguments(i).argumentType = FitArgument.FitArgumentType.Local Then
            For j = 0 To _fitArguments(i).fitVariable.Length - 1

               If _localGrid.ColumnsCount >= j + 2 AndAlso _localGrid(0, j + 1).DisplayText.Equals(CType(_visibleCurves(j), Curve).Name) Then
                  cIndex = j + 1
               Else
                  _localGrid.ColumnsCount += 1
                  Dim localEventCell As New Cells.Real.ColumnHeader(CType(_visibleCurves.Item(j), Curve).Name)
                  localEventCell.Behaviors.Add(_localsheaderEvent)
                  _localGrid(0, _localGrid.ColumnsCount - 1) = localEventCell
                  cIndex = _localGrid.ColumnsCount - 1
               End If

               If KineticsCompetition.UseScientificNotation(_fitArguments(i).name) Then
                  value = _fitArguments(i).fitVariable(j).ToString(_preferences.NumberFormatScientific)
               Else
                  value = _fitArguments(i).fitVariable(j).ToString(_preferences.NumberFormat)
               End If

               ' Column j+1 holds fitVariable(j), which is the mapping OnCellEndEdit undoes with
               ' column - 1.
               _localGrid(i + 1, cIndex) = New Cell(value, GetType(String))
               _localGrid.Item(i + 1, cIndex).Behaviors.Add(_localscustomEvent)
            Next
         End If
      Next
      _localGrid.AutoSizeAll()
   End Sub

   ''' <summary>
   ''' Built the same way as the locals grid, with one column per visible curve created by the first
   ''' Constant argument.
   ''' </summary>
   Private Sub PopulateConstantsGrid()
      Dim cIndex As Integer 'curvecolumn
      _constantGrid.Redim(0, 0)
      _constantGrid.ColumnsCount = 1
      _constantGrid.RowsCount = _fitArguments.Length + 1

      Dim cell1 As New Cells.Real.ColumnHeader(_ARGUMENT_NAME)
      cell1.Behaviors.Add(_constantheaderEvent)
      _constantGrid(0, 0) = cell1

      Dim i As Integer, j As Integer
      Dim value As String
      For i = 0 To _fitArguments.Length - 1

         'argument 
         _constantGrid(i + 1, 0) = New Cell(_fitArguments(i).name, GetType(String))
         _constantGrid(i + 1, 0).Behaviors.Add(New Unselectable)
         CType(_constantGrid(i + 1, 0), Cell).BackColor = Color.FromKnownColor(KnownColor.Control)

         If _fitArguments(i).argumentType = FitArgument.FitArgumentType.Constant Then
            For j = 0 To _fitArguments(i).fitVariable.Length - 1

               If _constantGrid.ColumnsCount >= j + 2 AndAlso _constantGrid(0, j + 1).DisplayText.Equals(CType(_visibleCurves(j), Curve).Name) Then
                  cIndex = j + 1
               Else
                  _constantGrid.ColumnsCount += 1 'add column if curvenames are not the same and is a new curve(not equal to  one)
                  Dim constantEventCell As New Cells.Real.ColumnHeader(CType(_visibleCurves.Item(j), Curve).Name)
                  constantEventCell.Behaviors.Add(_constantheaderEvent)
                  _constantGrid(0, _constantGrid.ColumnsCount - 1) = constantEventCell
                  cIndex = _constantGrid.ColumnsCount - 1
               End If

               If KineticsCompetition.UseScientificNotation(_fitArguments(i).name) Then
                  value = _fitArguments(i).fitVariable(j).ToString(_preferences.NumberFormatScientific)
               Else
                  value = _fitArguments(i).fitVariable(j).ToString(_preferences.NumberFormat)
               End If

               _constantGrid(i + 1, cIndex) = New Cell(value, GetType(String))
               ' Constant values of s1 and s2 are shown greyed and unselectable and get no
               ' end-edit handler, so they cannot be edited here.
               If _fitArguments(i).name.Equals("s1") OrElse _fitArguments(i).name.Equals("s2") Then
                  _constantGrid(i + 1, cIndex).Behaviors.Add(New Unselectable)
                  CType(_constantGrid.Item(i + 1, cIndex), Cell).BackColor = Color.FromKnownColor(KnownColor.Control)
               Else
                  _constantGrid(i + 1, cIndex).Behaviors.Add(_constantcustomEvent)
               End If
            Next
         End If
      Next
      _constantGrid.AutoSizeAll()
   End Sub

   ''' <summary>
   ''' Rows are 0 for curve names, 1 for set ids and 2 onward for arguments. Each curve column shows
   ''' fitVariable(set id of that curve), so all curves in one set show the same value.
   ''' </summary>
   Private Sub PopulatePerSetGrid()
      Dim i, j, nameIndex As Integer
      Dim currCurve As Curve
      Dim columnCell As Cell
      Dim perSetIdCell As Cells.Real.ColumnHeader
      Dim value As String
      Dim col As ColumnInfo
      Dim tempSelectedColumns As New ArrayList

      ' The selection is saved before Redim clears it and restored at the end, so the rebuild
      ' after every edit or header click keeps the user's chosen columns.
      For Each col In _perSetGrid.Selection.SelectedColumns
         tempSelectedColumns.Add(col.Index)
      Next

      _perSetExists = False

      _perSetGrid.Redim(0, 0)
      _perSetGrid.Selection.SelectionMode = GridSelectionMode.Column
      _perSetGrid.ColumnsCount = 1
      _perSetGrid.RowsCount = _fitArguments.Length + 2


      '*********** header row ***************
      perSetIdCell = New Cells.Real.ColumnHeader(_ARGUMENT_NAME)
      perSetIdCell.Behaviors.Add(_perSetheaderEvent)
      _perSetGrid(0, 0) = perSetIdCell

      perSetIdCell = New Cells.Real.ColumnHeader(_ARGUMENT_SET_ID)
      perSetIdCell.Behaviors.Add(_perSetheaderEvent)
      _perSetGrid(_ARGUMENT_PER_SET_ROW, 0) = perSetIdCell

      '*********** Arguments ******************
      For i = 0 To _fitArguments.Length - 1

         'argument
         _perSetGrid(i + 2, 0) = New Cell(_fitArguments(i).name, GetType(String))
         CType(_perSetGrid(i + 2, 0), Cell).BackColor = Color.FromKnownColor(KnownColor.Control)

         If _fitArguments(i).argumentType = FitArgument.FitArgumentType.PerSet Then 'per set is true
            _perSetExists = True
            'check in case user added argument from a different file
            CheckFitVariablesAndCurveIDs(_fitArguments(i))

            j = 0
            For Each currCurve In _visibleCurves
               ' The columns already exist once a previous PerSet argument has built one per
               ' visible curve; j then just steps to curve j's column. Otherwise a column is added
               ' and j becomes its index.
               If _perSetGrid.ColumnsCount >= (_visibleCurves.Count + 1) AndAlso _perSetGrid(0, j + 1).DisplayText.Equals(currCurve.Name) Then
                  j += 1
               Else
                  _perSetGrid.ColumnsCount += 1
                  perSetIdCell = New Cells.Real.ColumnHeader(currCurve.Name)
                  perSetIdCell.Behaviors.Add(_perSetheaderEvent)
                  _perSetGrid(0, _perSetGrid.ColumnsCount - 1) = perSetIdCell
                  j = _perSetGrid.ColumnsCount - 1
               End If

               If KineticsCompetition.UseScientificNotation(_fitArguments(i).name) Then
                  value = _fitArguments(i).fitVariable(GetPerSetID(currCurve.Name)).ToString(_preferences.NumberFormatScientific)
               Else
                  value = _fitArguments(i).fitVariable(GetPerSetID(currCurve.Name)).ToString(_preferences.NumberFormat)
               End If
               columnCell = New Cell(value, GetType(String))
               _perSetGrid(i + 2, j) = columnCell
               columnCell.Behaviors.Add(_perSetcustomEvent)

               ' Curves present in the map get their set id in row 1. _nextSetId grows past it;
               ' for example, ids 0 and 2 make it at least 3.
               If _perSetIDHash.ContainsKey(currCurve.Name) Then
                  nameIndex = GetPerSetID(currCurve.Name)
                  If _nextSetId <= nameIndex Then _nextSetId = nameIndex + 1
                  perSetIdCell = New Cells.Real.ColumnHeader(nameIndex.ToString())
                  perSetIdCell.Behaviors.Add(_perSetheaderEvent)
                  _perSetGrid(_ARGUMENT_CURVE_NAME_ROW + 1, j) = perSetIdCell
               End If
            Next
         End If
      Next

      ' With no PerSet argument left, the set map is emptied and numbering restarts at 1, so
      ' Define set is disabled.
      If _perSetExists Then
         _createSetButton.Enabled = True
      Else
         _createSetButton.Enabled = False
         ClearPerSetIDs()
         _nextSetId = 1
      End If

      _perSetGrid.AutoSizeAll()
      _perSetGrid.Selection.Clear()
      For Each j In tempSelectedColumns
         _perSetGrid.Selection.AddRange(New Range(0, j, _perSetGrid.Rows.Count - 1, j))
      Next

   End Sub


   ''' <summary>
   ''' First grows fitVariable so that every set id in use can index it. Then it drops the slots of
   ''' unused ids and moves higher ids down. Example: A has id 0, B has id 2 and fitVariable has
   ''' length 2. It grows to length 3, id 1 is found unused, slot 2 moves into slot 1, the array
   ''' shrinks to length 2, and B becomes id 1.
   ''' </summary>
   Private Sub CheckFitVariablesAndCurveIDs(ByRef fitArg As FitArgument)
      Dim k, i, nextLowestIndex As Integer
      Dim currCurve As Curve
      Dim usedSetIds As New ArrayList
      Dim setIdsToBeRenumbered As New ArrayList

      Dim foundMissingSetIdSet As Boolean = False
      For Each currCurve In _visibleCurves 'create array of all setIds used in performComparison
         k = GetPerSetID(currCurve.Name)
         If Not usedSetIds.Contains(k) Then usedSetIds.Add(k)
         If k > (fitArg.fitVariable.Length - 1) Then ReDim Preserve fitArg.fitVariable(k)
      Next

      For i = 0 To fitArg.fitVariable.Length - 1
         If Not usedSetIds.Contains(i) Then 'setids not used in compareset sequentially
            setIdsToBeRenumbered.Add(i) ', i always goes from first to last
            foundMissingSetIdSet = True
         End If
      Next

      If foundMissingSetIdSet Then 'renumber setids
         setIdsToBeRenumbered.Reverse()
         For Each k In setIdsToBeRenumbered
            For i = k To fitArg.fitVariable.Length - 2
               fitArg.fitVariable(i) = fitArg.fitVariable(i + 1)
            Next
            ReDim Preserve fitArg.fitVariable(fitArg.fitVariable.Length - 2)
            For a As Integer = 0 To _fitArguments.Length - 1
               If _fitArguments(a).argumentType = FitArgument.FitArgumentType.PerSet AndAlso Not _fitArguments(a).name = fitArg.name AndAlso k < _fitArguments(a).fitVariable.Length Then
                  For i = k To _fitArguments(a).fitVariable.Length - 2
                     _fitArguments(a).fitVariable(i) = _fitArguments(a).fitVariable(i + 1)
                  Next
                  ReDim Preserve _fitArguments(a).fitVariable(_fitArguments(a).fitVariable.Length - 2)
               End If
            Next

            For Each currCurve In _visibleCurves
               nextLowestIndex = GetPerSetID(currCurve.Name)
               If nextLowestIndex > k Then AddPersetId(currCurve.Name, nextLowestIndex - 1)
            Next
         Next
      End If
   End Sub

   ''' <summary>
   ''' Replaces any earlier id, so each curve belongs to exactly one set.
   ''' </summary>
   Private Sub AddPersetId(ByVal curveName As String, ByVal id As Integer)
      If _perSetIDHash.ContainsKey(curveName) Then _perSetIDHash.Remove(curveName) 'force set id
      _perSetIDHash.Add(curveName, id) 'add curve to set
   End Sub

   ''' <summary>
   ''' A new Hashtable is created instead of clearing the current one.
   ''' </summary>
   Private Sub ClearPerSetIDs()
      _perSetIDHash = New Hashtable
   End Sub

   ''' <summary>
   ''' A missing curve name makes Item return Nothing, which CType turns into 0, so a curve with no
   ''' entry reads as set 0.
   ''' </summary>
   Private Function GetPerSetID(ByVal curveName As String) As Integer
      Return CType(_perSetIDHash.Item(curveName), Integer)
   End Function

   ''' <summary>
   ''' Keeps _selectedColumns in step with clicks on the per-set header. The Static lastColumn
   ''' persists between calls as the anchor for Shift ranges.
   ''' </summary>
   Private Sub OnPerSetHeaderMouseDown(ByVal sender As Object, ByVal e As SourceGrid2.PositionMouseEventArgs)
      Static lastColumn As Integer
      Try
         If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
            ' The anchor is 0 only before any click or after a click on the name column. It then
            ' becomes the clicked column, or the last column already selected.
            If lastColumn = 0 Then 'check for first shift
               If _selectedColumns.Count = 0 Then
                  lastColumn = e.Position.Column
               Else
                  lastColumn = CInt(_selectedColumns.Item(_selectedColumns.Count - 1))
               End If
            End If

            Dim upFlag As Integer
            If lastColumn > e.Position.Column Then
               upFlag = -1
            Else
               upFlag = 1
            End If

            Dim cIndex As Integer
            _selectedColumns.Clear()
            ' The range includes both ends and runs either way. From anchor 2, a Shift-click on 5
            ' gives 2, 3, 4, 5; a Shift-click on 1 gives 2, 1.
            For cIndex = lastColumn To e.Position.Column Step upFlag
               _selectedColumns.Add(cIndex)
            Next ' (add to array the columns which are selected)
         ElseIf Control.ModifierKeys = Keys.Control Then
            If _selectedColumns.Contains(e.Position.Column) Then
               _selectedColumns.Remove(e.Position.Column)
            Else
               _selectedColumns.Add(e.Position.Column)
            End If
         Else
            _selectedColumns.Clear()
            _selectedColumns.Add(e.Position.Column)
         End If
         ' Every click moves the anchor, so the next Shift-click ranges from this column.
         lastColumn = e.Position.Column
      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Rebuilds the per-set grid from the data, stops the clicked header from sorting, and selects
   ''' the columns gathered by the mouse-down handler.
   ''' </summary>
   Private Sub OnPerSetHeaderClick(ByVal sender As Object, ByVal e As SourceGrid2.PositionEventArgs)
      Try
         Dim tempSelectedColumns As New ArrayList
         Dim iColumn As Integer
         PopulatePerSetGrid()
         '********check if no sorting for header required**********
         CType(_perSetGrid(e.Position.Row, e.Position.Column), Cells.Real.ColumnHeader).SortMode = GridSortMode.None
         For Each iColumn In _selectedColumns
            ' Only columns that this loop had to select itself stay in _selectedColumns.
            If Not _perSetGrid.Columns(iColumn).Select Then tempSelectedColumns.Add(iColumn)
            _perSetGrid.Columns(iColumn).Select = True 'selects column - sourcegrid bug?
         Next
         _selectedColumns = tempSelectedColumns
      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' A header click rebuilds that grid in argument order and turns sorting off on the clicked
   ''' header. Rows must keep their order, because the end-edit handlers turn a row number straight
   ''' into an argument index.
   ''' </summary>
   Private Sub OnHeaderClick(ByVal sender As Object, ByVal e As SourceGrid2.PositionEventArgs)
      Try
         If e.Grid Is Nothing Then Exit Sub 'performcomparisonheaderoverride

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
      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Writes an edited per-set value into the slot of the edited column's set, then rebuilds the
   ''' grid so every curve in that set shows it. Non-numeric text is refused the same way as in
   ''' OnCellEndEdit.
   ''' </summary>
   Private Sub OnPerSetCellEndEdit(ByVal sender As Object, ByVal e As SourceGrid2.PositionCancelEventArgs)
      Dim editPos As SourceGrid2.Position = e.Position
      Dim col As ColumnInfo
      Dim fitArg As FitArgument
      Dim rowOffset As Integer = 2
      Dim val As Double
      If StringToDouble(e.Cell.GetDisplayText(e.Position), val) Then
         fitArg = _fitArguments(e.Position.Row - rowOffset)
         ' The slot is found from the curve name in row 0, through the set map, not from the
         ' column number.
         fitArg.fitVariable(GetPerSetID(_perSetGrid(0, e.Position.Column).DisplayText)) = val
         _fitArguments(e.Position.Row - rowOffset) = fitArg

         ' For other columns with the same set id text in row 1, the same slot is written again,
         ' because the index is still taken from the edited column.
         For Each col In _perSetGrid.Columns
            If _perSetGrid.Item(1, col.Index) IsNot Nothing AndAlso _perSetGrid.Item(1, e.Position.Column) IsNot Nothing Then
               If e.Position.Column <> col.Index Then
                  If _perSetGrid.Item(1, col.Index).DisplayText = _perSetGrid.Item(1, e.Position.Column).DisplayText Then
                     fitArg = _fitArguments(e.Position.Row - rowOffset)
                     fitArg.fitVariable(GetPerSetID(_perSetGrid(0, e.Position.Column).DisplayText)) = val
                     _fitArguments(e.Position.Row - rowOffset) = fitArg
                  End If
               End If
            End If
         Next
      Else
         _validateTimer.Enabled = True
         _editedPos = e.Position
         _editedCell = e.Cell
         e.Cancel = True
         Exit Sub
      End If
      ' Calling the header-click handler for this column rebuilds the grid from _fitArguments.
      ' Focus is then put back on the edited cell.
      OnHeaderClick(e.Grid, New SourceGrid2.PositionEventArgs(New Position(0, e.Position.Column), _perSetGrid(0, e.Position.Column)))
      _perSetGrid.Item(editPos.Row, editPos.Column).Focus()
   End Sub

   ''' <summary>
   ''' Shared end-edit for the global, local and constant grids. Row - 1 gives the argument and
   ''' column - 1 gives the slot: 0 for the global grid, j for curve j in the other two.
   ''' </summary>
   Private Sub OnCellEndEdit(ByVal sender As Object, ByVal e As SourceGrid2.PositionCancelEventArgs)
      Try
         Dim fitArg As FitArgument
         Dim index As Integer = 1
         Dim val As Double
         If StringToDouble(e.Cell.GetDisplayText(e.Position), val) Then
            ' The cell text becomes val.ToString, so a value typed as "1e3" is shown as "1000"
            ' until the next rebuild formats it again.
            e.Cell.SetValue(e.Position, val.ToString)
            fitArg = _fitArguments(e.Position.Row - index)
            fitArg.fitVariable(e.Position.Column - 1) = val
            _fitArguments(e.Position.Row - index) = fitArg
         Else
            ' The edit is cancelled and the message is left to the 10 ms timer, so the message box
            ' and the restarted edit run from the message loop after this event returns.
            _validateTimer.Enabled = True
            _editedPos = e.Position
            _editedCell = e.Cell
            e.Cancel = True
         End If
      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Changes an argument's scope and reshapes its fitVariable to match, then rebuilds the value
   ''' grids. Slot 0 seeds every new slot. For example, Local [1, 2, 3] becomes Global [1], and back
   ''' to Local it becomes [1, 1, 1].
   ''' </summary>
   Private Sub OnScopeEndEdit(ByVal sender As Object, ByVal e As SourceGrid2.PositionCancelEventArgs)
      Dim fitArg As FitArgument
      Dim fitVariables() As Double
      Dim tempFitArg As FitArgument
      Dim firstFit As Double
      Dim i As Integer

      Try
         fitArg = _fitArguments(e.Position.Row - 1)
         fitArg.argumentType = CType([Enum].Parse(GetType(FitArgument.FitArgumentType), CStr(e.Cell.GetValue(e.Position))), FitArgument.FitArgumentType)

         Select Case fitArg.argumentType
            Case FitArgument.FitArgumentType.Global
               ReDim fitVariables(0)
               fitVariables(0) = fitArg.fitVariable(0)
               fitArg.fitVariable = fitVariables
            Case FitArgument.FitArgumentType.Local
               ReDim fitVariables(_visibleCurves.Count - 1)
               For i = 0 To _visibleCurves.Count - 1
                  fitVariables(i) = fitArg.fitVariable(0)
               Next
               fitArg.fitVariable = fitVariables
            Case FitArgument.FitArgumentType.Constant
               ReDim fitVariables(_visibleCurves.Count - 1)
               For i = 0 To _visibleCurves.Count - 1
                  fitVariables(i) = fitArg.fitVariable(0)
               Next
               fitArg.fitVariable = fitVariables
            Case FitArgument.FitArgumentType.PerSet
               ' The first PerSet argument puts every visible curve in set 0 with one slot.
               ' _perSetExists still describes the grid as built before this edit.
               If Not _perSetExists Then
                  Dim currCurve As Curve
                  For Each currCurve In _visibleCurves
                     AddPersetId(currCurve.Name, 0) 'default set setId=0
                  Next
                  ReDim fitVariables(0)
                  fitVariables(0) = fitArg.fitVariable(0)
                  fitArg.fitVariable = fitVariables
               Else 'check for existing perset remove
                  ' Otherwise the argument takes as many slots as an existing PerSet argument,
                  ' each filled with its current first value, so it fits the current set ids.
                  For Each tempFitArg In _fitArguments
                     If tempFitArg.argumentType = FitArgument.FitArgumentType.PerSet AndAlso Not tempFitArg.name = fitArg.name Then
                        firstFit = fitArg.fitVariable(0)
                        ReDim fitVariables(tempFitArg.fitVariable.Length - 1)
                        For i = 0 To fitVariables.Length - 1
                           fitVariables(i) = firstFit
                        Next
                        fitArg.fitVariable = fitVariables
                        Exit For
                     End If
                  Next
               End If
         End Select
         _fitArguments(e.Position.Row - 1) = fitArg
         PopulateGrids(False)

      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Entering any other grid clears the per-set selection. Define set then works only on columns
   ''' chosen since the per-set grid was last used.
   ''' </summary>
   Private Sub _grid_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles _scopeGrid.Enter, _globalGrid.Enter, _localGrid.Enter, _constantGrid.Enter
      Try
         _perSetGrid.Selection.Clear()
         _selectedColumns = New ArrayList
      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Moves the selected curves into a new set with id _nextSetId and gives each PerSet argument a
   ''' new slot seeded from the first selected column. It then renumbers the set ids to run from 0
   ''' with no gaps and shrinks fitVariable to match.
   ''' </summary>
   Private Sub _createSetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _createSetButton.Click
      Dim aSelected = False
      Dim fitArg As FitArgument
      Dim refColumn As Integer
      Dim col As ColumnInfo
      Dim currCurve As Curve
      Dim curveName As String
      Dim firstColumn As Boolean = True
      Dim columnId As Integer
      Dim tempHash As New Hashtable
      Dim usedNumberIDs As New ArrayList
      Dim oldMaxId As Integer = Integer.MinValue
      Dim newMaxId As Integer = Integer.MinValue
      Dim sId As Integer

      Try
         ' Nothing selected, or only the name column selected, gives no curve to put in a set.
         If _perSetGrid.Selection.SelectedColumns.Length = 0 OrElse _perSetGrid.Selection.SelectedColumns.Length = 1 AndAlso _perSetGrid.Selection.SelectedColumns(0).Index = 0 Then
            MsgBox("At least one curve column must be selected to create a set.", MsgBoxStyle.Information, "TraceDrawer")
            Exit Sub
         End If

         For Each col In _perSetGrid.Selection.SelectedColumns '************get first column in selection***********
            If col.Index > 0 Then 'ignore name column
               curveName = _perSetGrid.Item(_ARGUMENT_CURVE_NAME_ROW, col.Index).Value.ToString()
               AddPersetId(curveName, _nextSetId)
               aSelected = True
               If firstColumn Then
                  refColumn = col.Index
                  firstColumn = False
               End If
            End If
         Next

         ' Only PerSet rows have cells in curve columns. Each such argument gets one more slot, at
         ' index old length, holding the value shown in the reference column.
         For iCurve As Integer = 2 To _perSetGrid.Rows.Count - 1
            If _perSetGrid.Item(iCurve, refColumn) IsNot Nothing Then
               ReDim Preserve _fitArguments(iCurve - 2).fitVariable(_fitArguments(iCurve - 2).fitVariable.Length())
               _fitArguments(iCurve - 2).fitVariable(_fitArguments(iCurve - 2).fitVariable.Length() - 1) = StringToDouble(_perSetGrid.Item(iCurve, refColumn).DisplayText())
            End If
         Next

         Dim tempString As String = ""
         For Each sId In _perSetIDHash.Values
            If Not usedNumberIDs.Contains(sId) Then
               usedNumberIDs.Add(sId)
               tempString = tempString + " " + sId.ToString()
            End If
            If sId > oldMaxId Then
               oldMaxId = sId
            End If
         Next

         ' Sorted used ids are paired with 0, 1, 2 and so on, with RemoveAt(0) each step. Example:
         ' A and B in set 2, C in set 1, so the used ids are 1 and 2. At 0, slot 1 is copied to 0
         ' and C gets 0. At 1, slot 2 is copied to 1 and A and B get 1. newMaxId ends at 1.
         usedNumberIDs.Sort()
         For columnId = 0 To oldMaxId

            If usedNumberIDs.Count() > 0 AndAlso Not usedNumberIDs.Contains(columnId) Then
               For Each fitArg In _fitArguments
                  If fitArg.argumentType = FitArgument.FitArgumentType.PerSet Then
                     fitArg.fitVariable(columnId) = fitArg.fitVariable(CInt(usedNumberIDs.Item(0)))
                  End If
               Next


               For Each currCurve In _visibleCurves
                  If GetPerSetID(currCurve.Name) = CInt(usedNumberIDs.Item(0)) Then
                     AddPersetId(currCurve.Name, columnId)
                     newMaxId = columnId
                  End If
               Next
            End If

            If usedNumberIDs.Count() > 0 Then usedNumberIDs.RemoveAt(0)
         Next

         ' Slots above the highest renumbered id are dropped, so in the example above fitVariable
         ' shrinks to length 2.
         If Not (newMaxId = Integer.MinValue) Then
            For iArgument As Integer = 0 To _fitArguments.Length - 1
               If _fitArguments(iArgument).argumentType = FitArgument.FitArgumentType.PerSet Then
                  ReDim Preserve _fitArguments(iArgument).fitVariable(newMaxId)
               End If
            Next
         End If

         ' With no gap, the For loop leaves columnId at oldMaxId + 1; for ids 0, 1 and 2 that
         ' makes the next id 3.
         If newMaxId = Integer.MinValue Then
            _nextSetId = columnId
         Else
            _nextSetId = newMaxId + 1
         End If

         PopulatePerSetGrid()

      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' After confirmation, the working copy is replaced by the model's default values and all set
   ''' ids are dropped. The item itself is still only changed by OK.
   ''' </summary>
   Private Sub _resetButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _resetButton.Click
      Try
         If MsgBox("All changes will be lost. Do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TraceDrawer") = MsgBoxResult.Yes Then
            _fitArguments = _kineticsItem.CopyFitArguments(_kineticsItem.GetDefaultFitValues(_kineticsItem.FitModel))
            _perSetIDHash = New Hashtable
            PopulateGrids(True)
         End If
      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Hiding the modal form ends it, and ShowDialog then returns Cancel without writing anything.
   ''' </summary>
   Private Sub _cancelButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _cancelButton.Click
      Try
         _dialogResult = Windows.Forms.DialogResult.Cancel
         Me.Hide()
      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Blocks OK when some argument row has no cell in the first curve column and some curve column
   ''' has no set id in row 1. The first loop's iColumn runs over rows.
   ''' </summary>
   Private Sub _okButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _okButton.Click
      Dim [continue] As Boolean = True
      Dim nullValueFound As Boolean
      Dim iColumn As Integer

      Try
         For iColumn = 2 To _perSetGrid.RowsCount - 1
            If _perSetGrid.ColumnsCount > 1 AndAlso _perSetGrid.Item(iColumn, 1) Is Nothing Then
               nullValueFound = True
               Exit For
            End If
         Next

         If nullValueFound Then
            For iColumn = 1 To _perSetGrid.ColumnsCount - 1
               If _perSetGrid.Item(1, iColumn) Is Nothing Then [continue] = False
            Next
         End If

         If Not [continue] Then
            MsgBox("All curves must have an per set id." + Global.Microsoft.VisualBasic.ControlChars.Lf + "Please update the per set table. ", MsgBoxStyle.Information, "TraceDrawer")
            Exit Sub
         End If

         ' Set before DialogResult closes the form, so the Closing handler keeps OK.
         _okButtonClicked = True
         _dialogResult = Windows.Forms.DialogResult.OK
         Me.DialogResult = Windows.Forms.DialogResult.OK
      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Disabled first so the message shows once per rejected edit. The edit then restarts in the
   ''' same cell with the text it now displays.
   ''' </summary>
   Private Sub _validateTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _validateTimer.Tick
      Try
         _validateTimer.Enabled = False
         MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
         _editedCell.StartEdit(_editedPos, _editedCell.GetDisplayText(_editedPos))
      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Stacks the grids 8 pixels apart, with all grids grown or shrunk by one shared amount. At
   ''' height 726 each grid is 112 high; at 826, (826 - 726) / 5 = 20 gives 132. At 600, CInt(-126 /
   ''' 4) = -32 gives 80.
   ''' </summary>
   Private Sub FitDialog_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
      Dim scale As Integer
      Dim startHeight As Integer = 112
      Dim loopGridsHeight As Integer = 112
      Try

         scale = Me.Height - 726

         If Me.Height > 644 Then
            scale = CInt(scale / 5)
         Else
            scale = CInt(scale / 4)

         End If

         _scopeGrid.Top = 32
         _scopeGrid.Height = startHeight + scale

         _globalLabel.Top = _scopeGrid.Top + _scopeGrid.Height + 8
         _globalDescLabel.Top = _globalLabel.Top + 16

         _globalGrid.Top = _scopeGrid.Top + _scopeGrid.Height + 8
         _globalGrid.Height = loopGridsHeight + scale

         _localLabel.Top = _globalGrid.Top + _globalGrid.Height + 8
         _localDescLabel.Top = _localLabel.Top + 16
         _localGrid.Top = _globalGrid.Top + _globalGrid.Height + 8
         _localGrid.Height = loopGridsHeight + scale

         _constantLabel.Top = _localGrid.Top + _localGrid.Height + 8
         _constantDescLabel.Top = _constantLabel.Top + 16
         _constantGrid.Top = _localGrid.Top + _localGrid.Height + 8
         _constantGrid.Height = loopGridsHeight + scale

         _perSetLabel.Top = _constantGrid.Top + _constantGrid.Height + 8
         _perSetDescLabel.Top = _perSetLabel.Top + 16
         _perSetGrid.Top = _constantGrid.Top + _constantGrid.Height + 8
         ' At heights of 644 or less, the per-set grid keeps its previous height.
         If Me.Height > 644 Then
            _perSetGrid.Height = loopGridsHeight + 24 + scale 'additional 24 due to scroll bar

         End If
      Catch ex As Exception
         OnException(ex)
      End Try
   End Sub

   ''' <summary>
   ''' Any close not started by OK records Cancel, so ShowDialog copies nothing back.
   ''' </summary>
   Private Sub FitDialog_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
      If Not _okButtonClicked Then _dialogResult = Windows.Forms.DialogResult.Cancel
   End Sub

End Class
