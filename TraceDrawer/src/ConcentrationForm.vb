Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Windows.Forms
Imports ZedGraph
Imports System.Diagnostics
Imports System.ComponentModel

''' <summary>
''' Lets the user page through copies of the visible curves and edit, per curve name, a list of
''' ConcentrationChange entries whose times are stored multiplied by Run.GetXUnitScaleValue and
''' shown divided by it. ShowDialog copies the input in, then PopulateData rebuilds the chart
''' (curve, coordinate text, vertical cursor, one shaded BoxObj per interval) and the list view (a
''' concentration row, then a Remove row) for the curve at _curveIndex. Every edit path (Add button,
''' list-view edit, Remove click, context menu) changes the list in _concChanges and then calls
''' PopulateData again. The cursor and the time text box mirror each other, and _cursorsSetByCode
''' stops the echo between them. The caller's Hashtable and change objects are left untouched; after
''' OK, ConcentrationChanges returns the edited copy, and after Cancel it returns Nothing.
''' </summary>
Public Class ConcentrationForm

#Region "Chart declares"
    ''' <summary>
    ''' Tag values put on the coordinate text and the cursor line, so chart objects can be told
    ''' apart by Tag.
    ''' </summary>
    Public Const CHART_COORD As String = "Coord"
    Public Const CHART_CURSOR As String = "Cursor"
#End Region

    ''' <summary>
    ''' {0} is the 1-based curve number and {1} the number of curves copied in, for example
    ''' "Concentration changes: 2 (5)".
    ''' </summary>
    Private Const _FORM_TEXT As String = "Concentration changes: {0} ({1})"
    Private Const _FORM_TEXT_READONLY As String = "Concentration changes: {0} ({1}) READ-ONLY"
    Private Const _BUTTON_TEXT_NEXT As String = "&Next"
    Private Const _BUTTON_TEXT_BACK As String = "&Back"
    Private Const _BUTTON_TEXT_DONE As String = "&Done"
    Private _readonly As Boolean
    ''' <summary>
    ''' Clones of the visible curves only; _curveIndex indexes this list, not the caller's list.
    ''' </summary>
    Private _curves As ArrayList
    ''' <summary>
    ''' Maps a curve name to an ArrayList of ConcentrationChange, kept sorted by Sort after each
    ''' add. Times are in stored units, so they are divided by Run.GetXUnitScaleValue(_xAxisUnit)
    ''' before they are drawn or shown.
    ''' </summary>
    Private _concChanges As Hashtable
    Private _curveIndex As Integer
    Private _currentCurve As Curve
    Private _xAxisUnit As Run.XAxisUnits
    ''' <summary>
    ''' Set by any edit; only the Close button reads it, to decide whether to ask about saving.
    ''' </summary>
    Private _isDirty As Boolean
    ''' <summary>
    ''' Gives the fill colour for each chart region in turn; Initialize loads it with two shades.
    ''' </summary>
    Private _colorRotator As ColorRotator

#Region "Chart declares"
    Private WithEvents _zoomToExtentsMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' The single vertical cursor; its X is in axis units and it spans the full chart height. It is
    ''' created once and re-added after each GraphObjList.Clear.
    ''' </summary>
    Private _cursor1 As LineObj
    Private _coords As TextObj
#End Region

    ''' <summary>
    ''' Recorded on mouse down in the list view; the context menu reads its Tag (the change's stored
    ''' time) to know which change to update.
    ''' </summary>
    Private _clickedSubItem As System.Windows.Forms.ListViewItem.ListViewSubItem
    Private _clickedRow As Integer
    Private _clickedPoint As New PointF
    Private _startX As Double
    Private _startY As Double
    Private _mouseStartClick As Point

    Private _isDragCursor As Boolean = False
    Private _dragCursor As LineObj
    Private _startPair As PointPair
    ''' <summary>
    ''' True only while UpdateCursorFeedbackControl writes the time box, so _timeTextBox_TextChanged
    ''' does not move the cursor back in response.
    ''' </summary>
    Private _cursorsSetByCode As Boolean

#Region "Chart region declares"
    ''' <summary>
    ''' One BoxObj per interval, in the same order as the list view's concentration columns: column
    ''' k (k &gt;= 1) maps to _regions(k - 1).
    ''' </summary>
    Private _regions As ArrayList
    Private _selectedRegion As BoxObj
    Private _lastRegionColor As Color
    Private _boldFont As Font
    ''' <summary>
    ''' Subitem (column) index of the last clicked or edited cell; HighlightChartRegion subtracts 1
    ''' from it to find the region.
    ''' </summary>
    Private _selectedSubItemIndex As Integer
#End Region

#Region "Form functions"
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Initialize()

        ' The mouse-down handler is wired here by hand rather than by Handles; it starts the
        ' cursor drag that the mouse move and mouse up handlers continue.
        AddHandler _chart.MouseDownEvent, AddressOf _chart_MouseDownEvent
    End Sub

    ''' <summary>
    ''' The values passed in must cover every curve that is shown: PopulateChartRegions reads the
    ''' change list of each displayed curve without a null check. With no visible curve it returns
    ''' Cancel without showing.
    ''' </summary>
    Public Function ShowDialog(ByVal curves As ArrayList, ByVal concentrationChanges As Hashtable, ByVal xUnit As Run.XAxisUnits, ByVal yUnit As String, ByVal showReadOnly As Boolean) As DialogResult
        _readonly = showReadOnly
        _chart.GraphPane.XAxis.Title.Text = "Time (" + xUnit.ToString() + ")"
        _chart.GraphPane.YAxis.Title.Text = yUnit
        _xAxisUnit = xUnit
        _timeUnitLabel.Text = xUnit.ToString()
        ' The unit label auto-sizes to the unit name, so the Add button is moved to sit 8 pixels
        ' right of it.
        _addChangeButton.Left = _timeUnitLabel.Left + _timeUnitLabel.Width + 8
        CopyInData(curves, concentrationChanges)
        If _curves.Count = 0 Then
            _concChanges = Nothing
            Return Windows.Forms.DialogResult.Cancel
        End If
        ' The Done text and read-only disabling are decided from _curves, which holds only the
        ' visible curves and is also what paging uses.
        If _curves.Count = 1 Then
            _nextButton.Text = _BUTTON_TEXT_DONE
            If _readonly = True Then
                _nextButton.Enabled = False
            End If
        End If
        _backButton.Enabled = False
        ' Cursor reset here uses whatever X scale the chart has before the first ZoomToExtents;
        ' the Shown handler populates again so the reset uses the computed scale.
        PopulateData(True, True)
        If _readonly = True Then
            _addChangeButton.Enabled = False
            _concTextBox.Enabled = False
            _timeTextBox.Enabled = False
            _concentrationListView.Editable = False
        End If
        ' Any close that is not Cancel is reported as OK; on Cancel the copied changes are
        ' dropped, so ConcentrationChanges returns Nothing.
        Dim returnValue As DialogResult = MyBase.ShowDialog()
        If returnValue = Windows.Forms.DialogResult.Cancel Then
            _concChanges = Nothing
            Return Windows.Forms.DialogResult.Cancel
        End If
        Return Windows.Forms.DialogResult.OK
    End Function

    Public ReadOnly Property ConcentrationChanges() As Hashtable
        Get
            Return _concChanges
        End Get
    End Property

    Private Sub Initialize()
        _curves = New ArrayList
        _concChanges = New Hashtable
        _curveIndex = 0
        _isDirty = False
        _colorRotator = New ColorRotator
        ' The second colour is the first with alpha 180, so neighbouring regions alternate between
        ' an opaque and a semi-transparent version of the same green.
        _colorRotator.SetColors(New Color() _
                                {Color.FromArgb(224, 238, 215), _
                                 Color.FromArgb(180, 224, 238, 215)})
        'Turn off item spacing by removing space for image
        Dim l As New ImageList
        ' No images are added to this list; it is assigned only so its 18-pixel image size sets
        ' the row height of the list view.
        l.ImageSize = New Size(18, 18)
        _concentrationListView.SmallImageList = l
        InitChart()
    End Sub

    Private Sub InitChart()
        _chart.GraphPane.XAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.YAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.IsFontsScaled = False
        _chart.GraphPane.Legend.IsVisible = False
        _chart.GraphPane.CurveList.Clear()
        _chart.GraphPane.GraphObjList.Clear()
        ' The top and right tics and the chart border all follow the same preference, so the
        ' opposite axes appear or disappear together.
        _chart.GraphPane.XAxis.MajorTic.IsOpposite = Global._preferences.ShowRightTopAxis
        _chart.GraphPane.XAxis.MinorTic.IsOpposite = Global._preferences.ShowRightTopAxis
        _chart.GraphPane.YAxis.MajorTic.IsOpposite = Global._preferences.ShowRightTopAxis
        _chart.GraphPane.YAxis.MinorTic.IsOpposite = Global._preferences.ShowRightTopAxis
        _chart.GraphPane.Chart.Border.IsVisible = Global._preferences.ShowRightTopAxis
        ' Auto-scaling leaves 1% of the range below the data and 5% above it on both axes.
        _chart.GraphPane.XAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.XAxis.Scale.MaxGrace = 0.05
        _chart.GraphPane.XAxis.Type = AxisType.Linear
        _chart.GraphPane.XAxis.Scale.MaxAuto = True
        _chart.GraphPane.XAxis.Scale.MinAuto = True
        _chart.GraphPane.YAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MaxGrace = 0.05
        _chart.GraphPane.YAxis.Type = AxisType.Linear
        _chart.GraphPane.YAxis.Scale.MaxAuto = True
        _chart.GraphPane.YAxis.Scale.MinAuto = True
        InitalizeCoords()
        InitializeCursors(True)
    End Sub

    Private Sub InitalizeCoords()
        ' Created once and reused; PopulateData clears GraphObjList every time, so the object is
        ' only re-added when missing.
        If _coords Is Nothing Then
            _coords = New TextObj
            _coords.Tag = CHART_COORD
            _coords.Text = String.Format("({0},{1})", "0", "0")
            _coords.FontSpec.Border.IsVisible = False
            _coords.FontSpec.Fill.IsVisible = False
            _coords.ZOrder = ZOrder.A_InFront
            ' Pane fraction (0, 1) with left and bottom alignment puts the text in the bottom-left
            ' corner of the whole pane, outside the chart rectangle.
            _coords.Location = New Location(0, 1, CoordType.PaneFraction)
            _coords.Location.AlignH = AlignH.Left
            _coords.Location.AlignV = AlignV.Bottom
        End If
        If Not _chart.GraphPane.GraphObjList.IndexOf(_coords) > -1 Then
            _chart.GraphPane.GraphObjList.Add(_coords)
        End If
    End Sub

    Private Sub InitializeCursors(ByVal resetCursor As Boolean)
        ' Middle of the current X scale, for example 1730 for a scale from 60 to 3400.
        Dim pos As Double = (_chart.GraphPane.XAxis.Scale.Max + _chart.GraphPane.XAxis.Scale.Min) / 2
        If _cursor1 Is Nothing Then
            _cursor1 = New LineObj(Color.Black, pos, 0, pos, 1.0)
            _cursor1.Tag = CHART_CURSOR
            _cursor1.Line.Width = 2
            ' X is in axis units and Y in chart fractions, so the line from Y 0 to 1 always runs
            ' the full chart height whatever the Y zoom.
            _cursor1.Location.CoordinateFrame = CoordType.XScaleYChartFraction
            _cursor1.IsVisible = True
        End If
        If resetCursor = True Then
            _cursor1.Location.X = pos
        End If
        ' Added without a duplicate check, so the caller must have cleared GraphObjList first, as
        ' InitChart and PopulateData do.
        _chart.GraphPane.GraphObjList.Add(_cursor1)
        UpdateCursorFeedbackControl()
    End Sub

    Private Sub CopyInData(ByVal curves As ArrayList, ByVal concChanges As Hashtable)
        ' Copy in the curves
        _curves = New ArrayList
        ' Hidden curves are skipped entirely and never appear in the dialog.
        For Each curve As Curve In curves
            If curve.Visible = True Then
                _curves.Add(curve.Clone())
            End If
        Next
        ' And the concentration changes
        Dim change As ConcentrationChange
        _concChanges = New Hashtable
        ' Each change is copied into a new ConcentrationChange, so edits never touch the caller's
        ' objects. A key whose list is empty gets no entry, because the entry is only created
        ' inside the inner loop.
        For Each key As String In concChanges.Keys
            Dim destinationChanges As ArrayList
            For Each change In CType(concChanges(key), ArrayList)
                If _concChanges.ContainsKey(key) Then
                    destinationChanges = CType(_concChanges(key), ArrayList)
                Else
                    destinationChanges = New ArrayList
                    _concChanges.Add(key, destinationChanges)
                End If
                destinationChanges.Add(New ConcentrationChange(change.TimePoint, change.Concentration))
            Next
        Next
    End Sub

    ''' <summary>
    ''' resetCursor moves the cursor to the middle of the X axis, otherwise it keeps its X;
    ''' updateListview rebuilds the list view, which is skipped after an in-place edit because the
    ''' list already shows the new text.
    ''' </summary>
    Private Sub PopulateData(ByVal resetCursor As Boolean, ByVal updateListview As Boolean)
        _currentCurve = _curves(_curveIndex)
        If _readonly = True Then
            Me.Text = String.Format(_FORM_TEXT_READONLY, _curveIndex + 1, _curves.Count)
        Else
            Me.Text = String.Format(_FORM_TEXT, _curveIndex + 1, _curves.Count)
        End If
        ' Everything is cleared and rebuilt from _concChanges, so chart objects from the previous
        ' curve or previous state never linger.
        _chart.GraphPane.CurveList.Clear()
        _chart.GraphPane.GraphObjList.Clear()
        _chart.GraphPane.CurveList.Add(_currentCurve.ZedGraphCurve)
        _chart.GraphPane.Title.Text = _currentCurve.Name
        InitalizeCoords()
        InitializeCursors(resetCursor)
        ' The cursor was positioned before this zoom, so a reset cursor sits at the middle of the
        ' previous scale, not this curve's.
        ZoomToExtents()
        Dim changeList As ArrayList = CType(_concChanges(_currentCurve.Name), ArrayList)
        PopulateChartRegions(changeList)
        If updateListview = True Then
            PopulateListview(changeList)
        End If
    End Sub

    ''' <summary>
    ''' Each region runs from one change's time to the next and carries the earlier change's
    ''' concentration; the last region runs from the last change to the curve's XMax. With changes
    ''' at 0, 60 and 3400 and a scale value of 1, the regions are 0-60, 60-3400 and 3400-XMax. With
    ''' a single change, endX stays 0 and one region covers 0 to XMax.
    ''' </summary>
    Private Sub PopulateChartRegions(ByVal changeList As ArrayList)
        Dim changeG0 As ConcentrationChange = Nothing
        Dim changeG As ConcentrationChange
        _regions = New ArrayList
        Dim startX As Double
        Dim region As BoxObj
        Dim endX As Double
        For i As Integer = 0 To changeList.Count - 1
            changeG = CType(changeList(i), ConcentrationChange)
            If i > 0 Then
                endX = changeG.TimePoint / Run.GetXUnitScaleValue(_xAxisUnit)
                startX = changeG0.TimePoint / Run.GetXUnitScaleValue(_xAxisUnit)
                region = AddChartRegion(changeG0.Concentration, startX, endX, _colorRotator.GetNextColor)
                _regions.Add(region)
            End If
            changeG0 = changeG
        Next
        ' XMax is used without division because it is already in axis units, unlike the stored
        ' change times.
        region = AddChartRegion(changeG0.Concentration, endX, _currentCurve.XMax, _colorRotator.GetNextColor)
        _regions.Add(region)
    End Sub

    ''' <summary>
    ''' Restores the colour of the previously highlighted region before painting the new one, so
    ''' only one region is highlighted at a time.
    ''' </summary>
    Private Sub HighlightChartRegion()
        If _selectedRegion IsNot Nothing Then
            _selectedRegion.Fill.Color = _lastRegionColor
        End If
        ' Subitem 1 is the first concentration column, so it maps to region 0; this throws when
        ' _selectedSubItemIndex is 0.
        _selectedRegion = _regions.Item(_selectedSubItemIndex - 1)
        _lastRegionColor = _selectedRegion.Fill.Color
        _selectedRegion.Fill.Color = Global._preferences.SelectedColor
        _chart.Invalidate()
    End Sub

    ''' <summary>
    ''' Does nothing when no region is highlighted, so it can be called freely from edit-box hiding
    ''' and key handling.
    ''' </summary>
    Private Sub DeHighlightChartRegion()
        If _selectedRegion IsNot Nothing Then
            _selectedRegion.Fill.Color = _lastRegionColor
            _selectedRegion = Nothing
            _lastRegionColor = Nothing
            _chart.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Row 0 holds the curve name and one concentration per change, each tagged with the change's
    ''' stored time. Row 1 holds a blank under the first change and a Remove button under every
    ''' later one, and is shown only when the form is editable. Each column header names the
    ''' interval that starts at its change.
    ''' </summary>
    Private Sub PopulateListview(ByVal changeList As ArrayList)
        Dim firstPos As Double = 0
        _concentrationListView.BeginUpdate()
        ' Clear removes the columns as well as the items, so the designer's sample columns never
        ' survive a population.
        _concentrationListView.Clear()
        _concentrationListView.Columns.Add("Curve name", -2, HorizontalAlignment.Left)
        Dim item0 As New ListViewItem(_currentCurve.Name)
        Dim itemCrecent As New ListViewItem("")
        ' Needed so the Remove cells keep their own colours and bold font instead of the row's
        ' style.
        itemCrecent.UseItemStyleForSubItems = False
        Dim subitem As ListViewItem.ListViewSubItem
        If _boldFont Is Nothing Then _boldFont = New Font(_concentrationListView.Font, FontStyle.Bold)
        Dim boldFont As Font = _boldFont
        Dim change As ConcentrationChange
        Dim lastPos As Double
        Dim i As Integer
        ' Reset the color rotator so that the colors and listview & chart match
        _colorRotator.ResetRotator()
        For i = 1 To changeList.Count

            change = CType(changeList(i - 1), ConcentrationChange)
            lastPos = change.TimePoint / Run.GetXUnitScaleValue(_xAxisUnit)
            _concentrationListView.Columns.Add("", 50, HorizontalAlignment.Right)
            ' The header of the previous change's column is written once this change's time, its
            ' end, is known. With changes at 0 and 60 s, column 1 becomes "0 - 60 s".
            If i > 1 Then
                _concentrationListView.Columns.Item(i - 1).Text = String.Format("{0} - {1} {2}", _
                                                                                firstPos.ToString(Global._preferences.NumberFormat), _
                                                                                lastPos.ToString(Global._preferences.NumberFormat), _
                                                                                Run.GetXUnitShortName(_xAxisUnit))
            End If
            firstPos = lastPos
            Dim conc As Double = change.Concentration

            ' Tag holds the stored (unscaled) time; ConcentrationChangeUpdate and the context menu
            ' use it to find the change again.
            subitem = New ListViewItem.ListViewSubItem(item0, change.Concentration.ToString(Global._preferences.NumberFormatScientific))
            subitem.Tag = change.TimePoint
            item0.SubItems.Add(subitem)
            If (i > 1) Then
                itemCrecent.SubItems.Add(New ListViewItem.ListViewSubItem( _
                                         itemCrecent, _
                                         "Remove", _
                                         Color.Black, _
                                         Color.LightGray, _
                                         boldFont _
                                         ))
            Else
                itemCrecent.SubItems.Add("")
            End If
        Next
        ' After the loop i is changeList.Count + 1, so this names the last change's column, from
        ' its time to the curve's XMax.
        _concentrationListView.Columns.Item(i - 1).Text = String.Format("{0} - {1} {2}", _
                                               firstPos.ToString(Global._preferences.NumberFormat), _
                                               _currentCurve.XMax.ToString(Global._preferences.NumberFormat), _
                                               Run.GetXUnitShortName(_xAxisUnit))
        _concentrationListView.Items.Add(item0)
        If _readonly = False Then
            _concentrationListView.Items.Add(itemCrecent)
        End If
        ' Width -2 makes the last column fill the remaining space; the temporary column takes that
        ' role and is removed, so the real last column is sized to its contents.
        _concentrationListView.Columns.Add("", -2, HorizontalAlignment.Left)
        For Each c As ColumnHeader In _concentrationListView.Columns
            c.Width = -2
        Next
        _concentrationListView.Columns.RemoveAt(_concentrationListView.Columns.Count - 1)
        _concentrationListView.EndUpdate()
    End Sub

    ''' <summary>
    ''' Flipped on every region, so neighbouring concentration labels alternate between 3% and 9% of
    ''' the chart height and wide labels do not overlap.
    ''' </summary>
    Private _alternateLabel As Boolean
    Private Function AddChartRegion(ByVal conc As Double, ByVal startX As Double, ByVal stopX As Double, ByVal color As Color) As BoxObj
        _alternateLabel = Not _alternateLabel
        ' Height 1 in chart fractions from Y 0 gives a band over the full chart height between
        ' startX and stopX.
        Dim region As New BoxObj(startX, 0, stopX - startX, 1, color, color)
        region.Location.CoordinateFrame = CoordType.XScaleYChartFraction
        region.ZOrder = ZOrder.F_BehindGrid
        region.IsClippedToChartRect = True
        region.Link = Nothing
        _chart.GraphPane.GraphObjList.Add(region)
        Dim yPos As Double
        If _alternateLabel = True Then
            yPos = 0.03
        Else
            yPos = 0.09
        End If
        ' The label is centred horizontally in its region; a region from 60 to 3400 puts it at X
        ' 1730.
        Dim concText As New TextObj(conc.ToString(Global._preferences.NumberFormatScientific) + " M", region.Location.X + region.Location.Width / 2, yPos)
        concText.ZOrder = ZOrder.E_BehindCurves
        concText.Location.CoordinateFrame = CoordType.XScaleYChartFraction
        _chart.GraphPane.GraphObjList.Add(concText)
        Return region
    End Function

    Private Sub UpdateCoords(ByVal xCoord As Double, ByVal yCoord As Double)
        _coords.Text = String.Format("({0},{1})", xCoord.ToString(Global._preferences.NumberFormat), yCoord.ToString(Global._preferences.NumberFormat))
    End Sub

    Private Sub ZoomToExtents()
        ' Clearing the zoom stack stops a later double-click from popping back to a zoom from
        ' before the reset.
        _chart.GraphPane.ZoomStack.Clear()
        _chart.GraphPane.XAxis.Scale.MinAuto = True
        _chart.GraphPane.XAxis.Scale.MaxAuto = True
        _chart.GraphPane.YAxis.Scale.MinAuto = True
        _chart.GraphPane.YAxis.Scale.MaxAuto = True
        ' Redraw the graph
        _chart.AxisChange()
        _chart.Invalidate()
    End Sub

#End Region

    ''' <summary>
    ''' Looks up a change by time through BinarySearch, which needs the list in
    ''' ConcentrationChange's sort order. Index 0, the first change, falls to the final branch and
    ''' returns False, so the first change is never removed. A time that is not found returns False
    ''' only when the first change sits at the curve's XMin.
    ''' </summary>
    Private Function ConcentrationChangeRemove(ByVal timePoint As Double) As Boolean
        Dim changeList As ArrayList = CType(_concChanges(_currentCurve.Name), ArrayList)
        If changeList Is Nothing OrElse changeList.Count = 0 Then
            Return True
        End If
        Dim change As New ConcentrationChange(timePoint, 0)
        Dim index As Integer = changeList.BinarySearch(change)
        If index > 0 Then
            changeList.RemoveAt(index)
            Return True
        ElseIf index < 0 Then
            ' Check if this is the first item, then return false
            change = CType(changeList(0), ConcentrationChange)
            If change IsNot Nothing AndAlso change.TimePoint = _currentCurve.XMin Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Index is the list-view column, not the list position: column k removes change k - 1. With
    ''' changes at 0, 60 and 3400, index 2 removes the change at 60 and the region 0-3400 then
    ''' carries the first concentration. Column 1 (the first change) and columns past the end return
    ''' False; a missing or empty list returns True.
    ''' </summary>
    Private Function ConcentrationChangeRemove(ByVal index As Integer) As Boolean
        Dim changeList As ArrayList = CType(_concChanges(_currentCurve.Name), ArrayList)
        If changeList Is Nothing OrElse changeList.Count = 0 Then
            Return True
        End If
        If (index - 1) = 0 Then
            Return False
        End If
        If index > changeList.Count Then
            Return False
        Else
            changeList.RemoveAt(index - 1)
            Return True
        End If
    End Function

    ''' <summary>
    ''' TimePoint is a stored time, as taken from a subitem Tag. An existing change is updated in
    ''' place, so no re-sort is needed. Every call in this class passes addMissing False, so an
    ''' unknown time changes nothing.
    ''' </summary>
    Private Sub ConcentrationChangeUpdate(ByVal timePoint As Double, ByVal value As Double, ByVal addMissing As Boolean)
        Dim changeList As ArrayList = CType(_concChanges(_currentCurve.Name), ArrayList)
        Dim change As New ConcentrationChange(timePoint, value)
        Dim i As Integer = changeList.BinarySearch(change)
        If i >= 0 Then
            change = CType(changeList(i), ConcentrationChange)
            change.Concentration = value
        Else
            If addMissing = True Then
                change.Concentration = value
                changeList.Add(change)
                changeList.Sort()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Time is in axis units, as read from the cursor, and is checked against the curve's XMin and
    ''' XMax before scaling. With a scale value of 60, a cursor at 2 is stored as 120, and
    ''' PopulateChartRegions divides it back to 2.
    ''' </summary>
    Private Sub ConcentrationChangeAdd(ByVal time As Double, ByVal concentration As Double)
        If time < _currentCurve.XMin OrElse time > _currentCurve.XMax Then
            Throw New KineticException(KineticException.KineticExceptionType.ConcentrationChangeOutsideCurve, _currentCurve.Name)
        Else
            Dim change As New ConcentrationChange(time * Run.GetXUnitScaleValue(_xAxisUnit), concentration)
            Dim changeList As ArrayList
            If _concChanges.ContainsKey(_currentCurve.Name) Then
                changeList = CType(_concChanges(_currentCurve.Name), ArrayList)
                For Each c As ConcentrationChange In changeList
                    ' Duplicates are found by exact equality of the scaled times, so two times
                    ' that differ only in the last bits are both accepted.
                    If c.TimePoint = change.TimePoint Then
                        Throw New KineticException(KineticException.KineticExceptionType.OneConcentrationChangePerTimePointAllowed, _currentCurve.Name)
                    End If
                Next
                changeList.Add(change)
                ' Re-sorting keeps the list in the order that the region, column and binary-search
                ' code read by position.
                changeList.Sort()
            Else
                changeList = New ArrayList
                changeList.Add(change)
                _concChanges.Add(_currentCurve.Name, changeList)
            End If
        End If
    End Sub

#Region "Chart code"

    Private Sub _chart_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.DoubleClick
        Try
            ' Doubleckick 
            If _chart.GraphPane.IsZoomed Then
                _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
            End If
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returning False lets ZedGraph run its own mouse-up handling after the drag flag is cleared.
    ''' </summary>
    Private Function ZedGraphControl1_MouseUpEvent(ByVal zgControl As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean _
        Handles _chart.MouseUpEvent
        Try
            If _isDragCursor = True Then
                ' End the cursor drag
                _isDragCursor = False
            End If
            _chart.Cursor = Cursors.Default
            Return False
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function

    Private Function _chart_MouseMoveEvent(ByVal zgControl As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean _
        Handles _chart.MouseMoveEvent
        Try
            Dim pane As GraphPane = zgControl.GraphPane
            Dim mousePt As New PointF(e.X, e.Y)
            Dim newX, newY As Double
            ' Converts the mouse pixel to axis coordinates for the coordinate text and for the
            ' drag.
            pane.ReverseTransform(mousePt, newX, newY)
            UpdateCoords(newX, newY)
            _chart.Refresh()
            Dim changeX As Double = newX - _startX
            Dim changeY As Double = newY - _startY
            Dim obj As Object = Nothing
            Dim index As Integer
            ' While a cursor drag is active, the dragged line follows the mouse X and the time box
            ' is updated. Returning True keeps ZedGraph from also panning or zooming.
            If _isDragCursor = True AndAlso Not _dragCursor Is Nothing Then
                Dim newPt As New PointPair(_startPair.X + newX - _startX, _startPair.Y + newY - _startY)
                _dragCursor.Location.X = newX
                _chart.Cursor = Cursors.VSplit
                UpdateCursorFeedbackControl()
                _chart.Invalidate()
                Return True
            Else
                Dim found As Boolean
                Using g As Graphics = Me.CreateGraphics()
                    found = _chart.GraphPane.FindNearestObject(mousePt, g, obj, index)
                End Using
                If found Then
                    ' The split cursor is shown only over the cursor line with no modifier key
                    ' held, since modifier drags are left to ZedGraph.
                    If obj Is _cursor1 AndAlso ModifierKeys = Keys.None Then
                        _chart.Cursor = Cursors.VSplit
                    Else
                        _chart.Cursor = Cursors.Default
                    End If
                    _chart.Invalidate()
                    Return True
                Else
                    _chart.Cursor = Cursors.Default
                    Return False
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function

    Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraphControl, ByVal menu As ContextMenuStrip, ByVal mousePt As System.Drawing.Point, ByVal objState As ZedGraphControl.ContextMenuObjectState) _
            Handles _chart.ContextMenuBuilder
        Try
            Dim removeItems As New ArrayList
            Dim unzoomItem As ToolStripItem = Nothing
            Dim menu1 As ToolStripItem
            ' Items are collected first and removed afterwards, because removing from MenuItems
            ' while enumerating it would break the For Each. Matching is by ZedGraph's own menu
            ' texts, so only those exact labels are removed.
            For Each menu1 In menu.Items
                If menu1 IsNot Nothing Then
                    Select Case menu1.Text
                        Case "Copy"
                            removeItems.Add(menu1)
                            Exit Select
                        Case "Un-Zoom"
                            unzoomItem = menu1
                            removeItems.Add(menu1)
                            Exit Select
                        Case "Page Setup..."
                            removeItems.Add(menu1)
                            Exit Select
                        Case "Print..."
                            removeItems.Add(menu1)
                            Exit Select
                        Case "Save Image As..."
                            removeItems.Add(menu1)
                            Exit Select
                        Case "Set Scale to Default"
                            removeItems.Add(menu1)
                            Exit Select
                        Case "Show Point Values"
                            removeItems.Add(menu1)
                            Exit Select
                        Case "Undo All Zoom/Pan"
                            removeItems.Add(menu1)
                            Exit Select
                    End Select
                End If
            Next
            For Each menu1 In removeItems
                ' Remove the remains from ZedGraph
                menu.Items.Remove(menu1)
            Next
            ' Un-Zoom is kept but moved to the end of the menu, just above the new Zoom to extents
            ' item.
            If unzoomItem IsNot Nothing Then
                menu.Items.Add(unzoomItem)
            End If
            ' The menu is rebuilt on every right-click, and assigning the WithEvents field moves
            ' its Click handler to the new item.
            _zoomToExtentsMenuItem = New ToolStripMenuItem("&Zoom to extents")
            menu.Items.Add(_zoomToExtentsMenuItem)

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _zoomToExtentsMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _zoomToExtentsMenuItem.Click
        Try
            ZoomToExtents()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
#End Region

#Region "ListView code"

    Private Sub _concentrationListView_DrawSubItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewSubItemEventArgs) Handles _concentrationListView.DrawSubItem
        Try
            ' Only the Remove row gets a button frame, and only from column 2 on, matching where
            ' Remove cells are added; the rectangle is inset by one pixel on each side.
            If e.ItemIndex > 0 AndAlso e.ColumnIndex > 1 Then
                Dim r As New Rectangle(e.SubItem.Bounds.X + 1, e.SubItem.Bounds.Y + 1, e.SubItem.Bounds.Width - 2, e.SubItem.Bounds.Height - 2)
                ControlPaint.DrawButton(e.Graphics, r, ButtonState.Normal)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concentrationListView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _concentrationListView.MouseDown
        Try
            Dim item As ListViewItem = _concentrationListView.GetItemAt(e.X, e.Y)
            ' A click on empty space resets the click state to row 0 and column 0, which disables
            ' the context menu item and leaves no Tag to use.
            If item Is Nothing Then
                _clickedRow = 0
                _selectedSubItemIndex = 0
                _clickedSubItem = New ListViewItem.ListViewSubItem
                Return
            End If
            _clickedRow = _concentrationListView.Items.IndexOf(item)
            _selectedSubItemIndex = _concentrationListView.GetSubItemAt(e.X, e.Y, item)
            _clickedSubItem = item.SubItems(_selectedSubItemIndex)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concentrationListView_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _concentrationListView.OnSubItemEndEditing
        Try
            Dim value As Double
            ' Unchanged text ends the edit without touching data or redrawing.
            If e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text) Then
                Return
            End If
            If e.SubItemIndex > 0 Then
                If StringToDouble(e.DisplayText, value) Then
                    ' The subitem Tag gives the stored time of the change behind the edited cell.
                    ' The edit only changes an existing change's concentration; it never adds one.
                    ConcentrationChangeUpdate(CDbl(e.Item.SubItems(e.SubItemIndex).Tag), value, False)
                    _isDirty = True
                Else
                    MsgBox("The value must be numeric.", vbInformation, "TraceDrawer")
                    _concentrationListViewEditTextBox.Focus()
                    ' Cancelling keeps the edit box open on the bad text.
                    e.Cancel = True
                    Return
                End If
            End If
            ' Only the chart is rebuilt, so the region labels show the new value; the cursor keeps
            ' its position and the list keeps its row.
            PopulateData(False, False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concentrationListView_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) _
                    Handles _concentrationListView.OnSubItemClicked
        Try
            ' Regions are highlighted on click even in read-only mode, so the user can see which
            ' interval a column covers.
            If e.SubItemIndex > 0 Then
                HighlightChartRegion()
            End If
            If _readonly = True Then
                Return
            End If
            ' A click on a Remove cell, which exists only from column 2 in row 1, asks for
            ' confirmation. Whatever the answer, the highlight is cleared afterwards.
            If e.Item.Index > 0 AndAlso e.SubItemIndex > 1 Then
                HighlightChartRegion()
                Dim mb As MsgBoxResult = MsgBox("Remove the concentration region?", vbQuestion Or vbYesNo, "TraceDrawer")
                If mb = MsgBoxResult.Yes Then
                    If e.SubItemIndex > 1 Then
                        If ConcentrationChangeRemove(e.SubItemIndex) Then
                            PopulateData(False, True)
                            _isDirty = True
                        End If
                    End If
                    _concentrationListView.SelectedItems.Clear()
                End If
                DeHighlightChartRegion()
                Return
            End If
            ' Only concentration cells from column 2 on open the edit box on click; column 1 can
            ' still be reached by Tab or arrow keys.
            If e.SubItemIndex > 1 Then
                _selectedSubItemIndex = e.SubItemIndex
                _concentrationListView.StartEditing(_concentrationListViewEditTextBox, e.Item, e.SubItemIndex)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tab, and Right or Left at the end or start of the text, commit the edit and move to the next
    ''' or previous cell. Right past the last column wraps to row 0 column 1, and Left before column
    ''' 1 wraps to row 0's last column. With three changes a row has four subitems, so Right from
    ''' subitem 3 wraps to subitem 1.
    ''' </summary>
    Private Sub _concentrationListViewEditTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _concentrationListViewEditTextBox.KeyDown
        Try
            Dim lvi As ListViewItem
            Dim subitemIndex As Integer
            Dim isHandledAtDefault As Boolean = True

            Dim edItem As ListViewItem = Nothing
            Dim edSubitemIndex As Integer
            Dim edStart As Boolean = False

            lvi = _concentrationListView.LastEditedItem
            subitemIndex = _concentrationListView.LastEditedSubItem
            Dim itemCount As Integer = _concentrationListView.Items.Count
            ' Counts subitems of the edited row, including the curve-name subitem at index 0.
            Dim subitemCount As Integer = lvi.SubItems.Count
            Dim editPos As Integer = _concentrationListViewEditTextBox.SelectionStart

            Select Case e.KeyCode
                Case Keys.Tab
                    If _concentrationListView.EndEditing(True) Then
                        DeHighlightChartRegion()
                        If subitemIndex < subitemCount - 1 Then
                            edItem = lvi
                            edSubitemIndex = subitemIndex + 1
                            edStart = True
                        Else
                            edItem = _concentrationListView.Items(0)
                            edSubitemIndex = 1
                            edStart = True
                        End If
                    End If
                Case Keys.Right
                    If _concentrationListViewEditTextBox.Text.Length > editPos Then
                        isHandledAtDefault = False
                    ElseIf _concentrationListView.EndEditing(True) Then
                        DeHighlightChartRegion()
                        If subitemIndex < subitemCount - 1 Then
                            edItem = lvi
                            edSubitemIndex = subitemIndex + 1
                            edStart = True
                        Else
                            edItem = _concentrationListView.Items(0)
                            edSubitemIndex = 1
                            edStart = True
                        End If
                    End If
                Case Keys.Left
                    If editPos <> 0 Then
                        isHandledAtDefault = False
                    ElseIf _concentrationListView.EndEditing(True) Then
                        DeHighlightChartRegion()
                        If subitemIndex > 1 Then
                            edItem = lvi
                            edSubitemIndex = subitemIndex - 1
                            edStart = True
                        Else
                            edItem = _concentrationListView.Items(0)
                            edSubitemIndex = subitemCount - 1
                            edStart = True
                        End If
                    End If
                ' Up and Down fall through with isHandledAtDefault still True, so they are
                ' swallowed and the caret does not move.
                Case Keys.Up
                Case Keys.Down
                Case Keys.Enter
                    ' Enter only commits; the edit box closes and no other cell is opened.
                    _concentrationListView.EndEditing(True)
                Case Else
                    isHandledAtDefault = False
            End Select

            'We moved cursor to up or down. We should cancel TextBox's caret movement.
            e.Handled = isHandledAtDefault
            'Move cursor between list items.

            If edStart = True Then
                ' select the new item if it was a different one
                If lvi.Index <> edItem.Index Then
                    ' The new row is selected only when navigation crossed into another row.
                    _concentrationListView.BeginUpdate()
                    _concentrationListView.SelectedItems.Clear()
                    _concentrationListView.Items(edItem.Index).Selected = True
                    _concentrationListView.Select()
                    _concentrationListView.EndUpdate()
                End If
                ' Set before editing starts because HighlightChartRegion reads it to pick the
                ' region of the new cell.
                _selectedSubItemIndex = edSubitemIndex
                _concentrationListView.StartEditing(_concentrationListViewEditTextBox, _
                                                     edItem, edSubitemIndex)
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concentrationListViewEditTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListViewEditTextBox.TextChanged
        Try
            CheckNumericInput(_concentrationListViewEditTextBox)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concentrationListviewContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListviewContextMenu.Popup
        Try
            ' Enabled only for a concentration cell from column 2 on in row 0, and never in
            ' read-only mode.
            If _readonly = False AndAlso _clickedRow = 0 AndAlso _selectedSubItemIndex > 1 Then
                _enterCurveConMenuItem.Enabled = True
            Else
                _enterCurveConMenuItem.Enabled = False
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _enterCurveConMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _enterCurveConMenuItem.Click
        Try
            ' Replaces the clicked change's concentration with the curve's own
            ' LigandConcentration, finding the change by the stored time in the clicked cell's
            ' Tag.
            ConcentrationChangeUpdate(CDbl(_clickedSubItem.Tag), _currentCurve.LigandConcentration, False)
            _isDirty = True
            PopulateData(False, True)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concentrationListViewEditTextBox_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListViewEditTextBox.VisibleChanged
        ' Ties the region highlight to the edit box: the region shows highlighted exactly while a
        ' cell is being edited.
        If _concentrationListViewEditTextBox.Visible = True Then
            HighlightChartRegion()
        Else
            DeHighlightChartRegion()
        End If
    End Sub
