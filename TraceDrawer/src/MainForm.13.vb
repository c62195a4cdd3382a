#Region "Imports"

Imports System.IO.Path
Imports System.IO
Imports System.Collections.ObjectModel

Imports ZedGraph

#End Region ' Imports

Partial Friend Class MainForm
  Inherits System.Windows.Forms.Form
  Implements IMainGUI

#Region "Chart mouse handling"

  ''' <summary>
  ''' Raised when a mouse button is pressed on the chart. It records what lies under the mouse for
  ''' the context menu and, for the left button, starts a drag: without modifier keys the nearest
  ''' visible cursor within _DRAG_SNAP_PIXEL_DISTANCE, with Alt (or Shift+Alt) a text box, an arrow
  ''' (by its start or end when pressed near one) or a selected curve.
  ''' </summary>
  ''' <param name="zgControl">The calling ZedGraphControl</param>
  ''' <param name="e">The MouseEventArgs object containing the mouse position</param>
  ''' <returns>true when a drag started, false to leave the press to ZedGraph (zoom)</returns>
  Private Function _chart_MouseDownEvent(ByVal zgControl As ZedGraphControl, ByVal e As MouseEventArgs) As Boolean Handles _chart.MouseDownEvent
    Const FUNCTION_NAME As String = C_MOD_NAME & "_chart_MouseDownEvent(): "
    Dim _pane As GraphPane = zgControl.GraphPane
    Dim newCoords As New PointF(e.X, e.Y) ' Point in screen coordinates
    Dim _obj As Object = Nothing
    Dim _index As Integer
    Dim _pt As PointF
    Dim _dist1 As Double = Double.MaxValue
    Dim _dist2 As Double = Double.MaxValue

    Try
      ' The press point in scale values is the start of every drag and the place of a new text
      ' box or arrow
      _pane.ReverseTransform(newCoords, _startX, _startY)
      _mouseStartClick = New Point(e.X, e.Y)
      _clickedPoint = New PointF(CSng(_startX), CSng(_startY))

      ' Only the program's own text boxes and arrows (tagged with their ChartTextBox or
      ' ChartArrow) count, not the cursor names or the coordinate readout
      _pane.FindNearestObject(newCoords, CreateGraphics, _obj, _index)
      _axisClicked = TypeOf _obj Is Axis
      _clickedChartText = Nothing
      _clickedArrow = Nothing
      If TypeOf _obj Is TextObj AndAlso TypeOf DirectCast(_obj, TextObj).Tag Is ChartTextBox Then _clickedChartText = DirectCast(_obj, TextObj)
      If TypeOf _obj Is ArrowObj AndAlso TypeOf DirectCast(_obj, ArrowObj).Tag Is ChartArrow Then _clickedArrow = DirectCast(_obj, ArrowObj)
      _clickedChartCurve = TryCast(_obj, LineItem)

      If e.Button <> MouseButtons.Left Then
        Return False
      End If
      ' Relative coordinates are shown while the button is held; MouseMove applies object drags
      ' by the increment since _lastX/_lastY, so they start at zero
      _relativeCoords = True
      _lastX = 0
      _lastY = 0

      ' Cursor drag
      If Control.ModifierKeys = Keys.None Then
        If _cursor1.IsVisible Then _dist1 = Math.Abs(_pane.XAxis.Scale.Transform(_cursor1.Location.X) - e.X)
        If _cursor2.IsVisible Then _dist2 = Math.Abs(_pane.XAxis.Scale.Transform(_cursor2.Location.X) - e.X)
        If Math.Min(_dist1, _dist2) < _DRAG_SNAP_PIXEL_DISTANCE Then
          If _dist1 <= _dist2 Then
            _dragCursor = _cursor1
          Else
            _dragCursor = _cursor2
          End If
          _startPair = New PointPair(_dragCursor.Location.X, _dragCursor.Location.Y)
          _isDragCursor = True
          _chart.Cursor = Cursors.VSplit
          Return True
        End If

      ElseIf Control.ModifierKeys = Keys.Alt OrElse Control.ModifierKeys = (Keys.Shift Or Keys.Alt) Then
        If _clickedChartText IsNot Nothing OrElse _clickedArrow IsNot Nothing Then
          ' Text box or arrow drag; an arrow pressed near its start or end moves only that point
          _dragObject = DirectCast(_obj, GraphObj)
          _isArrow = _clickedArrow IsNot Nothing
          _isArrowStart = False
          _isArrowEnd = False
          If _isArrow Then
            _pt = _pane.GeneralTransform(New PointF(_clickedArrow.Location.X, _clickedArrow.Location.Y), CoordType.AxisXYScale)
            _isArrowStart = Math.Abs(e.X - _pt.X) < _DRAG_SNAP_PIXEL_DISTANCE AndAlso Math.Abs(e.Y - _pt.Y) < _DRAG_SNAP_PIXEL_DISTANCE
            _pt = _pane.GeneralTransform(New PointF(_clickedArrow.Location.X2, _clickedArrow.Location.Y2), CoordType.AxisXYScale)
            _isArrowEnd = Not _isArrowStart AndAlso Math.Abs(e.X - _pt.X) < _DRAG_SNAP_PIXEL_DISTANCE AndAlso Math.Abs(e.Y - _pt.Y) < _DRAG_SNAP_PIXEL_DISTANCE
          End If
          _isDragobject = True
        ElseIf TypeOf _obj Is CurveItem AndAlso Not TypeOf _Runcollection.CurrentRun Is IEvaluationTool AndAlso _
               _selectedCurves.ContainsKey(DirectCast(_obj, CurveItem).Label.Text) Then
          ' Curve drag: _startPair keeps the first point, the reference of the translation
          _dragCurve = DirectCast(_obj, CurveItem)
          _startPair = New PointPair(_dragCurve.Points(0).X, _dragCurve.Points(0).Y)
          _isDragCurve = True
        End If

        If _isDragobject OrElse _isDragCurve Then
          ' The dashed line from the press point to the mouse shows the drag distance
          _dragDistanceCurve.Points(0).X = _startX
          _dragDistanceCurve.Points(0).Y = _startY
          _dragDistanceCurve.Points(1).X = _startX
          _dragDistanceCurve.Points(1).Y = _startY
          _dragDistanceCurve.IsVisible = True
          _pane.CurveList.Add(_dragDistanceCurve)
          _chart.Cursor = Cursors.SizeAll
          Return True
        End If
      End If

      ' Anything else is left to ZedGraph, which zooms
      Return False
    Catch ex As Exception
      OnException(ex)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Occurs whenever a drag starts, whenever the zedgraph control
  ''' receives an OnMouseMove message (e.g., for activating off-chart
  ''' tooltips.
  ''' </summary>
  ''' <param name="zgControl">The calling ZedGraphControl</param>
  ''' <param name="e">The MouseEventArgs object containing the mouse position</param>
  ''' <returns>true if the event was handled, false otherwise</returns>
  Private Function _chart_MouseMoveEvent(ByVal zgControl As ZedGraphControl, ByVal e As MouseEventArgs) As Boolean Handles _chart.MouseMoveEvent
    Const FUNCTION_NAME As String = C_MOD_NAME & "_chart_MouseMoveEvent(): "
    ' Setup ArrowDrag
    Dim _arrowObject As ArrowObj
    Dim _pane As GraphPane = zgControl.GraphPane
    ' Check if it is Rel moving on chart
    Dim newCoords As New PointF(e.X, e.Y) ' Point in screen coordinates
    Dim _obj As Object = Nothing
    Dim _absX, _absY As Double

    Dim _dragDiffX, _dragDiffY As Double
    Dim _pt As PointF
    Dim _curvePoint As PointPair

    Try
      ' Get pixel to Value Info
      _pane.ReverseTransform(newCoords, _absX, _absY)
      ' In relative mode the readout shows the drag start point plus the offset from it, except
      ' while a cursor is dragged. For example, a start of (2, 5) with the pointer at (3.5, 4)
      ' gives UpdateCoords(2, 5, 1.5, -1).
      If _relativeCoords AndAlso Not _isDragCursor Then
        UpdateCoords(_startX, _startY, _absX - _startX, _absY - _startY)
      Else
        UpdateCoords(_absX, _absY)
      End If

      ' Each drag branch below invalidates the chart itself before it returns, so only plain
      ' hovering needs the repaint here.
      If _isDragCurve Or _isDragCursor Or _isDragobject Then
        ' no need to refresh here, happens anyway
      Else
        _chart.Invalidate()
      End If

      ' Verwijder Mark
      If _chart.GraphPane.CurveList(_ARROW_MARK_LABEL) IsNot Nothing Then
        ' The arrow end-point marker is taken off on every move. The hover code further down adds
        ' it back only while the pointer is still near an arrow end.
        _chart.GraphPane.CurveList.Remove(_markPoint)
      End If

      ' Teken drag lijn
      If _dragDistanceCurve.IsVisible Then
        ' The second point of the drag-distance line follows the pointer in scale units.
        _dragDistanceCurve.Points(1).X = _absX
        _dragDistanceCurve.Points(1).Y = _absY
      End If

      ' The offsets are cumulative from the drag start, not per mouse move.
      _dragDiffX = _absX - _startX
      _dragDiffY = _absY - _startY
      ' Straight line dragging constraint
      If Control.ModifierKeys = (Keys.Shift Or Keys.Alt) Then
        ' With Shift+Alt, the axis with the larger pixel movement wins and the other offset is
        ' zeroed. For example, a start at pixel (100, 100) and a pointer at (160, 120) give 60 >
        ' 20, so _dragDiffY becomes 0 and the distance line is held at the start Y.
        If Math.Abs(_mouseStartClick.X - newCoords.X) > Math.Abs(_mouseStartClick.Y - newCoords.Y) Then
          _dragDiffY = 0
          _dragDistanceCurve.Points(1).Y = _startY
        Else
          _dragDiffX = 0
          _dragDistanceCurve.Points(1).X = _startX
        End If
      End If

      ' Drag Curve - moving the curve based on the original coordinates
      If _isDragCurve AndAlso _dragCurve IsNot Nothing Then
        ' Each point is shifted by the same amount, so that the first point lands on _startPair
        ' plus the cumulative offset and the curve keeps its shape. For example, points at X = 10
        ' and 12, with _startPair.X = 10 and _dragDiffX = 3, become 13 and 15. Because the
        ' position is absolute, repeated moves do not add up.
        Dim _offsetX As Double = _dragCurve.Points(0).X
        Dim _offsetY As Double = _dragCurve.Points(0).Y
        Dim _ptIndex As Integer
        For _ptIndex = 0 To _dragCurve.Points.Count - 1
          _curvePoint = _dragCurve.Points(_ptIndex)
          _curvePoint.X = _curvePoint.X - _offsetX + _startPair.X + _dragDiffX
          _curvePoint.Y = _curvePoint.Y - _offsetY + _startPair.Y + _dragDiffY
        Next

        ' Indicate dragging
        _chart.Cursor = Cursors.SizeAll

        _chart.Invalidate()
        Return True

      ElseIf _isDragCursor AndAlso _dragCursor IsNot Nothing Then
        Dim _newCurvePoint As New PointPair(_startPair.X + _absX - _startX, _startPair.Y + _absY - _startY)

        'Drag the cursor
        If _moveCursorsToPoint Then
          ' There are three placement modes: snap to the nearest X value of a selected curve,
          ' round through the preference number format, or use the raw value.
          _dragCursor.Location.X = FindNearestSelectedCurveXValue(_absX)
        ElseIf _moveCursorsToNumberFormat Then
          ' Formatting and then parsing back rounds the value to the format. For example, the
          ' format "0.00" turns 3.14159 into "3.14" and then into 3.14.
          _dragCursor.Location.X = CDbl(_absX.ToString(_preferences.NumberFormat))
        Else
          _dragCursor.Location.X = _absX
        End If

        ' Indicate dragging
        _chart.Cursor = Cursors.VSplit

        'Drag the cursorname and the other cursor
        If _dragCursor Is _cursor1 Then
          ' The cursor's name label follows it. With a constant interval width the other cursor is
          ' pushed along too: cursor 1 at 5 with width 2 puts cursor 2 at 7. The two flags tell
          ' UpdateCursorFeedbackControls which cursors changed.
          _cursor1Name.Location.X = _cursor1.Location.X

          If _intervalWidthConstant Then
            _cursor2.Location.X = _cursor1.Location.X + _intervalWidth
            _cursor2Name.Location.X = _cursor1.Location.X + _intervalWidth
            UpdateCursorFeedbackControls(True, True)
          Else
            UpdateCursorFeedbackControls(True, False)
          End If
        Else
          _cursor2Name.Location.X = _cursor2.Location.X

          If _intervalWidthConstant Then
            ' Dragging cursor 2 pulls cursor 1 behind it by the same fixed width. For example,
            ' cursor 2 at 7 with width 2 puts cursor 1 at 5.
            _cursor1.Location.X = _cursor2.Location.X - _intervalWidth
            _cursor1Name.Location.X = _cursor2.Location.X - _intervalWidth
            UpdateCursorFeedbackControls(True, True)
          Else
            UpdateCursorFeedbackControls(False, True)
          End If
        End If

        _chart.Invalidate()
        Return True

      ElseIf _isDragobject AndAlso _dragObject IsNot Nothing Then

        'Drag arrow
        If TypeOf _dragObject Is ArrowObj Then
          _arrowObject = DirectCast(_dragObject, ArrowObj)

          ' An arrow whose X is a chart fraction moves only in Y, and one whose Y is a chart
          ' fraction moves only in X. Both use the offsets after the Shift+Alt constraint.
          If _arrowObject.Location.CoordinateFrame = CoordType.XChartFractionYScale Then
            ' Keep straight
            _dragObject.Location.Y += (_dragDiffY - _lastY)
          ElseIf _arrowObject.Location.CoordinateFrame = CoordType.XScaleYChartFraction Then
            ' Keep straight
            _dragObject.Location.X += (_dragDiffX - _lastX)
          ElseIf _isArrowStart Then
            ' Moves only the first point instead of the entire line object
            _arrowObject.Location.X += (_dragDiffX - _lastX)
            ' Only the increment since the previous move is applied, because _lastX/_lastY hold
            ' the offset already used; cumulative offsets of 2 then 5 move the object by 2 then 3.
            ' Moving the start while shrinking width and height by the same amount keeps the end
            ' point (X+Width, Y+Height) fixed.
            _arrowObject.Location.Y += (_dragDiffY - _lastY)
            _arrowObject.Location.Width -= (_dragDiffX - _lastX)
            _arrowObject.Location.Height -= (_dragDiffY - _lastY)
          ElseIf _isArrowEnd Then
            ' Moves just the second point
            _arrowObject.Location.Width += (_dragDiffX - _lastX)
            ' Growing width and height moves only the end point, and the start stays where it is.
            _arrowObject.Location.Height += (_dragDiffY - _lastY)
          Else
            ' Moves the line object
            _arrowObject.Location.X += (_dragDiffX - _lastX)
            ' Without an end-point grab, the whole arrow moves by the increment.
            _arrowObject.Location.Y += (_dragDiffY - _lastY)
          End If
        ElseIf TypeOf _dragObject Is TextObj Then
          Dim clickedTextObject As TextObj = DirectCast(_dragObject, TextObj)

          ' Text boxes follow the same frame rules and offsets as arrows.
          If clickedTextObject.Location.CoordinateFrame = CoordType.XChartFractionYScale Then
            ' Keep straight
            _dragObject.Location.Y += (_dragDiffY - _lastY)
          ElseIf clickedTextObject.Location.CoordinateFrame = CoordType.XScaleYChartFraction Then
            ' Keep straight
            _dragObject.Location.X += (_dragDiffX - _lastX)
          Else
            ' Drag
            _dragObject.Location.X += (_dragDiffX - _lastX)
            _dragObject.Location.Y += (_dragDiffY - _lastY)
          End If
        Else
          ' Anders verslepen
          _dragObject.Location.X += (_dragDiffX - _lastX)
          ' Any other graph object moves freely in both axes.
          _dragObject.Location.Y += (_dragDiffY - _lastY)
        End If
        ' The offset used now is kept so the next move applies only the difference. A drag
        ' therefore needs _lastX and _lastY to be zero when it begins.
        _lastX = _dragDiffX
        _lastY = _dragDiffY

        ' Cursor for dragging
        _chart.Cursor = Cursors.SizeAll

        _chart.Invalidate()
        Return True
      Else
        ' Check if it is moving on a Curve or follower area
        Dim _isNearObject As Boolean
        Using _g As Graphics = CreateGraphics()
          _isNearObject = _chart.GraphPane.FindNearestObject(newCoords, _g, _obj, _dragIndex)
        End Using
        If _isNearObject Then
          ' The split cursor is shown over a cursor line only when no modifier key is held.
          If (_obj Is _cursor1 OrElse _obj Is _cursor2) AndAlso _
             Control.ModifierKeys = Keys.None Then

            _chart.Cursor = Cursors.VSplit

          ElseIf Control.ModifierKeys = Keys.Alt OrElse Control.ModifierKeys = (Keys.Shift Or Keys.Alt) Then
            ' If object is TextObj or ArrowObj then check to see if there is a point near enough
            ' there to possibly drag
            If (TypeOf _obj Is TextObj) OrElse _
                (TypeOf _obj Is CurveItem) OrElse _
                (TypeOf _obj Is ArrowObj) Then

              ' Add marker aan begin of einde als er dichtbij is
              If TypeOf _Runcollection.CurrentRun Is IEvaluationTool AndAlso _
                 TypeOf _obj Is CurveItem Then
                ' Do nothing, curveitems are not draggable in evaluation mode
              Else
                ' Curves in an evaluation run cannot be dragged, so they get no move cursor. Text
                ' and arrows still do.
                _chart.Cursor = Cursors.SizeAll
              End If
              If TypeOf _obj Is ArrowObj Then
                ' Arrow ends are hit-tested within 25 pixels on each axis separately, which makes
                ' a square zone rather than a circle.
                Dim distanceThreshhold As Double = 25
                Dim _found As Boolean = False
                _arrowObject = DirectCast(_obj, ArrowObj)
                ' Only arrows positioned fully in scale coordinates get end-point markers.
                If Not _arrowObject.Location.CoordinateFrame = CoordType.XChartFractionYScale AndAlso _
                         Not _arrowObject.Location.CoordinateFrame = CoordType.XScaleYChartFraction Then

                  ' GeneralTransform turns the arrow's start from scale values into pixels, so it
                  ' can be compared with the mouse position.
                  _pt = _pane.GeneralTransform(New PointF(_arrowObject.Location.X, _
                                                          _arrowObject.Location.Y), CoordType.AxisXYScale)

                  ' The start is tested first. If both ends are in range, _found stops the end
                  ' from also being marked.
                  If (_found = False) AndAlso (Math.Abs(e.X - _pt.X) < distanceThreshhold) AndAlso _
                                              (Math.Abs(e.Y - _pt.Y) < distanceThreshhold) Then
                    _markPoint.Symbol.Size = 10
                    _markPoint.Clear()
                    _markPoint.AddPoint(_arrowObject.Location.X, _arrowObject.Location.Y)
                    _chart.GraphPane.CurveList.Add(_markPoint)
                    _chart.Cursor = Cursors.SizeAll
                    _found = True
                  End If

                  _pt = _pane.GeneralTransform(New PointF(_arrowObject.Location.X2, _
                                                          _arrowObject.Location.Y2), CoordType.AxisXYScale)
                  If (_found = False) AndAlso (Math.Abs(e.X - _pt.X) < distanceThreshhold) AndAlso _
                     (Math.Abs(e.Y - _pt.Y) < distanceThreshhold) Then
                    _markPoint.Symbol.Size = 10
                    _markPoint.Clear()
                    _markPoint.AddPoint(_arrowObject.Location.X2, _arrowObject.Location.Y2)
                    _chart.GraphPane.CurveList.Add(_markPoint)
                    _chart.Cursor = Cursors.SizeAll
                    _found = True
                  End If
                  ' When the pointer is near neither end, any marker still in the curve list is
                  ' removed.
                  If (_found = False) AndAlso (_chart.GraphPane.CurveList(_ARROW_MARK_LABEL) IsNot Nothing) Then
                    _chart.GraphPane.CurveList.Remove(_markPoint)
                  End If
                End If
              End If
            End If
          End If

          ' Returning True after a hit tells ZedGraph the move is handled, which blocks its own
          ' default mouse-move processing.
          _chart.Invalidate()
          Return True
        End If
      End If

      'Reset cursor
      _chart.Cursor = Cursors.Default

      ' ZedGraph 5.2.1 draws its zoom frame through gdi32, which Mono lacks: a plain left drag (a
      ' zoom) is kept from ZedGraph, which still zooms to the mouse-up point
      If e.Button = MouseButtons.Left AndAlso Control.ModifierKeys = Keys.None Then Return True

      ' With nothing under the pointer, the cursor is reset and False lets ZedGraph handle the
      ' move as usual.
      Return False
    Catch ex As Exception
      OnException(ex)

      ' After an error is reported, False hands the event back to ZedGraph.
      Return False

    End Try
  End Function

  ''' <summary>
  ''' Raised when the user finishes dragging the mouse
  ''' </summary>
  ''' <param name="zgControl">The calling ZedGraphControl</param>
  ''' <param name="e">The MouseEventArgs object containing the mouse position</param>
  ''' <returns>true if the event was handled, false otherwise</returns>
  Private Function ZedGraphControl1_MouseUpEvent(ByVal zgControl As ZedGraphControl, ByVal e As MouseEventArgs) As Boolean Handles _chart.MouseUpEvent
    Const FUNCTION_NAME As String = C_MOD_NAME & "ZedGraphControl1_MouseUpEvent(): "

    Dim _pane As GraphPane = zgControl.GraphPane
    Dim _newCoords As New PointF(e.X, e.Y)

    Dim _curve As Curve

    Try

      ' Relative coordinate display lasts only as long as the button is held.
      _relativeCoords = False

      ' The drag-distance line is hidden and taken out of the curve list, so it does not appear in
      ' later redraws or exports.
      _dragDistanceCurve.IsVisible = False

      If _chart.GraphPane.CurveList(_TAG_DRAG_DIST_CURVE) IsNot Nothing Then
        _chart.GraphPane.CurveList.Remove(_dragDistanceCurve)
      End If

      Dim _closeMessage As Boolean = False

      ' Drag Curve
      If _isDragCurve Then
        _isDragCurve = False

        ' The undo point is recorded before the run's curve data changes. If anything below
        ' throws, the catch block drops it again.
        AddUndo(UNDO_DRAG_CURVE)

        ' The run's curve is found by the chart curve's label, so labels must be unique within a
        ' run.
        _curve = _Runcollection.CurrentRun.GetCurve(_dragCurve.Label.Text)

        ' The model curve is moved by how far the chart curve's first point travelled. For
        ' example, a start at (10, 5) and a first point now at (13, 4) give a translation of (3,
        ' -1).
        _curve.Translation(_dragCurve.Points(0).X - _startPair.X, _dragCurve.Points(0).Y - _startPair.Y, True)

        ' If the translation removed an event or interval, the chart is rebuilt with
        ' UpdateChart(True) instead of only refreshed.
        If _curve.RemovedCurveEventOrInterval Then
          _closeMessage = True
        End If

        UpdateToolGUI()

        UpdateMiniChartData(_Runcollection.CurrentRun)
      End If

      ' Drag Cursors
      If _isDragCursor Then
        _isDragCursor = False
      End If

      If _isDragobject Then
        _isDragobject = False

        If TypeOf _dragObject Is TextObj Then
          ' A text object's Tag holds its ChartTextBox, which is given the final location so the
          ' model matches the chart.
          Dim _textbox As ChartTextBox = CType(CType(_dragObject, TextObj).Tag, ChartTextBox)
          _textbox.UpdatePosition(_dragObject.Location)
        ElseIf TypeOf _dragObject Is ArrowObj Then
          Dim _arrow As ChartArrow = CType(CType(_dragObject, ArrowObj).Tag, ChartArrow)
          _arrow.UpdatePosition(_dragObject.Location)
        End If
      End If

      _chart.Cursor = Cursors.Default

      If _closeMessage Then
        UpdateChart(True)
      Else
        RefreshChart()
      End If

      ' Returning False lets ZedGraph finish its own mouse-up handling as well.
      Return False

    Catch ex As Exception
      OnException(ex)
      ' The catch block has no Return, so the function yields the default False after the undo
      ' point is dropped.
      RemoveLastUndoPoint()
    End Try
  End Function

  ''' <summary>
  ''' Occurs when the user clicks the chart
  ''' </summary>
  Private Sub _chart_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles _chart.DoubleClick
    Const FUNCTION_NAME As String = C_MOD_NAME & "_chart_DoubleClick(): "
    Try
      ' A double click steps back one zoom level. When the chart is not zoomed it only repaints.
      If _chart.GraphPane.IsZoomed Then _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
      _chart.Refresh()
    Catch ex As Exception
      OnException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Occurs when the a context menu is about to be opened in the chart
  ''' </summary>
  Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraphControl, ByVal menu As ContextMenuStrip, _
        ByVal mousePt As Point, ByVal objState As ZedGraphControl.ContextMenuObjectState) _
            Handles _chart.ContextMenuBuilder
    Const FUNCTION_NAME As String = C_MOD_NAME & "_chart_ContextMenuBuilder(): "
    ' Items are collected first and removed afterwards, because changing menu.Items inside the
    ' For Each would break the enumeration.
    Dim _menuItemsToRemove As New ArrayList
    Dim _unZoomMenuItem As ToolStripItem = Nothing
    Dim _copyMenuItem As ToolStripItem = Nothing
    Dim _menuItem As ToolStripItem

    Try
      ' When zoomed, the menu items weren't reloading correctly,
      ' so the ZedGraph menu items are reloaded here.
      For Each _menuItem In menu.Items
        If _menuItem IsNot Nothing Then
          ' Items are matched by ZedGraph's default menu captions. Copy and Un-Zoom are kept in
          ' variables so they can be put back at new positions.
          Select Case _menuItem.Text
            Case "Copy"
              _copyMenuItem = _menuItem
              _menuItemsToRemove.Add(_menuItem)
            Case "Un-Zoom"
              _unZoomMenuItem = _menuItem
              _menuItemsToRemove.Add(_menuItem)
            Case "Page Setup..."
              _menuItemsToRemove.Add(_menuItem)
            Case "Print..."
              _menuItemsToRemove.Add(_menuItem)
            Case "Save Image As..."
              _menuItemsToRemove.Add(_menuItem)
            Case "Set Scale to Default"
              _menuItemsToRemove.Add(_menuItem)
            Case "Show Point Values"
              _menuItemsToRemove.Add(_menuItem)
            Case "Undo All Zoom/Pan"
              _menuItemsToRemove.Add(_menuItem)
            Case Else

          End Select
        End If
      Next

      For Each _menuItem In _menuItemsToRemove
        menu.Items.Remove(_menuItem)
      Next

      ' "Un-Zoom" //zoom out option first
      If _unZoomMenuItem IsNot Nothing Then
        ' Un-Zoom is re-added first, so zooming out is the top entry.
        menu.Items.Add(_unZoomMenuItem)
      End If

      ' Zoom to extents
      _zoomToExtentsMenuItem = New ToolStripMenuItem("&Zoom to extents")
      ' New menu items are created on every opening, and zooming to extents is enabled only when
      ' _isZoomAllowed is set.
      _zoomToExtentsMenuItem.Enabled = _isZoomAllowed
      menu.Items.Add(_zoomToExtentsMenuItem)

      menu.Items.Add("-")

      ' Toggle visibility of selected curves
      _hideSelectedChartMenuItem = New ToolStripMenuItem(_hideSelectedMenuItem.Text)
      menu.Items.Add(_hideSelectedChartMenuItem)

      ' Only one section is added, in this order of priority: a clicked axis, then an empty spot,
      ' then a clicked text box, then a clicked arrow.
      If _axisClicked Then
        menu.Items.Add("-")

        ' Axis modifications
        _axisModificationMenuItem = New ToolStripMenuItem("&Axis settings")
        _axisModificationMenuItem.Enabled = _isZoomAllowed 'Axis modification only allowed when zoomed or when manual rescaling selected
        menu.Items.Add(_axisModificationMenuItem)
        ' Font modifications
        _fontModificationMenuItem = New ToolStripMenuItem("&Font settings")
        menu.Items.Add(_fontModificationMenuItem)

      ElseIf _clickedChartText Is Nothing AndAlso _clickedArrow Is Nothing Then

        menu.Items.Add("-")

        ' The "Add" and "Edit" text box items share the _textBoxAddMenuItem field, and likewise
        ' for arrows, so the field holds whichever item the latest menu built.
        _textBoxAddMenuItem = New ToolStripMenuItem("Add &textbox")
        menu.Items.Add(_textBoxAddMenuItem)

        _arrowAddMenuItem = New ToolStripMenuItem("Add &line/arrow")
        menu.Items.Add(_arrowAddMenuItem)

      ElseIf _clickedChartText IsNot Nothing Then

        menu.Items.Add("-")

        ' Textbox modifications
        _textBoxAddMenuItem = New ToolStripMenuItem("Edit &textbox")
        menu.Items.Add(_textBoxAddMenuItem)
        _textBoxRemoveMenuItem = New ToolStripMenuItem("Remove &textbox")
        menu.Items.Add(_textBoxRemoveMenuItem)

      ElseIf _clickedArrow IsNot Nothing Then

        menu.Items.Add("-")

        ' Arrow modifications

        _arrowAddMenuItem = New ToolStripMenuItem("Edit &line/arrow")
        menu.Items.Add(_arrowAddMenuItem)

        _arrowRemoveMenuItem = New ToolStripMenuItem("Remove &line/arrow")
        menu.Items.Add(_arrowRemoveMenuItem)

      End If

      menu.Items.Add("-")

      'Copy
      If _copyMenuItem IsNot Nothing Then
        ' ZedGraph's own Copy item is reused under a new caption, so its original click behaviour
        ' stays.
        _copyMenuItem.Text = "&Copy to clipboard"
        menu.Items.Add(_copyMenuItem)
      End If


      'Export currently selected curve
      _textExportChartMenuItem = New ToolStripMenuItem("&Export curves...")
      menu.Items.Add(_textExportChartMenuItem)

      If objState <> ZedGraphControl.ContextMenuObjectState.Background Then
        If Not (_clickedChartCurve Is Nothing) AndAlso _Runcollection.CurrentRun.ContainsCurve(_clickedChartCurve.Label.Text) Then
        End If

      End If

      ' In a finalized evaluation run, removing and hiding selected curves is disabled.
      If TypeOf _Runcollection.CurrentRun Is IEvaluationTool AndAlso DirectCast(_Runcollection.CurrentRun, IEvaluationTool).Finalized Then
        _removeSelectedCurveMenuItem.Enabled = False
        _hideSelectedMenuItem.Enabled = False
        _hideSelectedChartMenuItem.Enabled = False
      End If

    Catch ex As Exception
      OnException(ex)
    End Try
  End Sub

#End Region ' Chart mouse handling

#Region "Current run"
  ''' <summary>
  ''' Shows or hides the chart legend
  ''' </summary>
  Private Sub _legendCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _legendCheckBox.CheckedChanged
    Const FUNCTION_NAME As String = C_MOD_NAME & "_legendCheckBox_CheckedChanged(): "
    Try
      ' The legend setting is applied to the pane and also stored in the session state under
      ' _STATE_LEGEND_VISIBLE.
      _chart.GraphPane.Legend.IsVisible = _legendCheckBox.Checked
      _sessionState.AddState(_STATE_LEGEND_VISIBLE, _legendCheckBox.Checked)
      _chart.Refresh()
      ' After the legend changes, CheckChartAndLegendVisibility re-checks how the chart and legend
      ' are shown.
      CheckChartAndLegendVisibility()
    Catch ex As Exception
      OnException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Updates the GUI to reflect the fact that curves are (un)selected
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub _selectAllCurvesButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _selectAllCurvesButton.Click
    Const FUNCTION_NAME As String = C_MOD_NAME & "_selectAllCurvesButton_Click(): "
    Try
      ' After the selection changes, the chart is repainted so the selection shows at once.
      SelectAllCurves()
      _chart.Refresh()
    Catch ex As Exception
      OnException(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Updates the GUI to reflect the fact that curves are (un)selected
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub _deselectAllCurvesButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _deselectAllCurvesButton.Click
    Const FUNCTION_NAME As String = C_MOD_NAME & "_deselectAllCurvesButton_Click(): "
    Try
      ' The chart is repainted the same way after all curves are deselected.
      UnselectAllCurves()
      _chart.Refresh()
    Catch ex As Exception
      OnException(ex)
    End Try

  End Sub


  ''' <summary>
  ''' Modifies the GUI when the mouse enters a curve checkbox
  ''' </summary>
  Private Sub OnMouseEnterCheckbox(ByVal sender As Object, ByVal e As EventArgs)
    Const FUNCTION_NAME As String = C_MOD_NAME & "OnMouseEnterCheckbox(): "
    Try
      If TypeOf sender Is CheckBox Then
        Dim clickedCheckbox As CurveCheckBox = DirectCast(sender, CurveCheckBox)
        ' Hovering highlights both the checkbox and the chart curve whose label matches the
        ' checkbox text.
        clickedCheckbox.BackColor = _preferences.HighlightCheckColor
        clickedCheckbox.Refresh()
        HighlightCurve(clickedCheckbox.Text, True)

        ' _clickedCheckbox holds the checkbox under the mouse and is cleared again when the mouse
        ' leaves.
        _clickedCheckbox = clickedCheckbox
      End If
    Catch ex As Exception
      OnException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Modifies the GUI when the mouse leaves a curve checkbox
  ''' </summary>
  Private Sub OnMouseLeaveCheckbox(ByVal sender As Object, ByVal e As EventArgs)
    Const FUNCTION_NAME As String = C_MOD_NAME & "OnMouseLeaveCheckbox(): "
    Try
      If TypeOf sender Is CheckBox Then
        Dim clickedCheckbox As CurveCheckBox = DirectCast(sender, CurveCheckBox)
        ' The background goes back to the selection colour if the curve's label is in
        ' _selectedCurves, and to the form default otherwise.
        If _selectedCurves.ContainsKey(clickedCheckbox.Text) Then
          clickedCheckbox.BackColor = _preferences.SelectedColor
        Else
          clickedCheckbox.BackColor = DefaultBackColor
        End If
        clickedCheckbox.Refresh()
        ' The curve highlight added on mouse enter is removed.
        HighlightCurve(clickedCheckbox.Text, False)
        _clickedCheckbox = Nothing
      End If
    Catch ex As Exception
      OnException(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Updates the curve's visibility when its checkbox is clicked
  ''' </summary>
  Private Sub OnCheckChanged(ByVal sender As Object, ByVal e As EventArgs)
    Const FUNCTION_NAME As String = C_MOD_NAME & "OnCheckChanged(): "

    Try
      ' During bulk visibility updates this per-checkbox handler does nothing, so the chart is not
      ' rebuilt once per box.
      If _isUpdatingVisiblityAll Then Exit Sub

      ' Suppress repaint event
      _curveCheckFlowpanel.SuspendLayout()

      Dim clickedCheckbox As CurveCheckBox = DirectCast(sender, CurveCheckBox)
      Dim _curve As Curve

      ' Check if non-ref curve is shown/hidden. If reference, it won't
      ' show/hide, but check will remember what curve it belongs to and
      ' update when the user returns to a real run
      If _curveChecks.ContainsKey(clickedCheckbox.Text) Then
        ' Only checkboxes listed in _curveChecks change a curve's visibility.
        _curve = _Runcollection.CurrentRun.GetCurve(clickedCheckbox.Text)
        _curve.Visible = clickedCheckbox.Checked
        ' A hidden curve is also deselected, so it cannot stay selected while invisible.
        If Not _curve.Visible AndAlso _curve.ZedGraphSelected Then UnSelectCurve(_curve)
      End If

      RaiseEvent CurveVisibilityChanged(_Runcollection.CurrentRun)

      ' Interval controls are rebuilt because the set of visible curves has changed.
      PopulateCurveIntervalControls()

      _chart.Refresh()

      ' Update miniatures
      UpdateMiniChartData(_Runcollection.CurrentRun)

      CheckChartAndLegendVisibility()

    Catch ex As Exception
      OnException(ex)
    Finally
      ' Restore repaint event
      _curveCheckFlowpanel.ResumeLayout()
    End Try
  End Sub

  ' Notes on the implementation of using ctrl+click and shift+click
  '
  ' Currently, ZedGraph does not allow you to remember and select multiple curves
  '
  ' What is done:
  ' A private dictionary is used, containing label-curve pairs. This dictionary
  ' gets a pair added if its selected, and removed when its unselected. As the
  ' curves are selected based on label, temporary curves should *not* be in the
  ' dictionary, as the label can be confused with a real curve.
  '
  ' This selection combination is implemented in HandleSelection() in the framework
  '
  ' Ctrl+A handling is implemented.
  '
  ' When selecting a curve using shift or ctrl+shift, and sum(*) was selected before,
  ' it is deselected, as sum is based on dragged curves.

  ''' <summary>
  ''' Handles curve selection
  ''' </summary>
  Private Sub OnClickCheckbox(ByVal sender As Object, ByVal e As EventArgs)
    Const FUNCTION_NAME As String = C_MOD_NAME & "OnClickCheckbox(): "

    Try
      Dim clickedCheckbox As CurveCheckBox = DirectCast(sender, CurveCheckBox)
      ' The curve is looked up by the checkbox text, which must match a curve label in the current
      ' run.
      Dim _curve As Curve = _Runcollection.CurrentRun.GetCurve(clickedCheckbox.Text)

      ' The Ctrl and Shift states are read at click time and passed on, so SelectCurves can add to
      ' the selection or select a range instead of replacing it.
      SelectCurves(_curve, _
          My.Computer.Keyboard.CtrlKeyDown, _
          My.Computer.Keyboard.ShiftKeyDown)

      _chart.Refresh()

      ' Listeners are told about the new selection after the chart shows it.
      RaiseEvent CurveSelectionChanged(_Runcollection.CurrentRun)

      ' Only set last clicked checkbox if the click is a real one.
      _lastClickedCheckBox = clickedCheckbox
    Catch ex As Exception
      OnException(ex)
    End Try
  End Sub
#End Region

#Region "Toolbarbutton Handlers"
  ''' <summary>
  ''' Creates a new overlay
  ''' </summary>
  Private Sub _newButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _newButton.Click
    Const FUNCTION_NAME As String = C_MOD_NAME & "_newButton_Click(): "
    Try

      ' The GUI stays disabled while the overlay is built, and the Finally block always re-enables
      ' it.
      EnableGUI(False)
      Dim _newOverlay As New Overlay(_Runcollection.GetUniqueOverlayFilename, "", _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)
      ' The undo point is taken before the run collection changes. On failure the catch block
      ' removes it again.
      AddUndo(UNDO_ADD_OVERLAY)

      'Add to runcollection
      _Runcollection.AddRun(_newOverlay)
      ' The new overlay becomes the current run before the GUI, miniatures and overview are
      ' refreshed for it.
      _Runcollection.SetCurrentRun = _newOverlay
      UpdateGUIForCurrentRunChange()

      PopulateMiniatures(False)
      ResetGUI()

      PopulateOverview()

      UpdateMainMenu()

    Catch ex As Exception
      OnException(ex)
      RemoveLastUndoPoint()
    Finally
      EnableGUI(True)
    End Try
  End Sub


  ''' <summary>
  ''' Adds a run to the run collection
  ''' </summary>
  Private Sub _addRunButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _addRunButton.Click
    Const FUNCTION_NAME As String = C_MOD_NAME & "_addRunButton_Click(): "
    Try
      ' The catch blocks run in order from specific to general: run errors are reported, IO errors
      ' only show their message, and the menu is updated even if opening the file failed.
      EnableGUI(False)

      ' Get the required information
      OpenFile()

    Catch ex As RunException
      OnException(ex)
    Catch ex As IO.IOException
      ' Just display error msg
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "TraceDrawer")
    Catch ex As Exception
      OnException(ex)
    Finally
      UpdateMainMenu()
      EnableGUI(True)
    End Try
  End Sub

  Private Sub _addEvaluationButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _addEvaluationButton.Click
    Const FUNCTION_NAME As String = C_MOD_NAME & "_addEvaluationButton_Click(): "
    Try
      ' The toolbar button simply reuses the menu item's handler.
      Me._addEvaluationMenuItem_Click(sender, New EventArgs)
    Catch ex As Exception
      OnException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Removes the selected runtreeview item and all its itemattachments
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Private Sub _removeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _removeButton.Click
    Const FUNCTION_NAME As String = C_MOD_NAME & "_removeButton_Click(): "


    Try
      ' Cancelling at the prompt leaves through Exit Sub, but the Finally block still resumes the
      ' panels' layout and re-enables the GUI.
      EnableGUI(False)

      ' Warn
      If MsgBox("Are you sure you want to remove the selected items?", _
                MsgBoxStyle.Question Or MsgBoxStyle.YesNo, _
                "TraceDrawer") = MsgBoxResult.No Then Exit Sub

      ' Remove the selected run attachments and if necessary, the runtreeview item itself as well
      RemoveSelectedRuns()

      ' After removal, the panel item counts and the panel size are recalculated.
      UpdateLeftPanelItemCount()

      ResizeLeftPanel()

      ' The first miniature is made the current run, followed by the overview and the main menu.
      SetFirstMiniatureAsCurrentRun()
      PopulateOverview()

      UpdateMainMenu()

    Catch ex As Exception
      OnException(ex)
      ' On failure the last undo point is dropped.
      RemoveLastUndoPoint()
    Finally
      ' These layouts are resumed on every exit path, including cancel and error.
      _evaluationFlowPanel.ResumeLayout()
      _overlayFlowpanel.ResumeLayout()
      _runFlowpanel.ResumeLayout()

      EnableGUI(True)
      ' Activate brings the form back into focus after the message boxes.
      Activate()
    End Try

  End Sub

#End Region

End Class
