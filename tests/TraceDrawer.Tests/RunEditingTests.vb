' Edits runs, overlays and curves by calling MainForm's private handlers and the protected
' overrides of its controls by reflection, as a mouse or keyboard would. xUnit makes a new
' instance per test, so the constructor starts each test on the sample project with runs A and B,
' and A current. Handler finds a method on the target's type or the nearest base type declaring
' it. Drag raises the enter, over and drop sequence with a Hashtable of runs keyed by ID.
' SelectCurves clears the selection and then picks curves of the current run by name. Most steps
' end by checking the undo menu text, which shows that the edit left an undo point.
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Runs, overlays and curve editing through MainForm's own handlers (the ones its buttons, menus
''' and miniatures call), behind the licence check, on the two-run sample project.
''' </summary>
Public Class RunEditingTests
    Inherits TestStart

    ''' <summary>
    ''' Includes both public and non-public instance members, so private handlers and protected
    ''' overrides are found.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    Public Sub New()
        Start(_sample)
    End Sub

    ''' <summary>Calls a handler of MainForm (or another object) by name.</summary>
    Private Sub Handler(name As String, ParamArray args() As Object)
        Handler(_form, name, args)
    End Sub

    ''' <summary>
    ''' Searches with DeclaredOnly while walking up the base types, so a protected override declared
    ''' on a framework class, such as Control.OnClick, is found. If no type declares the name, t
    ''' becomes Nothing and the loop throws. Several overloads declared on one type make GetMethod
    ''' throw AmbiguousMatchException.
    ''' </summary>
    Private Shared Sub Handler(target As Object, name As String, ParamArray args() As Object)
        Dim t As Type = target.GetType()
        Do Until t.GetMethod(name, Flags Or BindingFlags.DeclaredOnly) IsNot Nothing
            t = t.BaseType
        Loop
        t.GetMethod(name, Flags Or BindingFlags.DeclaredOnly).Invoke(target, args)
    End Sub

    Private ReadOnly Property Chart As ZedGraph.ZedGraphControl
        Get
            Return DirectCast(GetType(MainForm).GetProperty("_chart", Flags).GetValue(_form), ZedGraph.ZedGraphControl)
        End Get
    End Property

    ''' <summary>A click on the button, as the mouse gives it (hidden tool panels included).</summary>
    Private Shared Sub Press(button As Control)
        ' Calls OnClick directly because Button.PerformClick does nothing while the button cannot
        ' be selected, as on a hidden panel.
        Handler(button, "OnClick", EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Reads a control the form exposes only through a non-public property, such as the offset
    ''' panel's text box and button.
    ''' </summary>
    Private Function Ctl(Of T)(name As String) As T
        Return DirectCast(GetType(MainForm).GetProperty(name, Flags).GetValue(_form), T)
    End Function

    Private Sub SelectCurves(ParamArray names() As String)
        ' Deselects everything first, so exactly the named curves end up selected. The names are
        ' looked up in the current run.
        _form._deselectAllCurvesButton.PerformClick()
        For Each n In names
            Handler("SelectCurves", [Global]._runCollection.CurrentRun.GetCurve(n), True, False)
        Next
    End Sub

    ''' <summary>
    ''' Fails the test when the curve gives no Y value at x, instead of returning an unset value.
    ''' </summary>
    Private Shared Function Y(c As Curve, x As Double) As Double
        Dim value As Double
        Assert.True(c.GetYValue(x, True, value))
        Return value
    End Function

    Private Function Mini(run As Run) As MiniatureChart
        ' The miniatures are kept in the form's private Hashtable, keyed by run ID.
        Return DirectCast(Field(Of Hashtable)(_form, "_miniatureCollection")(run.ID), MiniatureChart)
    End Function

    ''' <summary>What a mouse drag of the runs onto the target raises: DragEnter, DragOver, DragDrop.</summary>
    Private Sub Drag(target As Control, y As Integer, ParamArray runs() As Run)
        Dim hash As New Hashtable
        For Each r In runs
            hash.Add(r.ID, r)
        Next
        ' DragEventArgs carries screen coordinates, so the point is taken at the target's
        ' horizontal centre and the given y, then converted to screen space.
        Dim p As Point = target.PointToScreen(New Point(target.Width \ 2, y))
        Dim e As New DragEventArgs(New DataObject(hash), 0, p.X, p.Y, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None)
        Handler(target, "OnDragEnter", e)
        Handler(target, "OnDragOver", e)
        Handler(target, "OnDragDrop", e)
    End Sub

    Private Shared Function RunOf(id As String) As Run
        Return [Global]._runCollection(id)
    End Function

    Private Shared Function Ids() As String()
        Return [Global]._runCollection.GetRuns.Cast(Of Run).Select(Function(r) r.ID).ToArray()
    End Function

    Private Shared Function CurveNames(r As Run) As String()
        Return r.Curves.Cast(Of Curve).Select(Function(c) c.Name).ToArray()
    End Function

    Private ReadOnly Property UndoText As String
        Get
            Return _form._undoMenuItem.Text
        End Get
    End Property

    <Fact>
    Public Sub NewOverlayTakesDraggedRunsAndRefusesRepeatsAndOtherXUnits()
        ' The new button adds an empty overlay as the third item and makes it current.
        _form._newButton.PerformClick()
        Assert.Equal("&Undo 'Add new overlay'", UndoText)
        Dim overlay As Run = [Global]._runCollection.CurrentRun
        Assert.IsType(Of Overlay)(overlay)
        Assert.Equal(3, Ids.Length)

        ' Dropping A on the middle of the overlay's miniature adds A's two curves to the overlay.
        Drag(Mini(overlay), Mini(overlay).Height \ 2, RunOf("A"))
        Assert.Equal(2, overlay.Curves.Count)
        Assert.Equal("&Undo 'Add run to overlay '", UndoText)

        ' Onto the chart of the current overlay: A again, and B with an X axis that is not time.
        RunOf("B").XAxisUnit = Run.XAxisUnits.Other
        Answer(Sub() Drag(Chart, 10, RunOf("A"), RunOf("B")), "OK")
        Assert.Equal(2, overlay.Curves.Count)
        Dim message As String = Assert.Single(_messages)
        Assert.Contains("Run A - The item has already been added.", message)
        Assert.Contains("Run B - The X axis unit is unmatched.", message)

        ' Drag-Move near the top edge of A's miniature puts B above A.
        Drag(Mini(RunOf("A")), 2, RunOf("B"))
        Assert.Equal({"B", "A"}, Ids.Take(2))
    End Sub

    <Fact>
    Public Sub ManageItemsSelectsMovesSortsHighlightsDuplicatesAndRemoves()
        ' A left click at (5, 5) on A's miniature selects it, so the move-down button moves A
        ' below B.
        Handler(Mini(RunOf("A")), "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        _form._moveDownButton.PerformClick()
        Assert.Equal({"B", "A"}, Ids)
        _form._sortByNameMenuItem.PerformClick()
        Assert.Equal({"A", "B"}, Ids)
        ' Shift-click on B selects the range from the current run A.
        Handler("SelectRuns", RunOf("B"))
        Assert.Equal(2, _form.SelectedRuns.Count)

        Answer(Sub() _form._highlightSelectedMenuItem.PerformClick(),
               New Action(Of Form)(Sub(d)
                                       ' Colour index 2 is confirmed for both selected runs; both
                                       ' then carry the same non-empty mark colour.
                                       DirectCast(d, HighlightForm)._colorComboBox.SelectedIndex = 2
                                       DirectCast(d, HighlightForm)._okButton.PerformClick()
                                   End Sub))
        Assert.NotEqual(Color.Empty, RunOf("A").MarkColor)
        Assert.Equal(RunOf("A").MarkColor, RunOf("B").MarkColor)

        ' Duplicating plain runs is refused. Once the new overlay is current, duplicating it
        ' brings the count to four.
        Answer(Sub() _form._duplicateMenuItem.PerformClick(), "OK")
        Assert.Equal({"It is not allowed to duplicate run items."}, _messages)
        _form._newButton.PerformClick()
        _form._duplicateMenuItem.PerformClick()
        Assert.Equal(4, Ids.Length)
        Assert.StartsWith("&Undo 'Duplicate item ", UndoText)

        ' Selects B. The remove button answered "No" keeps it, and the miniature menu answered
        ' "Yes" removes it.
        Handler(Mini(RunOf("B")), "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Answer(Sub() Press(_form._removeButton), "No")
        Assert.Equal(4, Ids.Length)
        Answer(Sub() _form._miniRemoveMenuItem.PerformClick(), "Yes")
        Assert.DoesNotContain("B", Ids)
        Assert.Equal("&Undo 'Remove run Run B'", UndoText)
    End Sub

    <Fact>
    Public Sub RunPropertiesChangeTheDescriptionAndCopyTheTables()
        Answer(Sub() _form._miniPropertiesMenuItem.PerformClick(),
               New Action(Of Form)(Sub(d)
                                       Dim f As RunPropertyForm = DirectCast(d, RunPropertyForm)
                                       Assert.Equal(2, f._curvesListViewEx.Items.Count)
                                       f._descriptionTextbox.Text = "Changed"
                                       ' The copy button puts the run's property and curve tables
                                       ' on the clipboard as tab-separated text. OK then applies
                                       ' the new description.
                                       f._copyButton.PerformClick()
                                       f._okButton.PerformClick()
                                   End Sub))
        Assert.Equal("Changed", RunOf("A").Description)
        Dim copied As String = Clipboard.GetText()
        Assert.Contains("Run name:" & vbTab & "Run A", copied)
        Assert.Contains("Operator" & vbTab & "Anna", copied)
        Assert.Contains("A2", copied)
    End Sub

    <Fact>
    Public Sub AppearanceTabSetsColoursLinesTitlesTimeScaleAndLegend()
        ' Checking the radio button applies the colouring to the current run at once.
        _form._colorByAllSameRadiobutton.Checked = True
        Assert.Equal(Run.CurveColorBy.AllSame, RunOf("A").ColorBy)

        _form._selectAllCurvesButton.PerformClick()
        ' The colour is set before the dialog opens, so answering "OK" applies orange to the
        ' selected curves.
        _form._colorDialog.Color = Color.Orange
        Answer(Sub() Press(_form._curveColorBotton), "OK")
        Assert.Equal(Color.Orange.ToArgb, RunOf("A").GetCurve("A2").ZedGraphColor.ToArgb)
        _form._lineWidthComboBox.SelectedIndex = 2
        Assert.Equal(CInt(_form._lineWidthComboBox.SelectedItem), RunOf("A").GetCurve("A1").ZedGraphLineWidth)

        _form._titleTextbox.Text = "Title"
        ' The title is committed to the run's display name only through the LostFocus handler.
        Handler("PropertiesDescription_LostFocus", _form._titleTextbox, EventArgs.Empty)
        Assert.Equal("Title", RunOf("A").DisplayName)

        _form._timeMinutesRadioButton.Checked = True
        ' The Checked state alone is not enough; the click handler converts the run. An XMax of
        ' 0.5 minutes corresponds to 30 on the seconds scale.
        Press(_form._timeMinutesRadioButton)
        Assert.Equal(Run.XAxisUnits.Minutes, RunOf("A").XAxisUnit)
        Assert.Equal(0.5, RunOf("A").GetCurve("A1").XMax, 9)
        Assert.Equal("&Undo 'Time scale changed to Minutes'", UndoText)

        _form._legendCheckBox.Checked = Not _form._legendCheckBox.Checked
        ' Toggling the box from whatever state it had must leave the chart legend's visibility
        ' equal to it.
        Assert.Equal(_form._legendCheckBox.Checked, Chart.GraphPane.Legend.IsVisible)
    End Sub

    <Fact>
    Public Sub CurveListSelectsHidesRenamesRemovesAndReorders()
        _form._selectAllCurvesButton.PerformClick()
        Assert.Equal(2, _form.SelectedCurves.Count)
        SelectCurves("A1")
        Assert.Equal({"A1"}, _form.SelectedCurves.Keys.Cast(Of String))

        _form._hideSelectedMenuItem.PerformClick()
        Assert.False(RunOf("A").GetCurve("A1").Visible)
        _form._showSelectedMenuItem.PerformClick()
        Assert.True(RunOf("A").GetCurve("A1").Visible)

        Dim checks As Hashtable = Field(Of Hashtable)(_form, "_curveChecks")
        ' Hovering over A2's check box marks it as the curve the context menu acts on, so the
        ' rename after the popup applies to A2.
        Handler(_form, "OnMouseEnterCheckbox", checks("A2"), EventArgs.Empty)
        Handler("_curveCheckContextMenu_Popup", _form._curveCheckContextMenu, EventArgs.Empty)
        Answer(Sub() _form._renameCurveMenuItem.PerformClick(),
               New Action(Of Form)(Sub(d)
                                       DirectCast(d, NewNameForm)._nameTBox.Text = "Second"
                                       DirectCast(d, NewNameForm)._okButton.PerformClick()
                                   End Sub))
        Assert.Equal({"A1", "Second"}, CurveNames(RunOf("A")))
        Assert.Equal("&Undo 'Rename curve'", UndoText)

        Dim second As Control = DirectCast(checks("Second"), Control)
        Dim hash As New Hashtable From {{"A1", RunOf("A").GetCurve("A1")}}
        ' The drop point is near the bottom edge of the check box for "Second", so A1 moves below
        ' it.
        Dim p As Point = second.PointToScreen(New Point(2, second.Height - 1))
        Dim e As New DragEventArgs(New DataObject(hash), 0, p.X, p.Y, DragDropEffects.Move, DragDropEffects.None)
        Handler(second, "OnDragEnter", e)
        Handler(second, "OnDragOver", e)
        Handler(second, "OnDragDrop", e)
        Assert.Equal({"Second", "A1"}, CurveNames(RunOf("A")))

        ' A1 is still the selected curve, chosen earlier by SelectCurves, so A1 is the one
        ' removed.
        _form._removeSelectedCurveMenuItem.PerformClick()
        Assert.Equal({"Second"}, CurveNames(RunOf("A")))
        Assert.Equal("&Undo 'Remove curve(s)'", UndoText)
    End Sub

    <Fact>
    Public Sub ModificationTabCutsMovesOffsetsSplitsConcatsAndSubtracts()
        _form._selectAllCurvesButton.PerformClick()
        _form._curveExtentStartTextbox.Text = "10"
        _form._curveExtentEndTextbox.Text = "30"
        ' Cuts both curves to the range from 10 to 30, so A1 now starts at 10.
        Press(_form._curveExtentsApplyButton)
        Assert.Equal(10.0, RunOf("A").GetCurve("A1").XMin)
        Assert.Equal("&Undo 'Cut curve(s)'", UndoText)

        _form._moveCurvesDeltaXTextbox.Text = "0"
        _form._moveCurvesDeltaYTextbox.Text = "1"
        Press(_form._curveMoveApplyButton)
        ' A1 was 2 at x = 10, and the move of +1 in Y gives 3.
        Assert.Equal(3.0, Y(RunOf("A").GetCurve("A1"), 10))
        Assert.Equal("&Undo 'Move curve(s)'", UndoText)

        _form._cutSpikesStartTextBox.Text = "12"
        _form._cutSpikesEndTextBox.Text = "18"
        Answer(Sub() Press(_form._cutSpikesApplyButton), "OK")
        Assert.Equal("&Undo 'Cut spikes'", UndoText)

        ' Offsets the curves so they are zero at x = 30; A2's value there becomes 0.
        Ctl(Of TextBox)("_offsetYzeroTextbox").Text = "30"
        Press(Ctl(Of Button)("_offsetApplyButton"))
        Assert.Equal(0.0, Y(RunOf("A").GetCurve("A2"), 30))
        ' Strips ".00" and ",00" so the check holds under either decimal separator.
        Assert.Equal("&Undo 'Curve offset by X value 30'", UndoText.Replace(".00", "").Replace(",00", ""))

        ' Split, concat and subtraction work in overlays only.
        Answer(Sub() Press(_form._curveSplitApplyButton), "OK")
        Assert.Equal("Curve split is only allowed in overlays.", _messages.Last)
        _form._newButton.PerformClick()
        Dim overlay As Run = [Global]._runCollection.CurrentRun
        ' Drags A onto the chart of the new current overlay, copying its curves there. names(0) is
        ' then split at x = 20 into two pieces, giving three curves.
        Drag(Chart, 10, RunOf("A"))
        Dim names As String() = CurveNames(overlay)
        SelectCurves(names(0))
        _form._curveSplitXvalueTextbox.Text = "20"
        Press(_form._curveSplitApplyButton)
        Assert.Equal(3, overlay.Curves.Count)
        Assert.Equal("&Undo 'Split curve(s)'", UndoText)

        ' Selects both pieces, found by containing the original name, and concatenates them back
        ' into one curve, leaving two.
        SelectCurves(CurveNames(overlay).Where(Function(n) n.Contains(names(0))).ToArray())
        Press(_form._curveConcatApplyButton)
        Assert.Contains("Concatinated curve", CurveNames(overlay))
        Assert.Equal(2, overlay.Curves.Count)

        ' names(1) is selected and subtracted as the reference, with the original kept. The result
        ' is named after the concatenated curve minus the reference.
        SelectCurves(names(1))
        _form._curveSubtractionKeepOriginalCheckbox.Checked = True
        Press(_form._curveSubtractionApplyButton)
        Assert.Contains("Concatinated curve - Reference curve", CurveNames(overlay))
        Assert.Equal("&Undo 'Reference subtraction'", UndoText)
    End Sub

    <Fact>
    Public Sub ScalingTabScalesNormalizesReducesAndDifferentiates()
        _form._selectAllCurvesButton.PerformClick()
        _form._xScaleTextbox.Text = "1"
        _form._yScaleTextbox.Text = "2"
        Press(_form._curveScaleApplyButton)
        ' A1 was 2 at x = 10, and the Y factor of 2 gives 4.
        Assert.Equal(4.0, Y(RunOf("A").GetCurve("A1"), 10))
        Assert.Equal("&Undo 'Scale curve(s)'", UndoText)

        ' Moves the second cursor to x = 30, the point the normalization uses. With zero
        ' normalization off, A2 at 30 becomes 100 %.
        Field(Of ZedGraph.LineObj)(_form, "_cursor2").Location.X = 30
        _form._normalizeZeroCheckBox.Checked = False
        Press(_form._normalizeButton)
        Assert.Equal(100.0, Y(RunOf("A").GetCurve("A2"), 30), 9)
        Assert.Equal("Normalized (%)", RunOf("A").YAxisLabel)

        ' The derivative goes into a new overlay that becomes current. Its Y label gets a
        ' per-second unit.
        _form._derivativeNewOverlayCheckBox.Checked = True
        Press(_form._derivativeApplyButton)
        Dim differentiated As Run = [Global]._runCollection.CurrentRun
        Assert.Equal("Differentiated Run A", differentiated.DisplayName)
        Assert.EndsWith("/s", differentiated.YAxisLabel)
        Assert.Equal("&Undo 'Differentiate data'", UndoText)

        _form._selectAllCurvesButton.PerformClick()
        Dim before As Integer = DirectCast(differentiated.Curves(0), Curve).NumberOfPoints
        ' A reduction factor of 2 must lower the point count of the differentiated overlay's first
        ' curve.
        _form._dataReductionFactorTextBoxEx.Text = "2"
        Press(_form._dataReductionButton)
        Assert.True(DirectCast(differentiated.Curves(0), Curve).NumberOfPoints < before)
        Assert.Equal("&Undo 'Reduce data'", UndoText)
    End Sub

    ''' <summary>
    ''' The tool panels of the Modification and Scaling tabs show: each one's window sits in its
    ''' page's window (under Mono one made before its parent stays apart, and the page is empty).
    ''' </summary>
    <Fact>
    Public Sub ModificationAndScalingTabsShowTheirPanels()
        For Each panel As CollapsiblePanel In {_form._offsetPanel, _form._curveScalePanel}
            ' Selecting the tab shows its page, so the panel's window should have been created
            ' inside the page's window.
            _form._toolsTabControl.SelectedTab = DirectCast(panel.Parent, TabPage)
            Assert.Equal(panel.Parent.Handle, NativeParent(panel))
        Next
    End Sub

    <Fact>
    Public Sub CurveIntervalsAddWithWidthAndBaseShowStatisticsRemoveAndSort()
        _form._toolsTabControl.SelectedTab = _form._curveIntervalsTab
        _form._selectAllCurvesButton.PerformClick()
        _form._intervalNameTextBox.Text = "Base"
        _form._intervalStartTextBox.Text = "0"
        _form._intervalEndTextBox.Text = "10"
        ' Adds the interval "Base" from 0 to 10 to every selected curve, A1 and A2.
        Press(_form._intervalAddButton)
        Assert.Equal("&Undo 'Add curve interval ""Base""'", UndoText)

        _form._intervalNameTextBox.Text = "Late"
        _form._intervalWidthCheckBox.Checked = True
        _form._intervalWidthTextBox.Text = "10"
        _form._intervalStartTextBox.Text = "20"
        ' With width mode on, the end is computed from the start: 20 + 10 = 30.
        Assert.Equal(30.0, CDbl(_form._intervalEndTextBox.Text))
        _form._intervalRelativeToCombo.SelectedItem = "Base"
        Press(_form._intervalAddButton)

        Dim rows = _form._intervalListView.Items.Cast(Of ListViewItem).ToArray()
        ' Two intervals on two curves give four rows.
        Assert.Equal(4, rows.Length)
        Dim late As ListViewItem = rows.First(Function(r) r.Text = "Late" AndAlso r.SubItems(1).Text = "A1")
        Assert.Equal(3.75, CDbl(late.SubItems(5).Text), 2)
        ' Column 10 shows the base interval that the "Late" row is measured against.
        Assert.Equal("Base", late.SubItems(10).Text)
        Assert.NotEqual("-", late.SubItems(11).Text)

        ' Clicking column 0 sorts by name, so "Base" comes first.
        Handler("_curveIntervalListView_ColumnClick", _form._intervalListView, New ColumnClickEventArgs(0))
        Assert.Equal("Base", _form._intervalListView.Items(0).Text)

        For Each row As ListViewItem In _form._intervalListView.Items
            row.Selected = True
        Next
        Handler("_intervalListView_Click", _form._intervalListView, EventArgs.Empty)
        ' All rows are selected, but only the "Late" rows go. The "Base" rows stay, with one
        ' message saying some intervals cannot be removed.
        Answer(Sub() Press(_form._intervalRemoveButton), "OK")
        Assert.Contains("cannot be removed", Assert.Single(_messages))
        Assert.Equal({"Base"}, _form._intervalListView.Items.Cast(Of ListViewItem).Select(Function(r) r.Text).Distinct())
        Assert.Equal("&Undo 'Remove curve interval(s)'", UndoText)
    End Sub

    <Fact>
    Public Sub ViewMenuSetsTheEventAndIntervalDisplayModes()
        _form._eventMarkerMenuItem.PerformClick()
        _form._intervalNameMenuItem.PerformClick()
        Assert.True(_form._eventMarkerMenuItem.Checked)
        Assert.False(_form._eventNoneMenuItem.Checked)
        Assert.True(_form._intervalNameMenuItem.Checked)
        ' The menu choices are stored in the session state under these keys, which is where a
        ' later start reads them from.
        Assert.Equal("Marker", [Global]._sessionState.GetState("showEventType", ""))
        Assert.Equal("MarkerAndName", [Global]._sessionState.GetState("showIntervalType", ""))
    End Sub
End Class
