Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.IO
Imports ZedGraph
Imports System.Collections.Generic

''' <summary>
''' Holds the edit session for one call to the ShowDialog overload. CopyInData takes private copies
''' of the visible curves and their change lists. PopulateData then rebuilds the chart and the table
''' for the curve at _curveIndex. Every add, edit and remove works on those copies only, and the
''' caller reads the result through ConcentrationChanges once the dialog returns OK.
''' </summary>
Public Class ReversedConcentrationForm

#Region " Constants "

    ' Text Properties of the nav buttons
    Public Const CHART_COORD As String = "Coord"
    Public Const CHART_CURSOR As String = "Cursor"

    ''' <summary>
    ''' {0} is the 1-based position of the shown curve (_curveIndex + 1) and {1} is the number of
    ''' visible curves copied in, so the third of five curves reads "Concentration changes: 3 (5)".
    ''' </summary>
    Const _FORM_TEXT As String = "Concentration changes: {0} ({1})"
    Const _FORM_TEXT_READONLY As String = "Concentration changes: {0} ({1}) READ-ONLY"
    Const _BUTTON_TEXT_NEXT As String = "&Next"
    Const _BUTTON_TEXT_BACK As String = "&Back"
    Const _BUTTON_TEXT_DONE As String = "&Done"

#End Region

