Option Explicit On 
Option Strict On

Imports System.Text

''' <summary>
''' Shown either modelessly with Show, which works on the passed run itself and keeps everything
''' read-only, or modally with ShowDialog, which edits a clone and copies description, colour,
''' curves and properties back to the caller's run only when the result is OK. Both entry points set
''' the mode fields first and then call Initialize, which fills every control from _run.
''' </summary>
Public Class RunPropertyForm

    ''' <summary>
    ''' Header texts used only by InitializeCurvesListView when it rebuilds the columns; the
    ''' designer gives the columns their own texts.
    ''' </summary>
    Const _CURVE_NAME As String = "Curve name"
    Const _CURVE_LIGAND As String = "Ligand"
    Const _CURVE_LIGAND_CONCENTRATION As String = "Ligand conc.(M)"
    Const _CURVE_TARGET As String = "Target"
    Const _CURVE_SOURCE As String = "Source"
    Const _CURVE_DESCRIPTION As String = "Description"

    ''' <summary>
    ''' Sub-item indexes in the order PopulateCurvesListView adds them: name, ligand, concentration,
    ''' target, source, description. The key and click handlers use the literals 2 to 5 for the same
    ''' positions, so both must change together if the order changes.
    ''' </summary>
    Const _CURVE_NAME_COLUMN As Integer = 0
    Const _CURVE_LIGAND_COLUMN As Integer = 1
    Const _CURVE_LIGAND_CONCENTRATION_COLUMN As Integer = 2
    Const _CURVE_TARGET_COLUMN As Integer = 3
    Const _CURVE_SOURCE_COLUMN As Integer = 4
    Const _CURVE_DESCRIPTION_COLUMN As Integer = 5

    ''' <summary>
    ''' The run whose data fills the dialog: the caller's object after Show, a clone after
    ''' ShowDialog, so edits made in the dialog land here first.
    ''' </summary>
    Private _run As Run
    ''' <summary>
    ''' The same object as _run seen as an Overlay; set only in overlay mode and used to reach the
    ''' source runs.
    ''' </summary>
    Private _overlay As Overlay
    ''' <summary>
    ''' True for summaries, evaluations and overlays; it switches on the run list, the Source column
    ''' lookup and the run-description area.
    ''' </summary>
    Private _overlayMode As Boolean
    Private _itemType As RunCollection.DataType
    ''' <summary>
    ''' These three flags gate editing: the description box's ReadOnly, the Boolean passed to
    ''' GetPropertyCollection, and every curve-table handler, which returns early when
    ''' _editableCurveData is False.
    ''' </summary>
    Private _editableDescription As Boolean
    Private _editableProperties As Boolean
    Private _editableCurveData As Boolean
    Private _parentForm As Form
    ''' <summary>
    ''' Captured by the context menu's Popup handler from the cell under the mouse and read back by
    ''' the fill menu item's Click handler.
    ''' </summary>
    Private _fillColumnText As String
    Private _fillColumnSubItem As Integer
    ''' <summary>
    ''' Column index of the cell last opened by a click.
    ''' </summary>
    Private _editedColumn As Integer

    ''' <summary>
    ''' Maps each source run's display name to its ID, so the selected list-box entry, which holds
    ''' only the name, can be turned back into a run.
    ''' </summary>
    Private _nameIdHash As New Hashtable
    ''' <summary>
    ''' Installed as the list view's ListViewItemSorter in Initialize and driven by column clicks.
    ''' </summary>
    Private _listViewSorter As New ListViewColumnSorter

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