#End Region

#Region "Button code"
    Private Sub _helpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _helpButton.Click
        Dim helpFile As String
        Dim isPdf As Boolean
        Try
            ' Tries PDF, then .html, then .htm, and opens the first that exists with the program
            ' associated to its file type.
            helpFile = IO.Path.Combine(Application.StartupPath, "Help\ConcentrationWizardHelp.pdf")
            If IO.File.Exists(helpFile) Then
                isPdf = True
                OpenDocument(helpFile)
                Return
            End If
            helpFile = IO.Path.Combine(Application.StartupPath, "Help\ConcentrationWizardHelp.html")
            If IO.File.Exists(helpFile) Then
                isPdf = False
                OpenDocument(helpFile)
                Return
            End If
            helpFile = IO.Path.Combine(Application.StartupPath, "Help\ConcentrationWizardHelp.htm")
            If IO.File.Exists(helpFile) Then
                isPdf = False
                OpenDocument(helpFile)
                Return
            End If
            MsgBox("Unable to find the help file.", vbExclamation, "TraceDrawer")
        Catch ex As Win32Exception
            ' Process.Start raises Win32Exception when no program is associated; isPdf records
            ' which kind was being opened so the message names the missing reader.
            If isPdf = True Then
                MsgBox("You need a PDF reader to open the help file.", vbInformation, "TraceDrawer")
            Else
                MsgBox("You need a html browser to open the help file.", vbInformation, "TraceDrawer")
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _nextButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _nextButton.Click
        Try
            ' On the last curve the button is Done: it closes with OK, or with Cancel when
            ' read-only, which makes ShowDialog discard the copied changes.
            If _curves.Count - 1 = _curveIndex Then
                'Close the form
                If _readonly = True Then
                    DialogResult = Windows.Forms.DialogResult.Cancel
                    Return
                End If
                DialogResult = Windows.Forms.DialogResult.OK
            Else
                _curveIndex += 1
                If _curves.Count - 1 = _curveIndex Then
                    _nextButton.Text = _BUTTON_TEXT_DONE
                    If _readonly = True Then
                        _nextButton.Enabled = False
                    End If
                End If
                If _curveIndex > 0 Then
                    _backButton.Enabled = True
                End If
                ' The list view is rebuilt for the new curve, while the cursor keeps its X
                ' position.
                PopulateData(False, True)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _backButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _backButton.Click
        Try
            ' Back always leaves the last curve, so Next regains its text and is re-enabled after
            ' read-only mode disabled it on the last curve.
            _nextButton.Text = _BUTTON_TEXT_NEXT
            _nextButton.Enabled = True
            _curveIndex -= 1
            If _curveIndex = 0 Then
                _backButton.Enabled = False
            Else
                _backButton.Enabled = True
            End If
            PopulateData(False, True)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closing a read-only or unchanged form always returns Cancel, which makes ShowDialog discard
    ''' the copy.
    ''' </summary>
    Private Sub _closeButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        If _readonly Then
            DialogResult = Windows.Forms.DialogResult.Cancel
            Return
        End If
        If _isDirty = True Then
            ' OR-ing the OK/Cancel and Abort/Retry/Ignore flags gives the Yes/No/Cancel style,
            ' which is why the cases test Yes, No and Cancel. Yes keeps the edits, No discards
            ' them and Cancel leaves the form open.
            Select Case MsgBox("Do you want to save the changes made?", vbQuestion Or vbOKCancel Or vbAbortRetryIgnore, "TraceDrawer")
                Case MsgBoxResult.Yes
                    DialogResult = Windows.Forms.DialogResult.OK
                Case MsgBoxResult.No
                    DialogResult = Windows.Forms.DialogResult.Cancel
                Case MsgBoxResult.Cancel
                    Return
            End Select
        Else
            DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    ''' <summary>
    ''' Both boxes must parse, but the change is added at the cursor's X. The time box moves the
    ''' cursor as it is typed, so the two normally agree. Outside-curve and duplicate-time errors
    ''' from ConcentrationChangeAdd are shown as messages.
    ''' </summary>
    Private Sub _addChangeButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _addChangeButton.Click
        Dim conc As Double = 0
        Dim time As Double = 0
        Try
            If CheckNumericInput(_concTextBox, conc) = False Then
                MsgBox("The concentration value must be numeric.", vbInformation, "TraceDrawer")
                _concTextBox.SelectAll()
                _concTextBox.Focus()
                Return
            End If
            If CheckNumericInput(_timeTextBox, time) = False Then
                MsgBox("The time must be numeric.", vbInformation, "TraceDrawer")
                _timeTextBox.SelectAll()
                _timeTextBox.Focus()
                Return
            End If
            ' Add specified concentration change
            ConcentrationChangeAdd(_cursor1.Location.X, conc)
            _isDirty = True
            _concTextBox.Clear()
            ' The cursor keeps its position, so several changes can be entered near the same time.
            PopulateData(False, True)
        Catch kex As KineticException
            If kex.Type = KineticException.KineticExceptionType.ConcentrationChangeOutsideCurve Then
                MsgBox("Failed to add the concentration change for curve:" + vbLf + "The concentration change at the specified time is outside the curve.", vbInformation, "TraceDrawer")
            ElseIf kex.Type = KineticException.KineticExceptionType.OneConcentrationChangePerTimePointAllowed Then
                MsgBox("Failed to add the concentration change for curve:" + vbLf + "The curve already have a concentration change at the specified time.", vbInformation, "TraceDrawer")
            Else
                OnException(kex)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _timeTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timeTextBox.TextChanged
        Dim time As Double
        Try
            ' Text written by UpdateCursorFeedbackControl is ignored here; otherwise every cursor
            ' move would re-enter this handler and set the cursor from its own formatted, rounded
            ' text.
            If _cursorsSetByCode Then Return
            ' Only text that parses moves the cursor, so a partly typed number leaves it where it
            ' is.
            If CheckNumericInput(_timeTextBox, time) Then
                _cursor1.Location.X = time
                _chart.Invalidate()
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concTextBox.TextChanged
        Try
            CheckNumericInput(_concTextBox)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
#End Region

#Region "Internal functions"

    ''' <summary>
    ''' The flag is set around the write so _timeTextBox_TextChanged ignores it; Refresh repaints
    ''' the box at once, which matters while the cursor is being dragged.
    ''' </summary>
    Private Sub UpdateCursorFeedbackControl()
        _cursorsSetByCode = True
        If _timeTextBox IsNot Nothing Then
            _timeTextBox.Text = _cursor1.Location.X.ToString(Global._preferences.NumberFormat)
            _timeTextBox.ForeColor = Control.DefaultForeColor
            _timeTextBox.Refresh()
        End If
        _cursorsSetByCode = False
    End Sub
#End Region

    Private Sub ConcentrationForm_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If _boldFont IsNot Nothing Then
            _boldFont.Dispose()
            _boldFont = Nothing
        End If
    End Sub

    Private Sub ConcentrationForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Repopulates with a cursor reset after the form appears, so the cursor lands in the
        ' middle of the X range computed by the earlier ZoomToExtents for this curve.
        PopulateData(True, True)
    End Sub
End Class