#Region " Fields "

    ''' <summary>
    ''' Set from the showReadOnly argument. When True, the input controls and the Remove row are
    ''' left out, and finishing always yields Cancel.
    ''' </summary>
    Private _readonly As Boolean
    Private _curves As ArrayList
    ''' <summary>
    ''' Maps a curve Name to an ArrayList of ConcentrationChange kept in ascending sort order.
    ''' TimePoint values here are in stored units, not the display unit of the x axis.
    ''' </summary>
    Private _concChanges As Hashtable
    ''' <summary>
    ''' Index into _curves, not into the caller's list. Next and Back move it and then call
    ''' PopulateData.
    ''' </summary>
    Private _curveIndex As Integer
    Private _currentCurve As Curve
    Private _xAxisUnit As Run.XAxisUnits
    ''' <summary>
    ''' Set by add, edit and remove, and read only by the Close button to decide whether to ask
    ''' about saving.
    ''' </summary>
    Private _isDirty As Boolean

    ''' <summary>
    ''' Feeds GetNextColor to each chart region so that neighbouring regions get different shades.
    ''' </summary>
    Private _colorRotator As ColorRotator

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Initialize must run after InitializeComponent because it sets the listview's image list and
    ''' prepares _chart, and both are created there.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Initialize()

        ' This is the only chart event wired with AddHandler; the other chart handlers in this
        ' class use Handles clauses.
        AddHandler _chart.MouseDownEvent, AddressOf _chart_MouseDownEvent

    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Sets up the axes, copies the caller's data, fills the view and then shows the form modally;
    ''' with no visible curve it returns Cancel without showing. It returns only OK or Cancel. The
    ''' caller's curves and change lists are never modified here; on OK the edited copies are read
    ''' from ConcentrationChanges.
    ''' </summary>
    Public Function ShowDialog(ByVal curves As ArrayList, ByVal concentrationChanges As Hashtable, _
            ByVal xUnit As Run.XAxisUnits, ByVal yUnit As String, ByVal showReadOnly As Boolean) As DialogResult

        Me._readonly = showReadOnly
        _chart.GraphPane.XAxis.Title.Text = "Time (" & xUnit.ToString & ")"
        _chart.GraphPane.YAxis.Title.Text = yUnit
        _xAxisUnit = xUnit
        _timeUnitLabel.Text = xUnit.ToString

        ' The unit label is AutoSize and its text was just changed, so the add button is moved to
        ' sit 8 pixels to the right of its new width.
        Me._addChangeButton.Left = _timeUnitLabel.Left + _timeUnitLabel.Width + 8

        ' Must run before PopulateData, which indexes _curves and _concChanges.
        CopyInData(curves, concentrationChanges)
        If _curves.Count = 0 Then
            _concChanges = Nothing
            Return DialogResult.Cancel
        End If

        ' Set the text for the next button. If onlý curve then its done
        If _curves.Count = 1 Then
            ' With a single curve, Next ends the dialog, so it reads Done. In read-only mode it is
            ' disabled, which leaves Close as the way out.
            _nextButton.Text = _BUTTON_TEXT_DONE
            If _readonly Then
                _nextButton.Enabled = False
            End If
        End If

        ' The session always starts at index 0, so there is nothing to go back to.
        _backButton.Enabled = False
        ' This first fill happens before the form is shown; the Shown handler fills everything
        ' again once the form is on screen.
        PopulateData(True, True)


        If _readonly Then
            _addChangeButton.Enabled = False
            _concTextBox.Enabled = False
            _timeTextBox.Enabled = False
            ' Turns off in-place editing in the table. The edit branch of OnSubItemClicked is also
            ' skipped through the _readonly check there.
            _concentrationListView.Editable = False
        End If

        ' Call the parents ShowDialog
        Dim dlgRes As DialogResult = MyBase.ShowDialog()

        ' Clean up be nulling concentration changes if cancel was pressed
        If dlgRes = DialogResult.Cancel Then
            ' After Cancel the ConcentrationChanges property returns Nothing, so callers must
            ' check the result before reading it.
            _concChanges = Nothing
            Return DialogResult.Cancel
        Else
            ' Any non-Cancel result (OK from Next or from Close-Yes) is reported as OK.
            Return DialogResult.OK
        End If

    End Function


    ''' <summary>
    ''' Returns the edited copies keyed by curve name. It is Nothing after a cancelled dialog.
    ''' </summary>
    Public ReadOnly Property ConcentrationChanges() As Hashtable
        Get
            Return _concChanges
        End Get
    End Property

    ''' <summary>
    ''' Gives the fields their starting state and prepares the chart once. ShowDialog later replaces
    ''' _curves and _concChanges through CopyInData.
    ''' </summary>
    Private Sub Initialize()

        ' Create instances of member variables
        _curves = New ArrayList
        _concChanges = New Hashtable
        _curveIndex = 0
        _isDirty = False
        ' The two colors share the same RGB; the second has alpha 180. Regions therefore alternate
        ' between an opaque shade and a semi-transparent one.
        _colorRotator = New ColorRotator

        ' Set the colors for the color rotator
        _colorRotator.SetColors( _
            New Color() {Color.FromArgb(224, 238, 215), _
                Color.FromArgb(180, 224, 238, 215)})

        ' Create an emty image list to be used by the listview
        Dim smallImageList As New ImageList
        ' The image list stays empty. Its 18-pixel image size raises the row height of the Details
        ' view.
        smallImageList.ImageSize = New Size(18, 18)
        _concentrationListView.SmallImageList = smallImageList

        ' Intialize the chart
        InitChart()


    End Sub

    ''' <summary>
    ''' Sets the fixed look of the chart and adds the coordinate text and the cursor. PopulateData
    ''' repeats the object setup on every rebuild because it clears the object list.
    ''' </summary>
    Private Sub InitChart()

        ' No zero lines, no scaled fonts and no legend
        _chart.GraphPane.XAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.YAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.IsFontsScaled = False
        _chart.GraphPane.Legend.IsVisible = False

        ' Ensure that the curvelist and the graph object list is empty
        _chart.GraphPane.CurveList.Clear()
        _chart.GraphPane.GraphObjList.Clear()

        'Show or hide the right and top axis
        _chart.GraphPane.XAxis.MajorTic.IsOpposite = _preferences.ShowRightTopAxis
        _chart.GraphPane.XAxis.MinorTic.IsOpposite = _preferences.ShowRightTopAxis

        _chart.GraphPane.YAxis.MajorTic.IsOpposite = _preferences.ShowRightTopAxis
        _chart.GraphPane.YAxis.MinorTic.IsOpposite = _preferences.ShowRightTopAxis

        ' The chart border follows the same preference as the opposite tics, so all four sides
        ' show or hide together.
        _chart.GraphPane.Chart.Border.IsVisible = _preferences.ShowRightTopAxis

        ' Init X-Axis
        _chart.GraphPane.XAxis.Scale.MinGrace = 0.01
        ' With auto scaling, the axis extends 1% of the data range below the minimum and 5% above
        ' the maximum.
        _chart.GraphPane.XAxis.Scale.MaxGrace = 0.05
        _chart.GraphPane.XAxis.Type = AxisType.Linear
        _chart.GraphPane.XAxis.Scale.MaxAuto = True
        _chart.GraphPane.XAxis.Scale.MinAuto = True

        ' Init Y-Left Axis
        _chart.GraphPane.YAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MaxGrace = 0.05
        _chart.GraphPane.YAxis.Type = AxisType.Linear
        _chart.GraphPane.YAxis.Scale.MaxAuto = True
        _chart.GraphPane.YAxis.Scale.MinAuto = True
        ' The list was cleared just above, so the coordinate text and the cursor have to be added
        ' back.
        InitalizeCoords()
        InitializeCursors(True)


    End Sub

    ''' <summary>
    ''' Creates the coordinate readout once and reuses it afterwards. The IndexOf test keeps it from
    ''' being added twice when the object list was not cleared.
    ''' </summary>
    Private Sub InitalizeCoords()


        If _coords Is Nothing Then

            _coords = New TextObj
            _coords.Tag = CHART_COORD
            _coords.Text = String.Format("({0},{1})", "0", "0")
            _coords.FontSpec.Border.IsVisible = False
            _coords.FontSpec.Fill.IsVisible = False
            _coords.ZOrder = ZOrder.A_InFront
            ' Anchored at axis-scale point (0,1) and aligned left and bottom, so the text sits at
            ' that point.
            _coords.Location = New Location(0, 1, CoordType.AxisXYScale)
            _coords.Location.AlignH = AlignH.Left
            _coords.Location.AlignV = AlignV.Bottom
        End If
        If _chart.GraphPane.GraphObjList.IndexOf(_coords) < 0 Then
            _chart.GraphPane.GraphObjList.Add(_coords)
        End If

    End Sub

    ''' <summary>
    ''' Puts the single time cursor on the chart. When resetCursor is True the cursor moves to the
    ''' middle of the current X range, for example 3300 for a 0–6600 axis.
    ''' </summary>
    Private Sub InitializeCursors(ByVal resetCursor As Boolean)

        ' Uses the axis range as it stands at this moment. During PopulateData that is before
        ' ZoomToExtents recalculates the range.
        Dim cursorPos As Double = (_chart.GraphPane.XAxis.Scale.Max + _chart.GraphPane.XAxis.Scale.Min) / 2

        ' Create the first cursor if it is null.
        If _cursor1 Is Nothing Then
            ' X is in scale units and Y runs from 0 to 1 as a chart fraction, so the line spans
            ' the full plot height at one time value.
            _cursor1 = New LineObj(Color.Black, cursorPos, 0, cursorPos, 1)
            _cursor1.Tag = CHART_CURSOR
            _cursor1.Line.Width = 2
            _cursor1.Location.CoordinateFrame = CoordType.XScaleYChartFraction
            _cursor1.IsVisible = True
        End If

        ' Set the cursor position
        If resetCursor Then
            _cursor1.Location.X = cursorPos
        End If

        ' Add the cursors to the objectlist and ensure the cursor feedbacks reflects the cursorposition
        _chart.GraphPane.GraphObjList.Add(_cursor1)
        ' This add is unconditional, so every caller clears GraphObjList first. The time box is
        ' then synced to the cursor's X.
        UpdateCursorFeedbackControl()


    End Sub

    ''' <summary>
    ''' Copies only visible curves, and rebuilds every ConcentrationChange as a new object. In-place
    ''' edits such as ConcentrationChangeUpdate therefore never reach the caller's objects.
    ''' </summary>
    Private Sub CopyInData(ByVal curves As ArrayList, ByVal concChanges As Hashtable)

        Dim cc As ConcentrationChange

        ' Make a deep copy of the curves
        _curves = New ArrayList
        For Each cu As Curve In curves
            ' Hidden curves get no entry in _curves, so _curveIndex and the window title count
            ' visible curves only.
            If cu.Visible Then _curves.Add(cu.Clone)
        Next

        ' Make a deep copy of the concentration changes
        _concChanges = New Hashtable
        ' Changes are copied for every key, including keys of hidden curves. A key whose source
        ' list is empty gets no entry, because the entry is created when its first item is copied.
        For Each key As String In concChanges.Keys
            For Each cc In CType(concChanges(key), ArrayList)
                Dim concChangeList As ArrayList
                If _concChanges.ContainsKey(key) Then
                    concChangeList = CType(_concChanges(key), ArrayList)
                Else
                    concChangeList = New ArrayList
                    _concChanges.Add(key, concChangeList)
                End If
                ' Builds a new object from TimePoint and Concentration, so only those two values
                ' carry over.
                concChangeList.Add(New ConcentrationChange(cc.TimePoint, cc.Concentration))
            Next
        Next

    End Sub

    ''' <summary>
    ''' Populates the chart and the concentration listview
    ''' </summary>
    ''' <param name="resetCursor">If true the cursor is moved to the centre og the chart</param>
    ''' <param name="updateListview">If true the listview controlis updated.</param>
    ''' <remarks></remarks>
    Private Sub PopulateData(ByVal resetCursor As Boolean, ByVal updateListview As Boolean)

        ' Set the title of the form
        _currentCurve = CType(_curves(_curveIndex), Curve)
        ' _currentCurve, set just above from _curveIndex, is read by every add, update, remove and
        ' region method. Navigation must therefore change _curveIndex before calling this method.
        If _readonly Then
            Me.Text = String.Format(_FORM_TEXT_READONLY, _curveIndex + 1, _curves.Count)
        Else
            Me.Text = String.Format(_FORM_TEXT, _curveIndex + 1, _curves.Count)
        End If


        ' Empty the lists
        _chart.GraphPane.CurveList.Clear()
        ' Clearing also removes the cursor, the coordinate text and the old region boxes, which is
        ' why they are recreated below.
        _chart.GraphPane.GraphObjList.Clear()

        ' Add the curve to the chart
        _chart.GraphPane.CurveList.Add(_currentCurve.ZedGraphCurve)

        ' Set the curvename as the charttitle
        _chart.GraphPane.Title.Text = _currentCurve.Name

        ' Recreate the coords and cursors 
        InitalizeCoords()
        ' Passing False keeps the cursor at its previous X, so adding or editing a change does not
        ' move it.
        InitializeCursors(resetCursor)

        ' Display the chart extents
        ZoomToExtents()

        ' Add the concnetration changes as filled regions
        Dim changeList As ArrayList = CType(_concChanges(_currentCurve.Name), ArrayList)
        ' The change list is looked up by curve name and shared with PopulateListview. The regions
        ' are drawn after ZoomToExtents, which only recalculates the axes.
        PopulateChartRegions(changeList)


        ' Rebuild the display info in the listview
        If updateListview Then
            ' Passing False is used after an in-place edit, where the listview already shows the
            ' new text. Only the chart is redrawn in that case.
            PopulateListview(changeList)
        End If


    End Sub

    ''' <summary>
    ''' Draws one shaded box per change, from its time to the next change's time. The last box runs
    ''' to the curve's XMax. The boxes are stored in _regions in list order, so _regions(k) belongs
    ''' to change k. The list must hold at least one change, because the last box reads cc_prev.
    ''' </summary>
    Private Sub PopulateChartRegions(ByVal changeList As ArrayList)

        Dim cc As ConcentrationChange
        Dim ix As Integer
        Dim cc_prev As ConcentrationChange = Nothing
        _regions = New ArrayList
        Dim stop_time As Double
        For ix = 0 To changeList.Count - 1
            cc = CType(changeList(ix), ConcentrationChange)
            If ix > 0 Then
                ' Stored times are divided by the unit scale value to get axis units. For example,
                ' with a scale value of 60 a stored 120 is drawn at 2.
                stop_time = cc.TimePoint / Run.GetXUnitScaleValue(_xAxisUnit)
                Dim start_time As Double = cc_prev.TimePoint / Run.GetXUnitScaleValue(_xAxisUnit)
                Dim box As BoxObj = AddChartRegion(cc_prev.Concentration, start_time, stop_time, _
                    _colorRotator.GetNextColor())
                ' Box ix-1 is added when change ix is reached, because its right edge is only
                ' known then.
                _regions.Add(box)
            End If
            cc_prev = cc
        Next

        ' After the loop stop_time holds the last change's display time. With a single change it
        ' is still 0, so one box covers 0 to XMax.
        Dim b As BoxObj = AddChartRegion(cc_prev.Concentration, stop_time, _currentCurve.XMax, _colorRotator.GetNextColor)
        _regions.Add(b)

    End Sub