#Region "Public interface"
    ''' <summary>
    ''' Everything is made read-only here: the colour box is disabled, Cancel is hidden and OK
    ''' becomes Close. No clone is made, so the dialog shows the live object.
    ''' </summary>
    Public Shadows Sub Show(ByVal parentForm As System.Windows.Forms.Form, ByVal run As Run)

        Me.Icon = parentForm.Icon
        Me.Owner = parentForm
        _parentForm = parentForm
        _editableProperties = False
        _editableCurveData = False
        _editableDescription = False
        _colorComboBox.Enabled = False
        _cancelButton.Visible = False
        _okButton.Text = "&Close"

        ' Summary and evaluation types are tested before Overlay so that they get their own data
        ' type instead of the plain Overlay branch; all three are also kept in _overlay.
        If TypeOf run Is SummaryTool Then
            _overlayMode = True
            _itemType = RunCollection.DataType.Summary
            _run = run
            _overlay = CType(run, Overlay)
        ElseIf TypeOf run Is IEvaluationTool Then
            _overlayMode = True
            _itemType = RunCollection.DataType.Evaluation
            _run = run
            _overlay = CType(run, Overlay)
        ElseIf TypeOf run Is Overlay Then
            _overlayMode = True
            _itemType = RunCollection.DataType.Overlay
            _run = run
            _overlay = CType(run, Overlay)
        Else
            _overlayMode = False
            _itemType = RunCollection.DataType.Run
            _run = run
        End If

        'Populate
        Initialize()
        ' The base Show returns at once; Initialize runs first so the controls are filled before
        ' the form appears.
        MyBase.Show()
    End Sub

    ''' <summary>
    ''' Edits go to a clone and reach the caller's run only after OK. With editable False the dialog
    ''' behaves like Show: read-only, with a single Close button.
    ''' </summary>
    Public Shadows Function ShowDialog(ByVal parentForm As System.Windows.Forms.Form, _
                                        ByRef run As Run, _
                                        ByVal editable As Boolean) As System.Windows.Forms.DialogResult

        'Curves in overlays may not be edited
        Dim isCloned As Boolean = True
        Me.Icon = parentForm.Icon
        ' Every later step reads and edits this clone, so Cancel leaves the original run
        ' untouched.
        _run = DirectCast(run.Clone(), Run)
        _colorComboBox.Enabled = editable
        _editableDescription = True
        _editableProperties = True
        _editableCurveData = True

        'Select properties
        If TypeOf run Is SummaryTool Then
            _overlayMode = True
            _itemType = RunCollection.DataType.Summary
            _overlay = CType(_run, Overlay)
            _editableProperties = False
            _editableCurveData = False
            isCloned = False
        ElseIf TypeOf run Is IEvaluationTool Then
            _overlayMode = True
            _itemType = RunCollection.DataType.Evaluation
            _overlay = CType(_run, Overlay)
            _editableProperties = False
            _editableCurveData = False
            isCloned = False
        ElseIf TypeOf run Is Overlay Then
            _overlayMode = True
            _itemType = RunCollection.DataType.Overlay
            _overlay = CType(_run, Overlay)
            _editableProperties = False
            _editableCurveData = True
            ' OK to edit descriptions
        Else
            _overlayMode = False
            _itemType = RunCollection.DataType.Run
            _editableProperties = True
            _editableCurveData = True
        End If

        ' Applied after the type switch, so a read-only call overrides every per-type permission.
        If Not editable Then
            _editableDescription = False
            _editableProperties = False
            _editableCurveData = False
            _cancelButton.Visible = False
            _okButton.Text = "&Close"
        End If

        'Populate
        Initialize()
        ' Blocks until OK or Cancel sets DialogResult.
        MyBase.ShowDialog(parentForm)

        If Me.DialogResult = System.Windows.Forms.DialogResult.OK Then
            ' Description and highlight colour are written back on OK whatever the type.
            run.Description = _descriptionTextbox.Text
            run.MarkColor = CType(_colorComboBox.SelectedItem, Color)

            'Give back changes
            If isCloned Then
                run.AllowCurveAdd = True
                run.RemoveAllCurves()
                run.AddCurves(_run.Curves)
                If Not _overlayMode Then
                    run.AllowCurveAdd = False
                End If
            End If

            'Properties may have been added
            For Each [property] As CustomProperty In _run.GetPropertyCollection(False)
                run.UpdateProperty([property])
            Next
        End If

        Return Me.DialogResult
    End Function