#Region " Highligting of chart regions "

    ''' <summary>
    ''' The region currently painted in the selection color. Its real fill is kept in
    ''' _lastRegionColor so that it can be restored.
    ''' </summary>
    Private _selectedRegion As BoxObj
    Private _lastRegionColor As Color
    Private _boldFont As Font
    ''' <summary>
    ''' Listview subitem index, set by MouseDown, OnSubItemClicked and keyboard navigation. Subitem
    ''' k refers to change k-1 and to _regions(k-1).
    ''' </summary>
    Private _selectedSubItemIndex As Integer

    ''' <summary>
    ''' Restores the previous selection before painting the new one, so at most one region is
    ''' highlighted at a time.
    ''' </summary>
    Private Sub HighlightChartRegion()

        If _selectedRegion IsNot Nothing Then
            _selectedRegion.Fill.Color = _lastRegionColor
        End If
        ' Subitem 1 maps to _regions(0). Subitem 0, the curve name, has no region.
        _selectedRegion = CType(_regions(_selectedSubItemIndex - 1), BoxObj)
        _lastRegionColor = _selectedRegion.Fill.Color
        _selectedRegion.Fill.Color = _preferences.SelectedColor
        _chart.Invalidate()

    End Sub

    ''' <summary>
    ''' Does nothing when nothing is highlighted, so it can be called freely on every edit exit.
    ''' </summary>
    Private Sub DeHighlightChartRegion()

        If _selectedRegion IsNot Nothing Then
            _selectedRegion.Fill.Color = _lastRegionColor
            _selectedRegion = Nothing
            _lastRegionColor = Color.Empty
            _chart.Invalidate()
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds the table from scratch: one column per change plus the name column. Row 0 holds the
    ''' concentrations and row 1 the Remove cells. Column k is headed by the interval from change
    ''' k-1 to change k, or to XMax for the last column. For example, changes at 0, 60 and 3400 s
    ''' with XMax 6600 give "0 - 60 s", "60 - 3400 s" and "3400 - 6600 s".
    ''' </summary>
    Private Sub PopulateListview(ByVal changeList As ArrayList)

        Dim cc As ConcentrationChange
        Dim h As ColumnHeader
        Dim ix As Integer
        Dim conc As Double
        Dim prevTime As Double = 0

        ' Add the columns
        _concentrationListView.BeginUpdate()
        ' Clear drops both the items and the columns, so the column indices below start again at
        ' 0.
        _concentrationListView.Clear()
        _concentrationListView.Columns.Add("Curve name", -2, HorizontalAlignment.Left)

        ' Build the curvename row
        Dim nameRow As New ListViewItem(_currentCurve.Name)
        Dim modifyRow As New ListViewItem("")
        ' Without this the Remove cells would take the row's style and lose their own colors and
        ' bold font.
        modifyRow.UseItemStyleForSubItems = False
        Dim subitem As ListViewItem.ListViewSubItem
        If _boldFont Is Nothing Then _boldFont = New Font(_concentrationListView.Font, FontStyle.Bold)
        Dim boldFont As Font = _boldFont

        ' Reset color rotator to start at the start
        _colorRotator.ResetRotator()

        Dim time_scaled As Double

        ' Iterate the concentration changes an populate the concentration intervals and concentrations excluding first and last
        For ix = 1 To changeList.Count
            ' The loop runs from 1 so that column ix and subitem ix line up with change ix-1.
            cc = CType(changeList(ix - 1), ConcentrationChange)
            ' Same conversion as the chart regions: the stored time divided by the unit scale
            ' value.
            time_scaled = cc.TimePoint / Run.GetXUnitScaleValue(_xAxisUnit)
            'Add a column in the listview
            _concentrationListView.Columns.Add("", 50, HorizontalAlignment.Right)

            ' Add the concentration intervall for the column as the columname for the previous (ix-1) column
            If ix > 1 Then _concentrationListView.Columns(ix - 1).Text = String.Format("{0} - {1} {2}", _
                 prevTime.ToString(_preferences.NumberFormat), time_scaled.ToString(_preferences.NumberFormat), _
                 Run.GetXUnitShortName(_xAxisUnit))
            ' The header for column ix is only written on the next pass or after the loop, once
            ' the interval's end is known.
            prevTime = time_scaled

            conc = cc.Concentration

            ' Add subitem in the curve-name row
            subitem = New ListViewItem.ListViewSubItem(nameRow, cc.Concentration.ToString( _
                _preferences.NumberFormatScientific))
            ' The Tag keeps the unscaled stored time. OnSubItemEndEditing and the context menu
            ' pass it back to ConcentrationChangeUpdate to find the change.
            subitem.Tag = cc.TimePoint
            nameRow.SubItems.Add(subitem)

            ' Add subitem in the modify button row
            If ix > 1 Then
                ' Every change except the first gets a Remove cell. The first change is protected,
                ' matching the index check in ConcentrationChangeRemove.
                modifyRow.SubItems.Add(New ListViewItem.ListViewSubItem(modifyRow, _
                   "Remove", Color.Black, Color.LightGray, boldFont))
            Else
                ' The first change gets an empty cell so the subitem indices still match the
                ' columns.
                modifyRow.SubItems.Add("")
            End If


        Next

        ' Add the last concentration intervall column of the listview
        _concentrationListView.Columns(ix - 1).Text = String.Format("{0} - {1} {2}", _
            prevTime.ToString(_preferences.NumberFormat), _currentCurve.XMax.ToString(_preferences.NumberFormat), _
            Run.GetXUnitShortName(_xAxisUnit))

        ' Add the two rows to the listview
        _concentrationListView.Items.Add(nameRow)
        ' In read-only mode only the concentration row exists, so DrawSubItem and the remove
        ' branch never see row 1.
        If Not _readonly Then _concentrationListView.Items.Add(modifyRow)

        ' Add a column to the end of the listview to add an empty column in the right it uses -2 as width, 
        ' when the delete button rows is added a small button is added to the delete subitem. Populate the
        ' data to get the button with
        _concentrationListView.Columns.Add("", -2, HorizontalAlignment.Left)
        ' A width of -2 sizes each column to fit its content and header.
        For Each h In _concentrationListView.Columns
            h.Width = -2
        Next
        ' Remove the empty end column
        _concentrationListView.Columns.RemoveAt(_concentrationListView.Columns.Count - 1)
        ' BeginUpdate and EndUpdate bracket the whole rebuild, so the table is drawn once rather
        ' than after every column.
        _concentrationListView.EndUpdate()


    End Sub

    ''' <summary>
    ''' Add a charting region to the zedgraphoject list
    ''' </summary>
    ''' <param name="conc">Concentration text to be placed in a textobj</param>
    ''' <param name="startX">X-Axis value from</param>
    ''' <param name="stopX">X-Axis value to</param>
    ''' <param name="color">Color of the filled region</param>
    ''' <returns></returns>
    ''' <remarks>Static toggle is to ensure that the texts alternate high and low in the chart</remarks>
    Private Function AddChartRegion(ByVal conc As Double, ByVal startX As Double, ByVal stopX As Double, _
            ByVal color As Color) As BoxObj

        ' Static locals in VB live for the form instance, so the label height keeps alternating
        ' across calls and rebuilds.
        Static toggle As Boolean

        toggle = Not (toggle)
        ' X is from startX with width stopX-startX in scale units, and Y spans 0 to 1 of the chart
        ' height, filled with the same color at both ends.
        Dim MyBox As BoxObj = New BoxObj(startX, 0, stopX - startX, 1, color, color)
        MyBox.Location.CoordinateFrame = CoordType.XScaleYChartFraction
        ' Drawn behind the grid so that the grid lines and the curve stay visible over the
        ' shading.
        MyBox.ZOrder = ZOrder.F_BehindGrid
        MyBox.IsClippedToChartRect = True
        MyBox.Link = Nothing

        _chart.GraphPane.GraphObjList.Add(MyBox)

        ' Add the concentrations as a textobj
        Dim txtobj As TextObj
        Dim ypos As Double
        ' Alternating between 3% and 9% down from the top of the chart keeps labels of narrow
        ' neighbouring regions from overlapping.
        If toggle Then
            ypos = 0.03
        Else
            ypos = 0.09
        End If
        ' The label is centred in the box. For example, a region from 60 to 3400 puts its label at
        ' 1730.
        txtobj = New TextObj(conc.ToString(_preferences.NumberFormatScientific) & " M", _
            MyBox.Location.X + MyBox.Location.Width / 2, ypos)
        txtobj.ZOrder = ZOrder.E_BehindCurves
        txtobj.Location.CoordinateFrame = CoordType.XScaleYChartFraction
        _chart.GraphPane.GraphObjList.Add(txtobj)

        Return MyBox

    End Function

    ''' <summary>
    ''' Remove a concentration change
    ''' </summary>
    ''' <param name="timePoint">The time point of the concentration change</param>
    ''' <returns>False: if the concentration change is not permitted to be removed, True: if removal was ok</returns>
    ''' <remarks></remarks>
    Private Function ConcentrationChangeRemove(ByVal timePoint As Double) As Boolean

        ' Looks up the change by time with BinarySearch on the sorted list. Nothing is removed
        ' when the list is missing or empty, yet True is returned.
        Dim cc As ConcentrationChange
        Dim ix As Integer
        Dim changeList As ArrayList = CType(_concChanges(_currentCurve.Name), ArrayList)
        If changeList Is Nothing OrElse changeList.Count = 0 Then
            Return True
        End If
        cc = New ConcentrationChange(timePoint, 0)
        ix = changeList.BinarySearch(cc)
        ' Only a match at index 1 or later is removed. A match at index 0, the first change, falls
        ' to the final branch and returns False.
        If (ix > 0) Then
            ' Remove the concentration change
            changeList.RemoveAt(ix)
            Return True
        ElseIf ix < 0 Then
            ' Not permitted to remove the first concentration in the entire list
            cc = CType(changeList(0), ConcentrationChange)
            ' No change at that time: the result is False only when the first change sits at the
            ' curve's XMin, and True otherwise. The list is left unchanged in both cases.
            If Not cc Is Nothing AndAlso cc.TimePoint = _currentCurve.XMin Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Removes by listview subitem index, where subitem k is change k-1. Subitem 1, the first
    ''' change, is refused, as is any index past the list. For example, index 3 removes the change
    ''' at list position 2.
    ''' </summary>
    Private Function ConcentrationChangeRemove(ByVal index As Integer) As Boolean

        Dim changeList As ArrayList = CType(_concChanges(_currentCurve.Name), ArrayList)
        If changeList Is Nothing OrElse changeList.Count = 0 Then
            Return True
        End If
        If index - 1 = 0 Then
            Return False
        End If
        If index > changeList.Count Then
            Return False
        End If
        changeList.RemoveAt(index - 1)
        Return True

    End Function


    ''' <summary>
    ''' Sets the concentration of the change at timePoint, which is in stored units. When no change
    ''' has that time, one is added and the list re-sorted only if addMissing is True; otherwise
    ''' nothing happens. Every caller here passes False.
    ''' </summary>
    Private Sub ConcentrationChangeUpdate(ByVal timePoint As Double, ByVal value As Double, ByVal addMissing As Boolean)

        Dim cc As ConcentrationChange
        Dim ix As Integer
        Dim changeList As ArrayList = CType(_concChanges(_currentCurve.Name), ArrayList)
        cc = New ConcentrationChange(timePoint, value)
        ' BinarySearch uses ConcentrationChange's own ordering. The Sort calls after each insert
        ' keep the list ordered so that the search is valid.
        ix = changeList.BinarySearch(cc)
        If (ix >= 0) Then
            cc = CType(changeList(ix), ConcentrationChange)
            ' Changes the object in place. This is harmless to the caller because CopyInData made
            ' new objects.
            cc.Concentration = value
        ElseIf addMissing Then
            ' Add the concentration change 
            cc.Concentration = value
            changeList.Add(cc)
            changeList.Sort()
        End If
    End Sub

    ''' <summary>
    ''' Adds a new concentration change to the selected curve
    ''' </summary>
    ''' <param name="timePoint">The time point where the change has effekt</param>
    ''' <param name="concentration">The new concentration value valid from the timepoint to the next one
    ''' or the end of the curve.</param>
    ''' <remarks>TimePoint value is given according to the selected XAxisUnit</remarks>
    Private Sub ConcentrationChangeAdd(ByVal timePoint As Double, ByVal concentration As Double)

        ' Checks that the concentration change time point is inside the curve
        If (timePoint < _currentCurve.XMin OrElse timePoint > _currentCurve.XMax) Then
            ' The bounds test uses the time in axis units, as the cursor gives it. Only after the
            ' test is it scaled to stored units.
            Throw New KineticException(KineticException.KineticExceptionType.ConcentrationChangeOutsideCurve, _
                _currentCurve.Name)
        End If

        Dim cc As ConcentrationChange
        Dim changeList As ArrayList
        ' Multiplying by the unit scale value reverses the division used for display. For example,
        ' with a scale value of 60, a cursor at 2 is stored as 120.
        Dim newChange As New ConcentrationChange(timePoint * Run.GetXUnitScaleValue(_xAxisUnit), concentration)


        ' If a list already exist chech that the time point is not already in the list, if so exception
        If _concChanges.ContainsKey(_currentCurve.Name) Then

            changeList = CType(_concChanges(_currentCurve.Name), ArrayList)
            For Each cc In changeList
                ' Compared in stored units, so two cursor positions that scale to the same value
                ' count as a duplicate.
                If cc.TimePoint = newChange.TimePoint Then
                    Throw New KineticException(KineticException.KineticExceptionType.OneConcentrationChangePerTimePointAllowed, _
                        _currentCurve.Name)
                End If
            Next
            ' The time point is ok to be added
            changeList.Add(newChange)
            ' Sorting after the append keeps the ascending order that BinarySearch and the region
            ' drawing rely on.
            changeList.Sort()
        Else
            ' This is the first change for this curve, so its list is created here.
            changeList = New ArrayList
            changeList.Add(newChange)
            _concChanges.Add(_currentCurve.Name, changeList)
        End If

    End Sub

    ''' <summary>
    ''' Update the coordinates textobject. The control shows the current position of the n mouse cursor translated 
    ''' into chart coordinates
    ''' </summary>
    ''' <param name="xCoord">x-value of the coordinate</param>
    ''' <param name="yCoord">y-value of the coordinate</param>
    ''' <remarks></remarks>
    Private Sub UpdateCoords(ByVal xCoord As Double, ByVal yCoord As Double)
        ' Only the text is changed; the MouseMove handler redraws the chart right after.
        _coords.Text = String.Format("({0},{1})", xCoord.ToString(_preferences.NumberFormat), _
            yCoord.ToString(_preferences.NumberFormat))

    End Sub

    ''' <summary>
    ''' Clear the zoomstack and sets the scale to min and max auto and refreshes the chart.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ZoomToExtents()

        ' Ungzoom the zoomstack
        _chart.GraphPane.ZoomStack.Clear()

        ' Re-enabling auto scaling makes AxisChange fit the axes to the current curve.
        _chart.GraphPane.XAxis.Scale.MinAuto = True
        _chart.GraphPane.XAxis.Scale.MaxAuto = True
        _chart.GraphPane.YAxis.Scale.MinAuto = True
        _chart.GraphPane.YAxis.Scale.MaxAuto = True

        ' Refresh the chart
        _chart.AxisChange()
        ' AxisChange only recalculates the scales; Invalidate is what repaints the chart.
        _chart.Invalidate()

    End Sub

#End Region

#Region " Fields "

    ''' <summary>
    ''' WithEvents lets a new item be assigned on each context menu build and still reach the Click
    ''' handler.
    ''' </summary>
    Private WithEvents _zoomToExtentsMenuItem As ToolStripMenuItem

    ''' <summary>
    ''' The single movable time cursor. Its X, in axis units, is the time used by the add button.
    ''' </summary>
    Private _cursor1 As LineObj
    Private _coords As TextObj
    ''' <summary>
    ''' Set on every mouse-down in the table. Its Tag, a stored time, is used by the
    ''' curve-concentration menu item.
    ''' </summary>
    Private _clickedSubItem As ListViewItem.ListViewSubItem
    ''' <summary>
    ''' The table row under the last mouse-down. It is 0 when the click hit no row, and the context
    ''' menu checks it together with the subitem index.
    ''' </summary>
    Private _clickedRow As Integer
    Private _clickedPoint As PointF = New PointF()
    Private _startX As Double
    Private _startY As Double

    Private _mouseStartClick As Point
    Private _isDragCursor As Boolean = False
    Private _dragCursor As LineObj
    Private _startPair As PointPair
    ''' <summary>
    ''' True while code writes the time box, so the time box's TextChanged handler does not move the
    ''' cursor back in response.
    ''' </summary>
    Private _cursorsSetByCode As Boolean

    ''' <summary>
    ''' Region boxes in change order, rebuilt by PopulateChartRegions. They are indexed by subitem -
    ''' 1 for highlighting.
    ''' </summary>
    Private _regions As ArrayList

#End Region

#Region " Chart control event handles and methods "

    ''' <summary>
    ''' Writes the cursor X into the time box in the preferred number format and resets the text
    ''' color to the default.
    ''' </summary>
    Private Sub UpdateCursorFeedbackControl()

        ' Update the cursor feedback
        _cursorsSetByCode = True

        If Not _timeTextBox Is Nothing Then
            _timeTextBox.Text = _cursor1.Location.X.ToString(_preferences.NumberFormat)
            _timeTextBox.ForeColor = Control.DefaultForeColor
            _timeTextBox.Refresh()
        End If

        _cursorsSetByCode = False

    End Sub

    ''' <summary>
    ''' Each double click undoes one zoom step if the pane is zoomed, then repaints.
    ''' </summary>
    Private Sub _chart_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles _chart.DoubleClick

        Try


            If _chart.GraphPane.IsZoomed Then
                _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
            End If
            _chart.Refresh()

        Catch exc As Exception
            Global.OnException(exc)
        End Try


    End Sub

    ''' <summary>
    ''' Ends any cursor drag and restores the pointer. Returning False lets ZedGraph go on with its
    ''' own mouse-up handling.
    ''' </summary>
    Private Function ZedGraphControl1_MouseUpEvent(ByVal zgControl As ZedGraphControl, ByVal e As MouseEventArgs) As Boolean Handles _chart.MouseUpEvent

        Try

            If _isDragCursor Then
                _isDragCursor = False
            End If


            _chart.Cursor = System.Windows.Forms.Cursors.Default
            Return False

        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Function

    ''' <summary>
    ''' Runs on every mouse move. It updates the coordinate readout, moves the cursor while a drag
    ''' is active, and shows the split pointer when hovering the cursor with no modifier keys.
    ''' Returning True tells ZedGraph the move was handled.
    ''' </summary>
    Private Function _chart_MouseMoveEvent(ByVal zgControl As ZedGraphControl, ByVal e As MouseEventArgs) As Boolean Handles _chart.MouseMoveEvent

        Dim pane As GraphPane = zgControl.GraphPane

        ' Convert the click point to project coordinates 
        Dim mousePt As New PointF(e.X, e.Y)

        Dim current As Object = Nothing

        Try

            ' Translate the mointcoordinates to chartcoordinates
            Dim chartX, chartY As Double
            ' Converts pixel coordinates to axis values for the readout and the drag.
            pane.ReverseTransform(mousePt, chartX, chartY)

            ' Update the coords textobj
            UpdateCoords(chartX, chartY)
            ' Refresh repaints at once, so the readout follows the mouse without waiting for a
            ' queued paint.
            _chart.Refresh()

            ' calculate the difference in the X Axis value between the current mouse click and the
            ' last mouse click position
            Dim xDiff As Double = chartX - _startX
            Dim yDiff As Double = chartY - _startY

            ' While dragging, only X follows the mouse; the cursor keeps spanning the full chart
            ' height.
            If _isDragCursor AndAlso Not _dragCursor Is Nothing Then
                Dim pt As New PointPair(_startPair.X + chartX - _startX, _startPair.Y + chartY - _startY)

                ' The time box follows the drag through UpdateCursorFeedbackControl. Its flag
                ' keeps the box's TextChanged from moving the cursor again.
                _dragCursor.Location.X = chartX
                _chart.Cursor = System.Windows.Forms.Cursors.VSplit

                UpdateCursorFeedbackControl()
                _chart.Invalidate()

                Return True
            End If

            ' Test if a cursor was hit.
            Dim index As Integer
            ' Hit test against all graph objects, so hovering a region box or a label also returns
            ' True here.
            Using g As Graphics = Me.CreateGraphics
                If _chart.GraphPane.FindNearestObject(mousePt, g, current, index) Then

                    ' The split pointer is shown only for the cursor and only with no modifier keys
                    ' held.
                    If current Is _cursor1 AndAlso System.Windows.Forms.Control.ModifierKeys = System.Windows.Forms.Keys.None Then
                        _chart.Cursor = System.Windows.Forms.Cursors.VSplit
                    Else
                        _chart.Cursor = System.Windows.Forms.Cursors.Default
                    End If
                    _chart.Invalidate()
                    Return True
                End If
            End Using

            _chart.Cursor = System.Windows.Forms.Cursors.Default
            ' Nothing was hit, so ZedGraph does its default move handling.
            Return False

        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Function

    ''' <summary>
    ''' Trims ZedGraph's built-in context menu and adds a zoom-to-extents item. Items are matched by
    ''' their exact menu text, so a differently worded item stays in the menu.
    ''' </summary>
    Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraphControl, ByVal menu As ContextMenuStrip, ByVal mousePt As System.Drawing.Point, ByVal objState As ZedGraphControl.ContextMenuObjectState) Handles _chart.ContextMenuBuilder

        ' Build a new contextmenu 
        Dim uZoom As ToolStripItem = Nothing
        Dim removeItems As New ArrayList
        Dim mnu As ToolStripItem

        Try
            For Each mnu In menu.Items
                If Not mnu Is Nothing Then
                    ' Items are first collected and then removed in a second loop, because
                    ' removing them from the collection while iterating it would break the loop.
                    Select Case mnu.Text
                        Case "Copy"
                            removeItems.Add(mnu)
                        Case "Un-Zoom"
                            uZoom = mnu
                            removeItems.Add(mnu)
                        Case "Page Setup..."
                            removeItems.Add(mnu)
                        Case "Print..."
                            removeItems.Add(mnu)
                        Case "Save Image As..."
                            removeItems.Add(mnu)
                        Case "Set Scale to Default"
                            removeItems.Add(mnu)
                        Case "Show Point Values"
                            removeItems.Add(mnu)
                        Case "Undo All Zoom/Pan"
                            removeItems.Add(mnu)
                    End Select
                End If
            Next

            ' Remove the menuitems choosen for removal
            For Each mnu In removeItems
                menu.Items.Remove(mnu)
            Next

            ' Add undo zoom to the bottom of the list
            If Not uZoom Is Nothing Then
                ' Un-Zoom is kept, only moved to the end of the menu.
                menu.Items.Add(uZoom)
            End If

            ' Add the zoom selection menu
            _zoomToExtentsMenuItem = New ToolStripMenuItem("&Zoom to extents")
            ' A new item is made on every build. Assigning it to the WithEvents field moves the
            ' Click handler to that new item.
            menu.Items.Add(_zoomToExtentsMenuItem)

        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Sub

    Private Sub _zoomToExtentsMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _zoomToExtentsMenuItem.Click

        Try
            ZoomToExtents()
        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Sub


#End Region

#Region " ListView event handles and methods (currently to handle the delete button) "

    ''' <summary>
    ''' In row 1 (the Remove row), columns above 1 are drawn as raised buttons. Column 1 is skipped
    ''' because the first change cannot be removed.
    ''' </summary>
    Private Sub _concentrationListView_DrawSubItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewSubItemEventArgs) Handles _concentrationListView.DrawSubItem


        Try

            ' ItemIndex > 0 is only the Remove row, which exists only when not read-only.
            If e.ItemIndex > 0 AndAlso e.ColumnIndex > 1 Then

                ' Add a button to the remove boxes
                Dim r As Rectangle = New Rectangle( _
                    e.SubItem.Bounds.X + 1, _
                    e.SubItem.Bounds.Y + 1, _
                    e.SubItem.Bounds.Width - 2, _
                    e.SubItem.Bounds.Height - 2)
                ControlPaint.DrawButton(e.Graphics, r, ButtonState.Normal)

            End If


        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Sub

    ''' <summary>
    ''' Records the clicked row and subitem for the click handler, the context menu and the region
    ''' highlight. A click on empty space resets both indices to 0, which disables the context menu
    ''' item.
    ''' </summary>
    Private Sub _concentrationListView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _concentrationListView.MouseDown

        Try

            ' Get the item
            Dim clickedItem As ListViewItem = _concentrationListView.GetItemAt(e.X, e.Y)

            If clickedItem Is Nothing Then
                _clickedRow = 0
                _selectedSubItemIndex = 0
                _clickedSubItem = New ListViewItem.ListViewSubItem
            Else
                ' Row 0 is the concentrations and row 1 the Remove buttons.
                _clickedRow = _concentrationListView.Items.IndexOf(clickedItem)

                ' Get the subitem
                _selectedSubItemIndex = _concentrationListView.GetSubItemAt(e.X, e.Y, clickedItem)
                ' A GetSubItemAt result of 0 would point at the curve-name cell.
                _clickedSubItem = clickedItem.SubItems(_selectedSubItemIndex)

            End If


        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Sub

    ''' <summary>
    ''' Commits a finished cell edit to the copied change list. Unchanged text returns early without
    ''' a redraw. A non-numeric entry cancels the end of editing and keeps the editor focused.
    ''' </summary>
    Private Sub _concentrationListView_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _concentrationListView.OnSubItemEndEditing

        Dim value As Double

        Try

            ' Set text to the text written to the SubItem.
            ' If the new text is different from the old one (and end editing is not canceled).
            If e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text) Then
                ' There was no change
                Return
            Else

                ' Subitem 0 is the curve name and is never written back. Other cells carry the
                ' change's stored time in Tag, which ConcentrationChangeUpdate uses to find the
                ' change to update.
                If e.SubItemIndex > 0 Then
                    ' Test for valid input  concentration and time
                    If StringToDouble(e.DisplayText, value) Then
                        ' OK concentration can be updated in the listview and if changed in the model
                        ConcentrationChangeUpdate(e.Item.SubItems(e.SubItemIndex).Tag, value, False)
                        _isDirty = True
                    Else
                        ' Presented to the nessessary conversions in a message box an cancel the editing
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                        _concentrationListViewEditTextBox.Focus()
                        ' Cancelling keeps the editor open with the bad text, so nothing reaches
                        ' the model.
                        e.Cancel = True
                        Return
                    End If

                End If

            End If

            ' Reset the dataset to reflect changes made in the listview
            PopulateData(False, False)

        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Sub

    ''' <summary>
    ''' A click on a concentration highlights its chart region. A click on a Remove cell asks for
    ''' confirmation and removes that change. A click on a later concentration cell of row 0 opens
    ''' the in-place editor. The highlight uses _selectedSubItemIndex, which the MouseDown handler
    ''' set before this event.
    ''' </summary>
    Private Sub _concentrationListView_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _concentrationListView.OnSubItemClicked

        Try

            ' The highlight is shown even in read-only mode; only removing and editing are
            ' blocked.
            If e.SubItemIndex > 0 Then

                HighlightChartRegion()

            End If

            ' End the processing if list is readonly
            If _readonly Then Return

            ' Row 1, column 2 and above, is the Remove row. Its subitem index is passed directly
            ' as the change index.
            If e.Item.Index > 0 AndAlso e.SubItemIndex > 1 Then

                HighlightChartRegion()

                If MsgBox("Remove the concentration region?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "TraceDrawer") = MsgBoxResult.Yes Then

                    ' After a removal the full rebuild redraws both the chart and the table, since
                    ' the columns shift.
                    If e.SubItemIndex > 1 AndAlso ConcentrationChangeRemove(e.SubItemIndex) Then
                        PopulateData(False, True)
                        _isDirty = True
                    End If
                    ' Deselect the item in the listview by clearing the selected items collection
                    _concentrationListView.SelectedItems.Clear()

                End If
                ' This runs whether the answer was Yes or No, so the temporary highlight never
                ' stays.
                DeHighlightChartRegion()

            ElseIf e.SubItemIndex > 1 Then
                ' Make the item editable, if it is not a timeconcentration item
                _selectedSubItemIndex = e.SubItemIndex

                ' Start editing the item
                _concentrationListView.StartEditing(_concentrationListViewEditTextBox, e.Item, e.SubItemIndex)
            End If

        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Sub

    ''' <summary>
    ''' Keyboard navigation for the in-place editor. Tab and Right at the end of the text move to the
    ''' next cell and Left at position 0 to the previous one, wrapping within row 0 at the edges.
    ''' Enter ends editing. Every move first commits the current cell through EndEditing and moves
    ''' only if that succeeds.
    ''' </summary>
    Private Sub _concentrationListViewEditTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _concentrationListViewEditTextBox.KeyDown

        Dim item As ListViewItem
        Dim subItemIndex As Integer
        Dim selectionStart As Integer
        Dim valid As Boolean = True
        Dim newItem As ListViewItem = Nothing
        Dim newSubItemIndex As Integer
        Dim ok As Boolean = False

        Try
            'Set up the data relation to the last edited item
            item = _concentrationListView.LastEditedItem
            ' These come from the listview's last edit, not from the mouse fields, so keyboard
            ' moves work without a click.
            subItemIndex = _concentrationListView.LastEditedSubItem

            ' Establish some useful variables
            Dim itemCount As Integer = _concentrationListView.Items.Count
            ' Counts the name subitem too. With three changes the count is 4, and the last
            ' editable index is 3.
            Dim subItemCount As Integer = item.SubItems.Count
            selectionStart = _concentrationListViewEditTextBox.SelectionStart


            ' Handle editing keys
            Select Case e.KeyCode

                ' Tab from the last cell wraps to subitem 1 of row 0, as Right does, so the editor
                ' never opens on the Remove row.
                Case Keys.Tab
                    '** Handle leaving current and moving to the next cell
                    If _concentrationListView.EndEditing(True) Then
                        DeHighlightChartRegion()
                        If subItemIndex < (subItemCount - 1) Then
                            newItem = item
                            newSubItemIndex = subItemIndex + 1
                            ok = True
                        ElseIf (item.Index + 1) < itemCount Then
                            newItem = _concentrationListView.Items(0)
                            newSubItemIndex = 1
                            ok = True
                        End If
                    End If
                ' While the caret is inside the text, Right just moves the caret; valid = False
                ' leaves the key to the text box.
                Case Keys.Right
                    '** Handle editing moving te cursor to the right in the cell
                    If _concentrationListViewEditTextBox.Text.Length > selectionStart Then
                        valid = False
                    Else
                        If _concentrationListView.EndEditing(True) Then
                            DeHighlightChartRegion()

                            If subItemIndex < (subItemCount - 1) Then
                                newItem = item
                                newSubItemIndex = subItemIndex + 1
                                ok = True
                            Else
                                ' From the last cell, Right wraps to row 0, subitem 1. For
                                ' example, index 3 of 4 goes to subitem 1.
                                newItem = _concentrationListView.Items(0)
                                newSubItemIndex = 1
                                ok = True
                            End If
                        End If
                    End If
                ' Left moves to the previous cell only when the caret is at position 0.
                Case Keys.Left
                    '** Handle editing moving the cursor to the left in the cell
                    If selectionStart <> 0 Then
                        valid = False
                    Else
                        If _concentrationListView.EndEditing(True) Then
                            DeHighlightChartRegion()

                            If subItemIndex > 1 Then
                                newItem = item
                                newSubItemIndex = subItemIndex - 1
                                ok = True
                            Else
                                ' From subitem 1, Left wraps to the last cell of row 0.
                                newItem = _concentrationListView.Items(0)
                                newSubItemIndex = subItemCount - 1
                                ok = True
                            End If
                        End If
                    End If
                ' Up and Down leave valid True, so they are consumed and do nothing while editing.
                Case Keys.Up
                Case Keys.Down
                ' Enter only commits the edit. The edit box accepts Return, so the key would
                ' otherwise reach it.
                Case Keys.Enter
                    '** Handle leaving current by pressing enter
                    _concentrationListView.EndEditing(True)

                ' Every other key is left to the text box for normal typing.
                Case Else
                    valid = False
            End Select

            ' Indicate if the key entry is handled
            e.Handled = valid

            ' Start editing the selected item
            If ok Then
                ' The listview selection changes only when moving to another row, and in one
                ' update.
                If item.Index <> newItem.Index Then
                    _concentrationListView.BeginUpdate()
                    _concentrationListView.SelectedItems.Clear()
                    _concentrationListView.Items(newItem.Index).Selected = True
                    _concentrationListView.Select()
                    _concentrationListView.EndUpdate()
                End If
                _selectedSubItemIndex = newSubItemIndex
                ' _selectedSubItemIndex is set first so that the highlight raised when the editor
                ' becomes visible shows the new cell's region.
                _concentrationListView.StartEditing(_concentrationListViewEditTextBox, newItem, newSubItemIndex)
            End If

        Catch exc As Exception
            Global.OnException(exc)
        End Try


    End Sub

    ''' <summary>
    ''' Checks the typed text on every change through CheckNumericInput.
    ''' </summary>
    Private Sub _concentrationListViewEditTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListViewEditTextBox.TextChanged

        Try
            CheckNumericInput(_concentrationListViewEditTextBox)

        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Sub

    ''' <summary>
    ''' The menu item is enabled only for a concentration cell of row 0 beyond the first change, and
    ''' only when not read-only. It is disabled in every other case.
    ''' </summary>
    Private Sub _concentrationListviewContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListviewContextMenu.Popup

        Try
            ' Enable the menu item only for a concentration cell in the curve row when editable
            If Not _readonly AndAlso _clickedRow = 0 AndAlso _selectedSubItemIndex > 1 Then
                ' Return skips the disabling line below.
                _enterCurveConMenuItem.Enabled = True
                Return
            End If
            _enterCurveConMenuItem.Enabled = False


        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Sub

    Private Sub _enterCurveConMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _enterCurveConMenuItem.Click

        Try
            ' The clicked cell's Tag gives the stored time. The change at that time gets the
            ' curve's LigandConcentration, and the view is rebuilt to show it.
            ConcentrationChangeUpdate(CDbl(_clickedSubItem.Tag), CDbl(_currentCurve.LigandConcentration), False)
            _isDirty = True
            PopulateData(False, True)

        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Sub

    ''' <summary>
    ''' Ties the chart highlight to the editor's visibility: showing the editor highlights the
    ''' edited region and hiding it restores the color.
    ''' </summary>
    Private Sub _concentrationListViewEditTextBox_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListViewEditTextBox.VisibleChanged

        If _concentrationListViewEditTextBox.Visible Then
            HighlightChartRegion()
        Else
            DeHighlightChartRegion()
        End If


    End Sub

#End Region

#Region " Button event handles and methods "

    ''' <summary>
    ''' Opens the help file with the system's default application, trying PDF, then .html, then .htm
    ''' under the Help folder of the startup path.
    ''' </summary>
    Private Sub _helpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _helpButton.Click

        Dim helpFile As String
        Dim IsPDF As Boolean

        Try
            'Help using pdf if possible and then html
            helpFile = Path.Combine(Application.StartupPath, "Help\ConcentrationWizardHelp.pdf")
            ' The first file found wins and the method returns; a message is shown only if none
            ' exists.
            If File.Exists(helpFile) Then
                IsPDF = True
                OpenDocument(helpFile)
                Return
            Else
                helpFile = Path.Combine(Application.StartupPath, "Help\ConcentrationWizardHelp.html")
                If File.Exists(helpFile) Then
                    IsPDF = False
                    OpenDocument(helpFile)
                    Return
                Else
                    helpFile = Path.Combine(Application.StartupPath, "Help\ConcentrationWizardHelp.htm")
                    If File.Exists(helpFile) Then
                        IsPDF = False
                        OpenDocument(helpFile)
                        Return
                    End If
                End If
            End If

            ' No help file was found
            MsgBox("Unable to find the help file.", MsgBoxStyle.Exclamation, "TraceDrawer")

        Catch exc2 As Win32Exception

            ' Process.Start raises Win32Exception when no application can open the file. IsPDF
            ' tells which kind of reader is missing.
            If IsPDF Then
                MsgBox("You need a PDF reader to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                MsgBox("You need a html browser to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            End If

        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Sub

    ''' <summary>
    ''' Go to the next curve or exit if curve is the last one
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub _nextButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _nextButton.Click

        ' Next on the last curve ends the dialog. Otherwise it moves one curve forward, updates
        ' the button text and enablement, and rebuilds the view.
        Dim isLast As Boolean

        Try
            ' Is the last curve
            isLast = (_curves.Count - 1 = _curveIndex)

            If isLast Then
                ' Read-only sessions end with Cancel, so ShowDialog discards the copies.
                If _readonly Then
                    ' Skip saving and exit wizard
                    DialogResult = System.Windows.Forms.DialogResult.Cancel
                Else
                    ' Save its and exit wizard
                    DialogResult = System.Windows.Forms.DialogResult.OK
                End If
                ' Setting DialogResult closes the modal form, so no rebuild is needed.
                Return
            Else
                ' Show the next curve
                _curveIndex += 1
                ' Checked again after the move, so the curve before the last one switches Next to
                ' Done.
                isLast = (_curves.Count - 1 = _curveIndex)

                If isLast Then
                    _nextButton.Text = _BUTTON_TEXT_DONE
                    If _readonly Then
                        _nextButton.Enabled = False
                    End If
                End If

                If _curveIndex > 0 Then
                    _backButton.Enabled = True
                End If


            End If

            ' Passing False keeps the cursor's X position across curves.
            PopulateData(False, True)
        Catch exc As Exception
            Global.OnException(exc)

        End Try

    End Sub

    ''' <summary>
    ''' Go back to previse curve
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub _backButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _backButton.Click

        Try


            ' Does not affect the other command buttons
            _nextButton.Text = _BUTTON_TEXT_NEXT
            _nextButton.Enabled = True

            ' Moving back always leaves a later curve, so Next becomes Next and enabled again
            ' before the index changes.
            _curveIndex -= 1
            If _curveIndex = 0 Then
                _backButton.Enabled = False
            Else
                _backButton.Enabled = True

            End If

            PopulateData(False, True)

        Catch exc As Exception
            Global.OnException(exc)
        End Try

    End Sub

    ''' <summary>
    ''' Cancels the wizard and returns to calling window
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub _closeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click

        ' Close asks about unsaved work only when something changed. Yes saves with OK, No
        ' discards with Cancel, and Cancel keeps the dialog open.
        If Me._readonly Then
            ' No changes made in readonly then just exit
            DialogResult = System.Windows.Forms.DialogResult.Cancel
            Return
        End If

        If _isDirty Then

            ' Asks to user to save the changes
            Select Case MsgBox("Do you want to save the changes made?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, "TraceDrawer")
                Case MsgBoxResult.Yes
                    DialogResult = System.Windows.Forms.DialogResult.OK
                Case MsgBoxResult.No
                    DialogResult = System.Windows.Forms.DialogResult.Cancel
                ' Leaving DialogResult unset keeps the form open.
                Case MsgBoxResult.Cancel
                    Return 'Do nothing if not explicit cancel'
            End Select

        Else

            ' User clicked the CancelButton no changes where made and the wizard is directly exited
            DialogResult = System.Windows.Forms.DialogResult.Cancel

        End If

    End Sub


#End Region

#Region " TextBox event handlers and methods "

    ''' <summary>
    ''' Validates both boxes, then adds a change at the cursor time with the typed concentration.
    ''' The time box and the cursor are kept equal by the time box's TextChanged handler, so the
    ''' parsed timePoint serves only as a check. Known KineticException types become plain messages.
    ''' </summary>
    Private Sub _addChangeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _addChangeButton.Click

        Dim conc As Double = 0D
        Dim timePoint As Double = 0D

        Try

            If Not CheckNumericInput(_concTextBox, conc) Then
                MsgBox("The concentration value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                _concTextBox.SelectAll()
                _concTextBox.Focus()
                Return
            End If
            If Not CheckNumericInput(_timeTextBox, timePoint) Then
                MsgBox("The time must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                _timeTextBox.SelectAll()
                _timeTextBox.Focus()
                Return
            End If

            ' The time comes from _cursor1, in axis units. ConcentrationChangeAdd does the range
            ' and duplicate checks and scales the value.
            ConcentrationChangeAdd(_cursor1.Location.X, conc)
            _isDirty = True
            ' Clear the concentration textbox field
            _concTextBox.Clear()
            ' Rebuild the display info
            PopulateData(False, True)

        Catch exc As KineticException
            ' Outside-curve and duplicate-time failures leave the list unchanged and are reported
            ' to the user. Other exception types go to the general handler.
            If exc.Type = KineticException.KineticExceptionType.ConcentrationChangeOutsideCurve Then
                MsgBox("Failed to add the concentration change for curve:" & _
                    ControlChars.Lf & "The concentration change at the" & _
                    " specified time is outside the curve.", MsgBoxStyle.Information, "TraceDrawer")
            ElseIf exc.Type = KineticException.KineticExceptionType.OneConcentrationChangePerTimePointAllowed Then
                MsgBox("Failed to add the concentration change for curve:" & _
                    ControlChars.Lf & "The curve already have a concentration" & _
                    " change at the specified time.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                ' handle other possible user exceptions here
                Global.OnException(exc)
            End If

        Catch ex As Exception
            Global.OnException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Typing a time moves the cursor, but only for numeric text. Updates written by code are
    ''' skipped through _cursorsSetByCode.
    ''' </summary>
    Private Sub _timeTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _timeTextBox.TextChanged

        Dim cursorPos As Double
        Try
            ' If the control is not updated by code assume new value typed in
            If _cursorsSetByCode Then Return

            If CheckNumericInput(_timeTextBox, cursorPos) Then
                _cursor1.Location.X = cursorPos
                _chart.Invalidate()
            End If

        Catch exc As Exception
            Global.OnException(exc)
        End Try


    End Sub


    ''' <summary>
    ''' Checks the concentration text as it is typed. The parsed value is only used when the add
    ''' button is clicked.
    ''' </summary>
    Private Sub _concTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _concTextBox.TextChanged
        Try
            CheckNumericInput(_concTextBox)
        Catch exc As Exception
            Global.OnException(exc)
        End Try


    End Sub


#End Region

    Private Sub ConcentrationForm_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If _boldFont IsNot Nothing Then
            _boldFont.Dispose()
            _boldFont = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds again once the form is shown, so the cursor is centred on the real axis range and
    ''' the columns are sized at the final layout.
    ''' </summary>
    Private Sub ConcentrationForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        ' Autosize the columns in the listview
        PopulateData(True, True)

    End Sub
End Class