#End Region

    ''' <summary>
    ''' Relies on _run, _overlay, _overlayMode, _itemType and the editable flags having been set by
    ''' Show or ShowDialog; it must run before the form is shown.
    ''' </summary>
    Private Sub Initialize()

        'Fill color dropdown
        Dim usedColors As New Hashtable
        Dim defaultColors As New List(Of Color)
        ' Color.Empty is the first entry, and the DrawItem handler draws it as "None".
        defaultColors.Add(Color.Empty)
        defaultColors.AddRange(ColorRotator.GetDefaultColors())
        _colorComboBox.DataSource = defaultColors

        ' Set current color
        Dim index As Integer = 0
        For colorIndex As Integer = 0 To _colorComboBox.Items.Count - 1
            If DirectCast(_colorComboBox.Items(colorIndex), Color).ToArgb.Equals(_run.MarkColor.ToArgb()) Then
                index = colorIndex
                Exit For
            End If
        Next
        _colorComboBox.SelectedIndex = index

        'Initialize gui
        InitiateGUI()

        'Initiate sorting
        _curvesListViewEx.ListViewItemSorter = _listViewSorter

        Me.Text = _run.DisplayName & " properties"
        _nameLabel.Text = _run.DisplayName

        'Initialize run list for overlays
        If _overlayMode Then
            PopulateRunList()
        End If

        InitiateProperties()
        PopulateProperties(_run)
        _descriptionTextbox.Text = _run.Description
        ' This runs after InitiateGUI, which always clears ReadOnly, so the editable flag decides
        ' the final state.
        _descriptionTextbox.ReadOnly = Not _editableDescription
        PopulateCurvesListView()

        ' Only overlays fill the list box. Selecting the first entry raises SelectedValueChanged,
        ' which reloads the grid with that source run's properties and fills the run description
        ' box, replacing what PopulateProperties(_run) just showed.
        If _runListBox.Items.Count > 0 Then
            'Initiating the selected index will invoke all updating stuff
            _runListBox.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Sets the splitter limit, and for summaries and evaluations whose first source run has no
    ''' properties, hides the grid and gives its room to the other controls.
    ''' </summary>
    Private Sub InitiateProperties()
        ' Initialize display property area (equalize the size of the spaces before or after the property grid in the gui)
        _splitter.MinExtra = _runPropertyGrid.Top + 35

        'Overlay of summary
        If _itemType = RunCollection.DataType.Summary OrElse _itemType = RunCollection.DataType.Evaluation Then

            'Determine if no property exists
            Dim run As Run = DirectCast(_overlay.SourceRuns(0), Run)
            ' Only the first source run is examined. With the designer layout (grid Top 296,
            ' Height 71), MinExtra drops to 296 and the bottom panel grows from 184 to 255 pixels.
            ' The run description box, anchored on all four sides, then stretches with the form.
            If run.GetPropertyCollection(Not _editableProperties).Count = 0 Then
                'Hide the PropertyGrid
                _runPropertyGrid.Visible = False
                _NoPropertyLabel.Visible = False
                ' Moves the label off the left edge, to -138 for its width of 128, so it stays out
                ' of sight when PopulateProperties later makes it visible for the empty
                ' collection.
                _NoPropertyLabel.Left = -_NoPropertyLabel.Width - 10
                'Set the bottompanel to the full height 
                _splitter.MinExtra = _runPropertyGrid.Top
                _bottomPanel.Height += _runPropertyGrid.Height
                'Reset the page proportions 
                _runDescriptionTextBox.Anchor = CType((((AnchorStyles.Top Or AnchorStyles.Bottom) Or AnchorStyles.Left) Or AnchorStyles.Right), AnchorStyles)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the given run's property collection in the grid and shows the "No properties found"
    ''' label only when that collection is empty. It is called for _run at start and for each source
    ''' run chosen in the run list.
    ''' </summary>
    Private Sub PopulateProperties(ByVal run As Run)
        'Refresh the property grid
        _runPropertyGrid.SelectedObjects = Nothing
        'Using the overload giving a typed array will show a "..." button that I haven't succeeded to get rid of
        'OTOH the TraceDrawer properties are updated
        _runPropertyGrid.SelectedObject = run.GetPropertyCollection(Not _editableProperties)

        If run.GetPropertyCollection(Not _editableProperties).Count = 0 Then
            _NoPropertyLabel.Visible = True
        Else
            _NoPropertyLabel.Visible = False
        End If
        _runPropertyGrid.Refresh()        'hack to disable a paint anomaly
    End Sub


    ''' <summary>
    ''' Adds each source run's display name to the list box and to _nameIdHash, and sizes the
    ''' multi-column list so the widest name fits in one column. Hashtable.Add throws on a duplicate
    ''' key, so display names must be unique among the source runs.
    ''' </summary>
    Private Sub PopulateRunList()
        Dim maxWidth As Integer, stringSize As Integer
        For Each run As Run In _overlay.SourceRuns
            _runListBox.Items.Add(run.DisplayName)
            _nameIdHash.Add(run.DisplayName, run.ID)
            ' Width in pixels for the list box font, converted to Integer before it is compared
            ' with the running maximum.
            Using g As Graphics = _runListBox.CreateGraphics
                stringSize = CType(g.MeasureString(run.DisplayName, _runListBox.Font).Width, Integer)
            End Using
            'Remember the maxlength
            If stringSize > maxWidth Then maxWidth = stringSize
        Next
        'Set the coloumn wisth
        _runListBox.ColumnWidth = maxWidth
    End Sub

    ''' <summary>
    ''' Rebuilds the rows from _run.Curves, one row per curve, with the Curve in Tag so the end-edit
    ''' handler can update it.
    ''' </summary>
    Private Sub PopulateCurvesListView()

        Dim item As ListViewItem
        Dim run As Run
        _curvesListViewEx.BeginUpdate()
        _curvesListViewEx.Items.Clear()

        For Each curve As Curve In _run.Curves
            item = New ListViewItem(curve.Name)
            item.Tag = curve
            item.SubItems.Add(curve.Ligand)
            'Ex. 0.0 => "0"
            If curve.LigandConcentration = 0 Then
                item.SubItems.Add(curve.LigandConcentration.ToString())
            Else
                ' Non-zero values use the scientific format from the global preferences; the
                ' end-edit handler reformats typed values the same way.
                item.SubItems.Add(curve.LigandConcentration.ToString(Global._preferences.NumberFormatScientific))
            End If
            item.SubItems.Add(curve.Target)
            ' In overlay mode the Source cell shows the display name of the curve's source run
            ' from the global run collection, or the raw RunID when that run is not found. A
            ' single run shows its own file path.
            If _overlayMode Then
                run = Global._runCollection(curve.RunID)
                If run IsNot Nothing Then
                    item.SubItems.Add(run.DisplayName)
                Else
                    item.SubItems.Add(curve.RunID)
                End If
            Else
                item.SubItems.Add(_run.FilenameIncludingPath)
            End If
            ' The Source cell gets the control colour to set it apart, and the click handler never
            ' opens an editor on column 4.
            item.SubItems(_CURVE_SOURCE_COLUMN).BackColor = Color.FromKnownColor(KnownColor.Control)
            item.SubItems.Add(curve.Description)
            _curvesListViewEx.Items.Add(item)
        Next
        _curvesListViewEx.EndUpdate()
    End Sub


    ''' <summary>
    ''' Replaces all columns with the constant headers. Width -2 autosizes each column to its
    ''' header, and the Source column is added only in overlay mode.
    ''' </summary>
    Private Sub InitializeCurvesListView()
        _curvesListViewEx.BeginUpdate()
        _curvesListViewEx.Clear()
        _curvesListViewEx.Columns.Add(_CURVE_NAME, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND_CONCENTRATION, -2, HorizontalAlignment.Right)
        _curvesListViewEx.Columns.Add(_CURVE_TARGET, -2, HorizontalAlignment.Left)
        If _overlayMode Then
            _curvesListViewEx.Columns.Add(_CURVE_SOURCE, -2, HorizontalAlignment.Left)
        End If
        _curvesListViewEx.Columns.Add(_CURVE_DESCRIPTION, -2, HorizontalAlignment.Left)
        _curvesListViewEx.EndUpdate()
    End Sub

    ''' <summary>
    ''' Adapts the top panel layout to the mode; it is called from Initialize before any data is
    ''' loaded.
    ''' </summary>
    Private Sub InitiateGUI()
        Dim delta As Integer, stringWidth As Integer, fontHeight As Integer
        If _overlayMode Then
            ' The heading shows the data type's enum name with a colon, and _nameLabel is moved
            ' right by the heading's measured width so the name follows it directly.
            _runNameLabel.Text = _itemType.ToString() & ":"
            'Calculate length of run description
            Using g As Graphics = _runNameLabel.CreateGraphics()
                stringWidth = CType(Math.Ceiling(g.MeasureString(_runNameLabel.Text, _runNameLabel.Font).Width), Integer)
            End Using
            'Since runlistlabel is baselined, we must alter its left-coord
            _nameLabel.Left = _runNameLabel.Left + stringWidth
            _runNameLabel.Width = stringWidth
            'Strings "Run description:" and "Contain runs:" must be resized since these may vary in appearance depending on the UI language used
            If _itemType = RunCollection.DataType.Evaluation OrElse _itemType = RunCollection.DataType.Overlay Then
                _runListLabel.Text = "Contain data:"
                _runDescriptionLabel.Text = "Data description:"
            Else
                ' For summaries the labels use the enum member one below _itemType, in plural
                ' form. Evaluations and overlays use the generic "data" wording.
                _runListLabel.Text = "Contain " & [Enum].GetName(GetType(RunCollection.DataType), CInt((_itemType) - 1)) & "s:"
                _runDescriptionLabel.Text = [Enum].GetName(GetType(RunCollection.DataType), CInt((_itemType) - 1)) & " description:"
            End If

            _descriptionTextbox.Enabled = True
            _descriptionTextbox.ReadOnly = False
            ' Source run descriptions are shown for reading only; they follow the run selected in
            ' the list box.
            _runDescriptionTextBox.ReadOnly = True

        Else    'Single run
            _descriptionTextbox.Enabled = True
            _descriptionTextbox.ReadOnly = False

            ' The labels take the dark panel's colour because that panel is docked to fill the
            ' whole top panel below.
            _runNameLabel.BackColor = _overlayDarkPanel.BackColor
            _descriptionLabel.BackColor = _overlayDarkPanel.BackColor
            _nameLabel.BackColor = _overlayDarkPanel.BackColor
            _colorLabel.BackColor = _overlayDarkPanel.BackColor


            _runListBox.Visible = False
            _runListLabel.Visible = False
            _runDescriptionLabel.Visible = False
            _runDescriptionTextBox.Visible = False

            ' The grid moves up to where the run list label was and grows by the same amount. With
            ' the designer layout delta is 296 - 128 = 168, so the grid ends at Top 128 with
            ' Height 71 + 168 = 239.
            delta = _runPropertyGrid.Top - _runListLabel.Top
            _runPropertyGrid.Top -= delta
            _runPropertyGrid.Height += delta

            _overlayDarkPanel.Dock = DockStyle.Fill
        End If
    End Sub

    ' Method copies the form content to clipboard
    Private Sub CopyContentToClipboard()
        ' Builds tab-separated text: name and description lines, then either the contained runs
        ' (overlay mode) or the run's properties by category, then a header row and one row per
        ' curve, each cell followed by a tab.
        Dim listViewColumnHeader As ColumnHeader
        Dim curveListViewItem As ListViewItem
        Dim copiedContent As New StringBuilder
        Dim i As Integer
        Dim j As Integer
        Dim category As String
        'Properties are categorized using either @ or on same level (Category1:\r\ttext\r\tData:\r\tText\t34)
        Dim properyCategories As New SortedList
        Dim propertyString As String
        Dim propertiesList As SortedList
        Dim d As CustomProperty

        ' Copy the name 
        copiedContent.Append(_itemType.ToString() & " name:" & vbTab & _run.DisplayName & vbNewLine)

        ' Copy the description
        copiedContent.Append(_itemType.ToString() & " description:" & vbNewLine & _descriptionTextbox.Text & vbNewLine)

        'Check if descriptive
        If (_overlayMode) Then

            ' Copy the run list
            copiedContent.Append("Contain " & System.Enum.GetName(GetType(RunCollection.DataType), CType(_itemType - 1, RunCollection.DataType)) & "s:" & vbNewLine)
            For Each runInList As String In _runListBox.Items
                copiedContent.Append(runInList & vbNewLine)
            Next

        Else
            'Properties
            copiedContent.Append(vbNewLine)
            ' Properties go into a SortedList per category inside a SortedList of categories, so
            ' both are written in sorted key order. SortedList.Add throws if one category holds
            ' two properties with the same name.
            For Each d In _run.GetPropertyCollection(False)
                If (properyCategories.ContainsKey(d.Category)) Then
                    DirectCast(properyCategories(d.Category), SortedList).Add(d.Name, d.Value)
                Else
                    propertiesList = New SortedList
                    propertiesList.Add(d.Name, d.Value)
                    properyCategories.Add(d.Category, propertiesList)
                End If
            Next

        End If

        ' In overlay mode no categories were collected, so this loop writes nothing. Each category
        ' writes "Category:" on one line, then one "Name<TAB>Value" line per property.
        For i = 0 To properyCategories.Count - 1
            category = CStr(properyCategories.GetKey(i))
            '(Category1:\r\ttext\r\tData:\r\tText\t34)
            propertiesList = CType(properyCategories.GetByIndex(i), SortedList)

            copiedContent.Append(category & ":" & vbNewLine)
            'Second Loop values
            For j = 0 To propertiesList.Count - 1
                propertyString = CStr(propertiesList.GetKey(j))
                copiedContent.Append(propertyString)
                copiedContent.Append(vbTab)
                copiedContent.Append(CStr(propertiesList.GetByIndex(j)))
                copiedContent.Append(vbNewLine)
            Next
        Next

        'Start with the curvelist
        copiedContent.Append(vbNewLine)
        copiedContent.Append("Curves:" & vbNewLine)

        'Add listview header
        For Each listViewColumnHeader In _curvesListViewEx.Columns
            ' Headers come from the list view's current column texts, which the designer set, not
            ' from the constants.
            copiedContent.Append(listViewColumnHeader.Text & vbTab)
        Next
        'Break line for individual rows
        copiedContent.Append(vbNewLine)

        'Add selected column text for each row
        For Each curveListViewItem In _curvesListViewEx.Items
            ' Cells are read from the list view, so the text matches what is displayed, including
            ' the formatted concentration.
            For Each subItem As ListViewItem.ListViewSubItem In curveListViewItem.SubItems
                copiedContent.Append(subItem.Text & vbTab)
            Next
            'Break line for the next row
            copiedContent.Append(vbNewLine)
        Next
        'Put the content on clipboard
        Clipboard.SetDataObject(copiedContent.ToString)
    End Sub

    ''' <summary>
    ''' Decides before the menu opens whether "Fill column with" applies to the clicked cell, and
    ''' stores that cell's column and text for the Click handler.
    ''' </summary>
    Private Sub _curvesChecklistContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curvesChecklistContextMenu.Popup
        Dim item As ListViewItem = Nothing

        Try
            ' GetSubItemAt hands back the row through item and returns the column index, which the
            ' check below treats as -1 when no cell was hit.
            Dim point As System.Drawing.Point = _curvesListViewEx.CurrentMouseClickPosition

            'Get both the item and the subitem
            _fillColumnSubItem = _curvesListViewEx.GetSubItemAt(point.X, point.Y, item)

            'Sanity-check
            If item Is Nothing OrElse _fillColumnSubItem = -1 Then
                _fillColumnMenuItem.Visible = False
                Exit Sub
            End If

            'Get the text
            _fillColumnText = item.SubItems(_fillColumnSubItem).Text

            ' Only curve headline and ligand can be rewritten (make available to listview)
            ' The source and ID is unsuitable because it depends on the overlay
            If _editableCurveData AndAlso _fillColumnSubItem <> _CURVE_SOURCE_COLUMN AndAlso _fillColumnSubItem <> _CURVE_NAME_COLUMN Then
                'Update the context menu
                _fillColumnMenuItem.Visible = True
                ' Name and Source are excluded. For example, a right click on a Target cell
                ' holding "BSA" shows the entry Fill column with "BSA".
                _fillColumnMenuItem.Text = String.Format("&Fill column with ""{0}""", _fillColumnText)
            Else
                _fillColumnMenuItem.Visible = False
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the stored text to every row by passing each one through the end-edit handler, so
    ''' each curve gets the same validation and update as a typed edit.
    ''' </summary>
    Private Sub _fillColumnMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fillColumnMenuItem.Click
        Dim curveItem As ListViewItem
        Dim coll As ListView.ListViewItemCollection

        Try
            'Invoke the editing for each item using the existing algoritm
            _curvesListViewEx.BeginUpdate()
            coll = _curvesListViewEx.Items
            For Each curveItem In coll
                ' Called directly, the handler is not followed by the list view applying
                ' DisplayText, so the cell text is set by hand afterwards. Rows already holding
                ' the text return early inside the handler.
                _curvesListViewEx_OnSubItemEndEditing(sender, New SubItemEndEditingEventArgs(curveItem, _fillColumnSubItem, _fillColumnText, False))
                'Not sure this is necessary but has been that way for ages
                curveItem.SubItems(_fillColumnSubItem).Text = _fillColumnText
            Next
            _curvesListViewEx.EndUpdate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the in-cell editor grid-like navigation. Each move first commits the current cell with
    ''' EndEditing(True) and opens the next cell only if that succeeds.
    ''' </summary>
    Private Sub _listViewEditTextbox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _listViewEditTextbox.KeyDown
        Dim item As ListViewItem
        Dim subItemIndex As Integer
        Dim textBoxPositon As Integer
        Dim designatedHandle As Boolean = True

        Try
            If Not _editableCurveData Then
                Exit Sub
            End If

            ' Counts are captured before editing ends. Every row has six sub-items, so
            ' subItemCount - 1 is the description column.
            item = _curvesListViewEx.LastEditedItem
            subItemIndex = _curvesListViewEx.LastEditedSubItem
            Dim itemCount As Integer = _curvesListViewEx.Items.Count
            Dim subItemCount As Integer = item.SubItems.Count
            textBoxPositon = _listViewEditTextbox.SelectionStart

            Select Case e.KeyCode

                Case Keys.Tab
                    'Tab should act as any other grid
                    If _curvesListViewEx.EndEditing(True) Then
                        ' From Target (3) the editor skips the Source column (4) and opens
                        ' Description (5). From the last column it wraps to the first column of
                        ' the next row; on the last row nothing opens.
                        If subItemIndex = _CURVE_TARGET_COLUMN Then
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subItemIndex + 2)
                        ElseIf (subItemIndex < subItemCount - 1) Then
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subItemIndex + 1)
                        ElseIf (item.Index + 1 < itemCount) Then
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index + 1), 0)
                        End If
                    End If
                Case Keys.Right
                    'Only act when
                    If _listViewEditTextbox.Text.Length > textBoxPositon Then
                        designatedHandle = False
                    ElseIf _curvesListViewEx.EndEditing(True) Then
                        If subItemIndex = _CURVE_TARGET_COLUMN Then
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subItemIndex + 2)
                        ElseIf (subItemIndex < subItemCount - 1) Then
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subItemIndex + 1)
                        ElseIf (item.Index + 1 < itemCount) Then
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index + 1), 0)
                        End If
                    End If
                Case Keys.Left
                    'Only act when
                    If textBoxPositon <> 0 Then
                        designatedHandle = False
                    ElseIf _curvesListViewEx.EndEditing(True) Then
                        If subItemIndex = _CURVE_DESCRIPTION_COLUMN Then
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subItemIndex - 2)
                        ElseIf (subItemIndex > 0) Then
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subItemIndex - 1)
                        ElseIf (item.Index > 0) Then
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index - 1), subItemCount - 1)
                        End If
                    End If
                Case Keys.Up
                    ' If the commit fails or the first row is being edited, focus returns to the
                    ' list view instead.
                    If _curvesListViewEx.EndEditing(True) AndAlso (item.Index > 0) Then
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index - 1), subItemIndex)
                    Else
                        _curvesListViewEx.Focus()
                    End If
                Case Keys.Enter, Keys.Down
                    ' Enter and Down both commit and then open the same column in the next row; on
                    ' the last row only the commit happens.
                    If _curvesListViewEx.EndEditing(True) AndAlso (item.Index < itemCount - 1) Then
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index + 1), subItemIndex)
                    End If
                Case Else
                    designatedHandle = False
            End Select
            ' Keys handled here are marked so the text box does not also act on them; all other
            ' keys reach it unchanged.
            e.Handled = designatedHandle

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ' Column sort
    Private Sub _curvesListViewEx_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _curvesListViewEx.ColumnClick
        Try
            ' BeginUpdate and EndUpdate keep the list from repainting while the sorter reorders
            ' it.
            _curvesListViewEx.BeginUpdate()
            _listViewSorter.SortListView(_curvesListViewEx, e.Column)
            _curvesListViewEx.EndUpdate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _listViewEditTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _listViewEditTextbox.TextChanged
        Try
            ' The list view's edited sub-item follows both clicks and keyboard navigation.
            If _curvesListViewEx.LastEditedSubItem = _CURVE_LIGAND_CONCENTRATION_COLUMN Then
                CheckNumericInput(_listViewEditTextbox)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Validates a finished cell edit and writes it to the Curve in the row's Tag. Setting e.Cancel
    ''' rejects the edit, and changes to e.DisplayText alter what the cell shows.
    ''' </summary>
    Private Sub _curvesListViewEx_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _curvesListViewEx.OnSubItemEndEditing
        'This event is raised prior to the data actually change in the listview.
        'It is possible to "manipulate" the text in event handler by changing e.DisplayText.
        'The content of e.DisplayText after the event is fired will be applied to the listview.
        Dim curve As Curve, ligandConc As Double
        Try
            'Return if editing not enabled
            If Not _editableCurveData Then
                Exit Sub
            End If

            ' Unchanged text leaves the curve and its IsDirty flag alone.
            If e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text) Then
                'Nothing to do
                Exit Sub
            End If

            curve = DirectCast(e.Item.Tag, Curve)
            Select Case e.SubItemIndex
                Case _CURVE_NAME_COLUMN
                    'Name may not be identically with other curve names!
                    If _run.ContainsCurveName(e.DisplayText) Then
                        MsgBox("The curve name must be unique.", MsgBoxStyle.Information, "TraceDrawer")
                        e.Cancel = True
                    Else
                        curve.Name = e.DisplayText
                    End If
                Case _CURVE_LIGAND_COLUMN
                    curve.Ligand = e.DisplayText
                Case _CURVE_LIGAND_CONCENTRATION_COLUMN
                    ' An emptied cell is treated as zero, so it passes parsing and stores 0.
                    If e.DisplayText.Length < 1 Then                               'Set to zero
                        e.DisplayText = "0"
                    End If
                    ' Parsed values are stored, and the cell text is rewritten in the display
                    ' format. Non-numeric text shows a message, keeps focus in the editor and
                    ' cancels, so the old value stays.
                    If StringToDouble(e.DisplayText, ligandConc) Then
                        curve.LigandConcentration = ligandConc
                        'Because for instance 1+59E-9 would be 1.59E-7 we convert the value again
                        If ligandConc = 0 Then
                            e.DisplayText = ligandConc.ToString
                        Else
                            e.DisplayText = ligandConc.ToString(Global._preferences.NumberFormatScientific)
                        End If
                    Else
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                        _listViewEditTextbox.Focus()
                        e.Cancel = True
                    End If
                Case _CURVE_TARGET_COLUMN
                    curve.Target = e.DisplayText
                Case _CURVE_DESCRIPTION_COLUMN
                    curve.Description = e.DisplayText
                ' Any other index, such as the Source column, throws, and the Catch hands the
                ' exception to OnException.
                Case Else
                    Throw New Exception("Unknown column")
            End Select

            ' Flags the curve as changed once a column case has run.
            curve.IsDirty = True

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the shared text box editor over the clicked cell, except in the Source column (4), and
    ''' records the column.
    ''' </summary>
    Private Sub _curvesListViewEx_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _curvesListViewEx.OnSubItemClicked
        Try
            If Not _editableCurveData Then
                Exit Sub
            End If

            'Ignore run id column
            If e.SubItemIndex <> _CURVE_SOURCE_COLUMN Then
                _editedColumn = e.SubItemIndex
                _curvesListViewEx.StartEditing(_listViewEditTextbox, e.Item, e.SubItemIndex)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try


    End Sub
    Private Sub _runPropertyGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles _runPropertyGrid.PropertyValueChanged
        'This event is raised after the data actually change in the grid.
        Try
            ' The changed row's label names the property in _run, and the new value is converted
            ' to a string with CStr.
            _run.UpdatePropertyValue(e.ChangedItem.Label, CStr(e.ChangedItem.Value))
        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub

    Private Sub _runListBox_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _runListBox.SelectedValueChanged
        Try
            'Nothing to do
            If Not _overlayMode Then
                Exit Sub
            End If

            ' Turns the selected display name back into an ID through _nameIdHash and fetches that
            ' source run from the overlay. If the overlay cannot resolve it, the grid and
            ' description stay as they were.
            Dim run As Run = _overlay.GetRun(_nameIdHash(_runListBox.SelectedItem.ToString).ToString)
            If run IsNot Nothing Then
                PopulateProperties(run)
                _runDescriptionTextBox.Text = run.Description
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _copyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _copyButton.Click
        Try
            ' Finally restores the default cursor even if building the text or writing to the
            ' clipboard fails.
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            CopyContentToClipboard()
        Catch ex As Exception
            OnException(ex)
        Finally
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End Try

    End Sub

    Private Sub _cancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        ' Setting DialogResult closes the modal dialog, and ShowDialog reads the value to decide
        ' whether to copy changes back.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        If Not Me.Modal Then
            Me.Close()
        End If
    End Sub

#Region "Combobox color stuff"
    ''' <summary>
    ''' Owner-draws each entry as a 14 by 14 swatch at the item's top-left corner, followed 15
    ''' pixels to the right by the colour's name, or "None" for Color.Empty.
    ''' </summary>
    Private Sub _colorComboBox_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs) Handles _colorComboBox.DrawItem
        Try
            e.DrawBackground()

            ' A negative index means there is no item to draw; then only the background and focus
            ' rectangle are painted.
            If e.Index >= 0 Then
                Dim itemColor As Color = CType(_colorComboBox.Items(e.Index), Color)
                Using brush As New SolidBrush(itemColor)
                    Dim r1 As Rectangle = e.Bounds
                    r1.Height = 14
                    r1.Width = 14

                    e.Graphics.FillRectangle(brush, r1)

                    Dim r2 As Rectangle = e.Bounds
                    r2.Offset(15, 0)

                    If itemColor = Color.Empty Then
                        e.Graphics.DrawString("None", e.Font, Brushes.Black, r2)
                    Else
                        e.Graphics.DrawString(itemColor.Name, e.Font, Brushes.Black, r2)
                    End If
                End Using
            End If

            e.DrawFocusRectangle()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
#End Region

End Class
