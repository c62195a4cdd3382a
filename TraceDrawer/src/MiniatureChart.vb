Imports ZedGraph

''' <summary>
''' Defines a miniature chart.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(MiniatureChart), "MiniChart.bmp")> _
Public Class MiniatureChart

#Region " Public Events "

    ''' <summary>
    ''' Raised by MouseClick, and also from MouseMove while the right button is held down over a
    ''' chart that is not selected.
    ''' </summary>
    Public Event MiniChartClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    ''' <summary>
    ''' Raised by MouseUp, and also on every MouseMove while the right button is held down, whether
    ''' or not the chart is selected.
    ''' </summary>
    Public Event MiniChartMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    ''' <summary>
    ''' Raised by MouseDoubleClick.
    ''' </summary>
    Public Event MiniChartDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    ''' <summary>
    ''' Raised after a Copy drop has been processed, even when every dropped item failed. Its
    ''' argument tells whether the target had no curves before the drop.
    ''' </summary>
    Public Event MiniChartUpdated(ByVal sender As Object, ByVal e As MiniChartUpdateEventArgs)
    ''' <summary>
    ''' Raised after a Move drop has been handed to _runCollection.MoveRuns to reorder items.
    ''' </summary>
    Public Event MiniChartOrderChanged(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region " Private Declarations "

    ''' <summary>
    ''' The item drawn by this control. Initialize, OnPaint, the color marker and all drag handlers
    ''' read it. Initialize and InitializeChart dereference it before checking for Nothing.
    ''' </summary>
    Private _run As Run
    ''' <summary>
    ''' Snapshot rendered by Initialize. OnPaint draws it, GetSelectedImage recolors it and
    ''' DrawPictureCursor shrinks it into the drag cursors.
    ''' </summary>
    Private _bgImage As Image
    ''' <summary>
    ''' Recreated on every Initialize, after RemoveAll clears the previous instance's text.
    ''' </summary>
    Private _tooltip As ToolTip
    ''' <summary>
    ''' When true, OnPaint replaces the item's background color with _selectColor. Dragging a
    ''' selected chart carries the parent form's whole selection.
    ''' </summary>
    Private _selected As Boolean
    ''' <summary>
    ''' Read at paint time only. Changing it does not repaint by itself.
    ''' </summary>
    Private _selectColor As Color
    Private _current As Boolean 'Indicates that the run is the one shown as current run in the MainForm.

    'For Drag and drop capability
    Private _muoseDownPosition As Point
    ''' <summary>
    ''' Effect chosen in DragEnter for the whole drag. DragOver reuses it when the pointer is not in
    ''' a reorder edge zone, or when source and target types differ.
    ''' </summary>
    Private _dragDropEffect As DragDropEffects
    ''' <summary>
    ''' Effect last applied in DragOver, so the control repaints only when the effect changes
    ''' instead of on every drag move.
    ''' </summary>
    Private _lastEffect As DragDropEffects
    ''' <summary>
    ''' Set by DragOver when the pointer is within 15 pixels of the top edge. OnPaint draws the
    ''' insertion bar from it, and DragDrop passes it to MoveRuns as "insert before".
    ''' </summary>
    Private _dragMoveAbove As Boolean
    ''' <summary>
    ''' Left-edge zone. Like _dragMoveAbove, it makes MoveRuns insert before the target.
    ''' </summary>
    Private _dragMoveLeft As Boolean
    ''' <summary>
    ''' Bottom-edge zone. It only selects the bar drawn, since MoveRuns receives false when neither
    ''' above nor left is set.
    ''' </summary>
    Private _dragMoveBelow As Boolean
    ''' <summary>
    ''' Right-edge zone. Like below, it means "insert after" when the drop happens.
    ''' </summary>
    Private _dragMoveRight As Boolean
    ''' <summary>
    ''' The three cursors are built by DrawPictureCursor when a drag starts, and SetCursorFeedback
    ''' switches between them for each effect.
    ''' </summary>
    Private _moveCursor As Cursor
    Private _nodropCursor As Cursor
    Private _copyCursor As Cursor

    ''' <summary>
    ''' Title font size in ZedGraph units. ZedGraph scales FontSpec sizes with the pane's scale
    ''' factor, so this is not a pixel height. CreateTitle measures with that same factor.
    ''' </summary>
    Private Const _FONT_SIZE As Integer = 40
    ''' <summary>
    ''' Margin on every side of the pane, so the drawn area is the control size minus this on each
    ''' edge.
    ''' </summary>
    Private Const _GRAPH_MARGIN As Integer = 20
    ''' <summary>
    ''' Radius of the corner color marker as a fraction of image height. At a height of 200 the
    ''' marker is a quarter disc with a radius of 50.
    ''' </summary>
    Private Const _COLOR_PERCENTAGE As Double = 0.25 '(of the height of the chart.)

#End Region

    ''' <summary>
    ''' Creates a new miniature chart.
    ''' </summary>
    ''' <param name="run">The item to be shown.</param>
    ''' <param name="xSize">The width.</param>
    ''' <param name="ySize">The height.</param>
    ''' <param name="selected">Determines if the chart will be painted as if it was selected.</param>
    Public Sub New(ByVal run As Run, ByVal xSize As Integer, ByVal ySize As Integer, ByVal selected As Boolean, ByVal selectionColor As Color)
        ' Runs InitializeComponent first, which sets the 312x200 default size. The size given here
        ' overrides it before Initialize renders, because InitializeChart copies Width and Height
        ' into the offscreen chart.
        MyClass.New()
        _run = run
        _selected = selected
        _selectColor = selectionColor
        Height = ySize
        Width = xSize
        Initialize()
    End Sub

    ''' <summary>
    ''' Disposes unmanaged resources.
    ''' </summary>
    Public Overloads Sub Dispose()
        ' Clears the item reference and then runs the base disposal, which ends in the designer's
        ' Dispose(Boolean).
        _run = Nothing
        MyBase.Dispose()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

#Region " Public Properties "


    ''' <summary>
    ''' Gets or sets the Run that is shown.
    ''' </summary>
    Public Property Run() As Run
        Get
            Return _run
        End Get
        Set(ByVal Value As Run)
            ' Assigning a new item rebuilds the whole snapshot, the title and the tooltip at once.
            _run = Value
            Initialize()
        End Set
    End Property

    ''' <summary>
    ''' Small red triangle in the right corner if true. Run set as current run in MainForm.
    ''' </summary>
    Public Property Current() As Boolean
        Get
            Return _current
        End Get
        Set(ByVal Value As Boolean)
            ' Refresh repaints immediately. OnPaint then draws a 4-pixel black frame while this is
            ' true.
            _current = Value
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Sets if the SelectionColor Overlay will be shown.
    ''' </summary>
    Public Property Selected() As Boolean
        Get
            Return _selected
        End Get
        Set(ByVal Value As Boolean)
            ' Repaints right away, because only OnPaint applies the selection recoloring. The
            ' stored snapshot is never changed.
            _selected = Value
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' The color that will be used for the Selected overlay.
    ''' </summary>
    Public Property SelectedColor() As Color
        Get
            Return _selectColor
        End Get
        Set(ByVal Value As Color)
            _selectColor = Value
        End Set
    End Property


#End Region

#Region " Public functions "

    ''' <summary>
    ''' Updates the chart.
    ''' </summary>
    Public Sub UpdateChart()
        ' Full rebuild: a new offscreen chart, title, tooltip and snapshot. Use it when the item's
        ' curves or settings change.
        Initialize()
    End Sub

    ''' <summary>
    ''' Updates the highlight.
    ''' </summary>
    Public Sub UpdateHighlight()
        ' Repaint only, reusing the existing snapshot. This is enough for selection, current or
        ' marker-color changes.
        Invalidate()
    End Sub

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Initializes the chart.
    ''' </summary>
    Private Sub Initialize()
        ' The chart lives only for this method. It is rendered to an image with GetImage, then
        ' disposed at the end, so the control never hosts a live graph.
        Dim chart As New ZedGraphControl
        InitializeChart(chart)

        If Not _tooltip Is Nothing Then
            _tooltip.RemoveAll()
        End If
        _tooltip = New ToolTip
        _tooltip.AutomaticDelay = 500
        _tooltip.AutoPopDelay = 5000
        _tooltip.InitialDelay = 500
        _tooltip.ReshowDelay = 100


        ' The title is cut to fit the chart width, and the tooltip always carries the full display
        ' name.
        If Not _run Is Nothing Then
            chart.GraphPane.Title.Text = CreateTitle(chart)
            chart.GraphPane.Title.FontSpec.StringAlignment = StringAlignment.Center
            _tooltip.SetToolTip(Me, _run.DisplayName)
        Else
            chart.GraphPane.Title.Text = "Empty graph"
            _tooltip.SetToolTip(Me, "Item is nothing")
        End If

        'Copy all curves
        If Not _run Is Nothing Then
            ' Curves mode copies cloned curves into the offscreen chart. Bitmap mode paints the
            ' item's own picture as the chart background. Any other value throws, and MouseMove
            ' and the drag handlers catch that through OnException.
            Select Case _run.MiniatureChartType
                Case Run.MiniChartType.Curves
                    Dim curve As Curve, line As LineItem
                    For Each curve In _run.Curves
                        ' Each curve is cloned before its ZedGraph line is taken, so recoloring it
                        ' black and resizing it does not alter the item's own curves.
                        line = CType(curve.Clone, Curve).ZedGraphCurve
                        line.Color = Color.Black
                        line.Line.Width = CType(curve.ZedGraphLineWidth, Single)
                        line.Symbol.Size = CType(curve.ZedGraphSymbolSize, Single)
                        chart.GraphPane.CurveList.Add(line)
                    Next

                    'Add minimum scale lines
                    If _run.AxisInfo.XAxisInfo.LockScale Then
                        Dim line5 As LineObj
                        Dim minimumXScale As Double = _run.AxisInfo.XAxisInfo.AxisMin
                        line5 = New LineObj(Color.Tomato, minimumXScale, 0, minimumXScale, 1)
                        line5.ZOrder = ZOrder.E_BehindCurves
                        line5.Line.Width = 1
                        line5.Line.Style = Drawing2D.DashStyle.Dot

                        line5.Location.CoordinateFrame = CoordType.XScaleYChartFraction
                        chart.GraphPane.GraphObjList.Add(line5)
                        Dim maximumXScale As Double = _run.AxisInfo.XAxisInfo.AxisMax
                        line5 = New LineObj(Color.Tomato, maximumXScale, 0, maximumXScale, 1)
                        line5.ZOrder = ZOrder.E_BehindCurves
                        line5.Line.Width = 1
                        line5.Line.Style = Drawing2D.DashStyle.Dot

                        line5.Location.CoordinateFrame = CoordType.XScaleYChartFraction
                        chart.GraphPane.GraphObjList.Add(line5)
                    End If
                    ' Same for a locked Y scale. XChartFractionYScale makes each line span the
                    ' full width at the AxisMin or AxisMax y value.
                    If _run.AxisInfo.YAxisInfo.LockScale Then
                        Dim line6 As LineObj
                        Dim minimumYScale As Double = _run.AxisInfo.YAxisInfo.AxisMin
                        line6 = New LineObj(Color.Tomato, 0, minimumYScale, 1, minimumYScale)
                        line6.ZOrder = ZOrder.E_BehindCurves
                        line6.Line.Width = 1
                        line6.Line.Style = Drawing2D.DashStyle.Dot

                        line6.Location.CoordinateFrame = CoordType.XChartFractionYScale
                        chart.GraphPane.GraphObjList.Add(line6)

                        Dim maximumYScale As Double = _run.AxisInfo.YAxisInfo.AxisMax
                        line6 = New LineObj(Color.Tomato, 0, maximumYScale, 1, maximumYScale)
                        line6.ZOrder = ZOrder.E_BehindCurves
                        line6.Line.Width = 1
                        line6.Line.Style = Drawing2D.DashStyle.Dot

                        line6.Location.CoordinateFrame = CoordType.XChartFractionYScale
                        chart.GraphPane.GraphObjList.Add(line6)
                    End If

                    ' Resets the pane to automatic scaling so the axes fit the copied curves. The
                    ' locked range then shows only as the dotted lines and does not clip the view.
                    chart.RestoreScale(chart.GraphPane)
                    chart.Invalidate()

                    ' The item gets the finished chart last, after the curves, lines and scaling
                    ' are in place.
                    _run.ModifyChartAfterMiniatureUpdate(chart)

                Case Run.MiniChartType.Bitmap
                    ' The picture is clamped, not tiled. It is scaled to the chart rectangle and
                    ' anchored at the top-left corner.
                    Dim _bgFill As New Fill(Me.Run.MiniatureChartBitmap, Drawing.Drawing2D.WrapMode.Clamp)
                    _bgFill.AlignH = AlignH.Left
                    _bgFill.AlignV = AlignV.Top
                    _bgFill.IsScaled = True
                    chart.GraphPane.Chart.Fill = _bgFill
                Case Else
                    Throw New Exception("Unknown miniature chart type.")
            End Select

            ' For evaluation tools every graph object placed so far is dropped, including the
            ' locked-scale lines, before the optional "Finalized" label is added.
            If TypeOf _run Is IEvaluationTool Then
                'Check if the item has been finalized.
                chart.GraphPane.GraphObjList.Clear()
                If CType(_run, IEvaluationTool).Finalized Then
                    'Add "Finalized" text.
                    Dim ft As New TextObj("Finalized", 0, 0, CoordType.ChartFraction, AlignH.Left, AlignV.Top)
                    ft.FontSpec = chart.GraphPane.Title.FontSpec.Clone()
                    ft.FontSpec.FontColor = Color.DarkRed
                    ft.FontSpec.Border.IsVisible = True
                    ft.FontSpec.Fill.IsVisible = True
                    ft.FontSpec.Fill.Color = Color.White
                    ft.ZOrder = ZedGraph.ZOrder.A_InFront
                    chart.GraphPane.GraphObjList.Add(ft)
                End If
            End If
            chart.Invalidate()
            ' The snapshot is taken only when an item exists. With Nothing, the previous _bgImage
            ' stays assigned to BackgroundImage.
            _bgImage = chart.GetImage
        End If

        BackgroundImage = _bgImage
        chart.Dispose()
        chart = Nothing
    End Sub

    ''' <summary>
    ''' Initializes a chart.
    ''' </summary>
    ''' <param name="chart">The chart to initialize.</param>
    Private Sub InitializeChart(ByVal chart As ZedGraphControl)
        ' The offscreen chart takes the control's current size, so changing Width or Height later
        ' has no effect until Initialize runs again.
        chart.Height = Height
        chart.Width = Width
        chart.GraphPane.CurveList.Clear()
        chart.GraphPane.GraphObjList.Clear()

        chart.GraphPane.Title.FontSpec.IsBold = False
        chart.GraphPane.Title.FontSpec.Size = _FONT_SIZE
        chart.GraphPane.XAxis.Title.IsVisible = False
        chart.GraphPane.XAxis.IsVisible = False
        ' Any value other than Linear maps to a logarithmic ZedGraph axis.
        If _run.XAxisType = Run.AxisType.Linear Then
            chart.GraphPane.XAxis.Type = AxisType.Linear
        Else
            chart.GraphPane.XAxis.Type = AxisType.Log
        End If
        If _run.YAxisType = Run.AxisType.Linear Then
            chart.GraphPane.YAxis.Type = AxisType.Linear
        Else
            chart.GraphPane.YAxis.Type = AxisType.Log
        End If
        chart.GraphPane.YAxis.Title.IsVisible = False
        chart.GraphPane.YAxis.IsVisible = False
        chart.GraphPane.Legend.IsVisible = False
        ' Both the pane and the plot area use the item's background color. GetSelectedImage and
        ' AddColorMarker later compare pixels against this same color.
        chart.GraphPane.Fill = New Fill(_run.BackgroundColor)
        chart.GraphPane.Chart.Fill = New Fill(_run.BackgroundColor)
        chart.GraphPane.Margin.All = _GRAPH_MARGIN

        ' Zero grace keeps the axes from being padded beyond the data range, so the curves fill
        ' the thumbnail.
        chart.GraphPane.XAxis.Scale.MinGrace = 0
        chart.GraphPane.XAxis.Scale.MaxGrace = 0
        chart.GraphPane.YAxis.Scale.MinGrace = 0
        chart.GraphPane.YAxis.Scale.MaxGrace = 0
    End Sub

    ''' <summary>
    ''' Creates a title. Makes it visible in the title if AutoTitle is choosen.
    ''' </summary>
    ''' <param name="chart">The chart containing the title.</param>
    Private Function CreateTitle(ByVal chart As ZedGraphControl) As String
        ' Grows the name one character at a time and measures each prefix at the pane's scale
        ' factor. At the first prefix wider than the chart, the name is cut before that character
        ' and "..." is appended. For example, if "Run 12" is too wide only at "Run 1", the title
        ' becomes "Run ...". A name that fits is returned whole. An empty name returns Nothing.
        Const DOTS As String = "..."
        Dim afterTitle As String = Nothing
        Dim rawTitle As String = String.Copy(_run.DisplayName)
        ' One Graphics measures every prefix and is disposed at once (see CollapsiblePanel.GetHeight).
        Dim g As Graphics = CreateGraphics()
        For i As Integer = 1 To rawTitle.Length
            afterTitle = rawTitle.Substring(0, i)
            Dim size As SizeF = chart.GraphPane.Title.FontSpec.MeasureString(g, afterTitle, chart.GraphPane.CalcScaleFactor)
            If size.Width > chart.Width Then
                afterTitle = rawTitle.Substring(0, i - 1) & DOTS
                Exit For
            End If
        Next
        g.Dispose()
        Return afterTitle
    End Function

    ''' <summary>
    ''' Handles the exceptions.
    ''' </summary>
    Private Sub OnException(ByVal ex As Exception)
        ' Logs the exception and shows its full text in a critical message box. This runs on the
        ' UI thread from event handlers, so the box blocks until it is dismissed.
        If Not ex Is Nothing Then
            _log.ExceptionLog(ex)
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "TraceDrawer")
        Else
            MsgBox("Exception is nothing", MsgBoxStyle.Critical, "TraceDrawer")
        End If
    End Sub

    ''' <summary>
    ''' Draws _bgImage onto a copy of itself through a remap table that swaps the item's background
    ''' color for _selectColor. Only pixels exactly equal to that color change, so the curves keep
    ''' their colors. The corner color marker is then added on top.
    ''' </summary>
    Private Function GetSelectedImage(ByVal img As Image) As Image
        Dim colorMap As New Drawing.Imaging.ColorMap
        Dim selectedAttributes As New Drawing.Imaging.ImageAttributes
        colorMap.NewColor = _selectColor
        img = CType(img.Clone, Bitmap)
        colorMap.OldColor = _run.BackgroundColor
        selectedAttributes.SetRemapTable(New Drawing.Imaging.ColorMap() {colorMap})
        Using g As Graphics = Graphics.FromImage(img)
            g.DrawImage(_bgImage, _
                New Point() {New Point(0, 0), New Point(img.Width, 0), New Point(0, img.Height)}, _
                New Rectangle(0, 0, img.Width, img.Height), GraphicsUnit.Pixel, selectedAttributes)
        End Using
        selectedAttributes.Dispose()
        ' A marked copy replaces the recolored one, which is then no longer needed.
        Dim recolored As Image = img
        img = AddColorMarker(img)
        If img IsNot recolored Then recolored.Dispose()
        Return img
    End Function

    ''' <summary>
    ''' Builds the drag cursors from a half-size thumbnail of the snapshot. Black and the item's
    ''' mark color are remapped to 50% alpha, which makes the curves and marker see-through. For a
    ''' multi-item drag, three copies offset by 10, 5 and 0 pixels suggest a stack, and the last
    ''' copy drawn sits on top.
    ''' </summary>
    Private Sub DrawPictureCursor(ByVal multipleDragObjects As Boolean)
        Dim tmpImg As Image = _bgImage.GetThumbnailImage(CInt(_bgImage.Width / 2), CInt(_bgImage.Height / 2), Nothing, IntPtr.Zero)
        Dim moveImg As Image
        Dim enableBmp As Bitmap

        'Draw the image over the background image.
        Dim curColorMap As New Drawing.Imaging.ColorMap
        Dim outsideColorMap As New Drawing.Imaging.ColorMap
        Dim pictureCursorAttributes As New Drawing.Imaging.ImageAttributes
        outsideColorMap.NewColor = Color.FromArgb(128, Color.Black)
        outsideColorMap.OldColor = Color.Black
        curColorMap.NewColor = Color.FromArgb(128, _run.MarkColor)
        curColorMap.OldColor = _run.MarkColor

        'Sets the picture cursor to be half transparent
        pictureCursorAttributes.SetRemapTable(New Drawing.Imaging.ColorMap() {curColorMap, outsideColorMap})

        If multipleDragObjects Then
            moveImg = New Bitmap(tmpImg.Width + 10, tmpImg.Height + 10, Drawing.Imaging.PixelFormat.Format32bppPArgb)
            Dim g As Graphics = Graphics.FromImage(moveImg)
            g.DrawImage(tmpImg, _
                New Point() {New Point(10, 10), New Point(tmpImg.Width + 10, 10), New Point(10, tmpImg.Height + 10)}, _
                New Rectangle(0, 0, tmpImg.Width, tmpImg.Height), GraphicsUnit.Pixel, pictureCursorAttributes)
            g = Graphics.FromImage(moveImg)
            g.DrawImage(tmpImg, _
                New Point() {New Point(5, 5), New Point(tmpImg.Width + 5, 5), New Point(5, tmpImg.Height + 5)}, _
                New Rectangle(0, 0, tmpImg.Width, tmpImg.Height), GraphicsUnit.Pixel, pictureCursorAttributes)
            g = Graphics.FromImage(moveImg)
            g.DrawImage(tmpImg, _
                New Point() {New Point(0, 0), New Point(tmpImg.Width, 0), New Point(0, tmpImg.Height)}, _
                New Rectangle(0, 0, tmpImg.Width, tmpImg.Height), GraphicsUnit.Pixel, pictureCursorAttributes)
        Else
            moveImg = New Bitmap(tmpImg.Width, tmpImg.Height, Drawing.Imaging.PixelFormat.Format32bppArgb)
            Dim g As Graphics = Graphics.FromImage(moveImg)
            g.DrawImage(tmpImg, _
                New Point() {New Point(0, 0), New Point(moveImg.Width, 0), New Point(0, moveImg.Height)}, _
                New Rectangle(0, 0, moveImg.Width, moveImg.Height), GraphicsUnit.Pixel, pictureCursorAttributes)
        End If

        ' Each maker gets its own clone of the image. The parent form must be a MainForm, or the
        ' cast throws here.
        enableBmp = CType(moveImg.Clone, Bitmap)
        _moveCursor = CType(ParentForm, MainForm).MakeMoveCursor(enableBmp)

        enableBmp = CType(moveImg.Clone, Bitmap)
        _nodropCursor = CType(ParentForm, MainForm).MakeNoDropCursor(enableBmp)

        enableBmp = CType(moveImg.Clone, Bitmap)
        _copyCursor = CType(ParentForm, MainForm).MakeCopyCursor(enableBmp)

        tmpImg.Dispose()
        moveImg.Dispose()
        enableBmp.Dispose()
    End Sub

    ''' <summary>
    ''' Changes the cursor at drag'n'drop
    ''' </summary>
    Private Sub SetCursorFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles Me.GiveFeedback
        ' Turns off the system cursors so the picture cursors appear. An effect other than Move,
        ' None or Copy leaves Cursor.Current unchanged.
        e.UseDefaultCursors = False
        Select Case e.Effect
            Case DragDropEffects.Move
                Cursor.Current = _moveCursor
            Case DragDropEffects.None
                Cursor.Current = _nodropCursor
            Case DragDropEffects.Copy
                Cursor.Current = _copyCursor
        End Select
    End Sub

    ''' <summary>
    ''' Paints a quarter disc of the item's mark color in the top-left corner of a copy of the
    ''' image. The pie's bounding box is centered on (0,0), and the 0-to-90-degree sweep is the
    ''' quadrant that falls inside the image. With an empty mark color, or one equal to the
    ''' background, the original image is returned untouched.
    ''' </summary>
    Private Function AddColorMarker(ByRef img As Image) As Image
        If _run.MarkColor.ToArgb = Color.Empty.ToArgb _
            OrElse _run.MarkColor.ToArgb = _run.BackgroundColor.ToArgb Then
            Return img
        End If
        Dim b_img As Image = CType(img.Clone, Image)
        Dim size As Integer = CInt(img.Height * _COLOR_PERCENTAGE)
        Using brush As New SolidBrush(_run.MarkColor), g As Graphics = Graphics.FromImage(b_img)
            g.FillPie(brush, New Rectangle(0 - size, 0 - size, size * 2, size * 2), 0, 90)
        End Using
        Return b_img
    End Function

#End Region

#Region " Protected Functions "

    ''' <summary>
    ''' The snapshot is recolored or marked on every paint, not cached, so selection and mark-color
    ''' changes show up without a rebuild. The copy painted is disposed right after drawing.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim img As Image
        If _selected Then
            img = GetSelectedImage(_bgImage)
        Else
            img = AddColorMarker(_bgImage)
        End If
        e.Graphics.DrawImage(img, 0, 0)
        ' AddColorMarker hands back _bgImage itself when there is no mark to add.
        If img IsNot _bgImage Then img.Dispose()
        If _current Then
            ' Four nested one-pixel rectangles, each 2 pixels smaller than the last, form a solid
            ' 4-pixel frame. At a width of 312 the rectangle widths are 311, 309, 307 and 305.
            e.Graphics.DrawRectangles(Pens.Black, New Rectangle() _
            {New Rectangle(0, 0, Width - 1, Height - 1), _
            New Rectangle(1, 1, Width - 3, Height - 3), _
            New Rectangle(2, 2, Width - 5, Height - 5), _
            New Rectangle(3, 3, Width - 7, Height - 7)})
        End If
        ' At most one 7-pixel gray insertion bar is shown. In a corner, above wins over below,
        ' below over left, and left over right, the same order DragOver uses to set the flags.
        If _dragMoveAbove Then
            e.Graphics.FillRectangle(Brushes.Gray, New Rectangle(0, 0, Width, 7))
            e.Graphics.DrawRectangle(Pens.Black, New Rectangle(0, 0, Width - 1, 7))
        ElseIf _dragMoveBelow Then
            e.Graphics.FillRectangle(Brushes.Gray, New Rectangle(0, Height - 7, Width, 7))
            ' The outline starts at Height - 8 so that its 7-pixel-tall rectangle, drawn with a
            ' one-pixel pen, ends on the last visible row.
            e.Graphics.DrawRectangle(Pens.Black, New Rectangle(0, Height - 8, Width - 1, 7))
        ElseIf _dragMoveLeft Then
            e.Graphics.FillRectangle(Brushes.Gray, New Rectangle(0, 0, 7, Height))
            e.Graphics.DrawRectangle(Pens.Black, New Rectangle(0, 0, 7, Height - 1))
        ElseIf _dragMoveRight Then
            e.Graphics.FillRectangle(Brushes.Gray, New Rectangle(Width - 7, 0, 7, Height))
            e.Graphics.DrawRectangle(Pens.Black, New Rectangle(Width - 8, 0, 7, Height - 1))
        End If
    End Sub

#End Region

#Region " Private Events "

    ''' <summary>
    ''' Records if a drag'n'drop operation should be initiated on MouseMove.
    ''' If this event does not take place, and a Click- or a MouseUp-event takes place instead
    ''' a normal Click- or a MouseUp-event will be generated.
    ''' </summary>
    Private Sub _chart_MouseMoveEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim dataObject As New DataObject()
        Try
            Select Case e.Button
                Case MouseButtons.None

                Case MouseButtons.Left
                    ' The drag threshold box has the system drag size and is centered on the
                    ' mouse-down point. With a 4x4 drag size and a press at (100,50), the box is
                    ' (98,48,4,4). Reaching x = 102 falls outside it, because Contains excludes
                    ' the right edge, and the drag starts.
                    Dim canDragRect As New Rectangle(_muoseDownPosition, SystemInformation.DragSize)
                    canDragRect.X -= CInt(SystemInformation.DragSize.Width / 2)
                    canDragRect.Y -= CInt(SystemInformation.DragSize.Height / 2)
                    'If mouse position changed more than the allowedDrag rectangle allows, start drag.
                    If Not canDragRect.Contains(e.X, e.Y) Then
                        Dim dragHash As Hashtable
                        ' A selected chart drags the parent form's SelectedRuns table. An
                        ' unselected one drags only its own item, keyed by ID. Both are the
                        ' Hashtable format that the drag handlers check for.
                        If _selected Then
                            dragHash = CType(ParentForm, MainForm).SelectedRuns
                        Else
                            dragHash = New Hashtable
                            dragHash.Add(_run.ID, _run)
                        End If
                        dataObject.SetData(dragHash)

                        'Draw new cursors
                        DrawPictureCursor(dragHash.Count > 1)

                        ' DoDragDrop blocks until the drop or cancel completes. During that time
                        ' GiveFeedback swaps in the cursors drawn just before.
                        Dim result As DragDropEffects = _
                            DoDragDrop(dataObject, DragDropEffects.Copy Or DragDropEffects.Move)
                    End If
                ' The right button held during movement is reported as a click when the chart is
                ' not selected, and always as a mouse-up, once for each MouseMove event.
                Case MouseButtons.Right
                    If Not Selected Then
                        RaiseEvent MiniChartClick(Me, e)
                    End If
                    RaiseEvent MiniChartMouseUp(Me, e)
            End Select
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

#Region " Drag and Drop "

#Region " Private Events "

#Region " Drag and Drop events "

    Private Sub MiniatureChart_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        ' The drag coordinates are in screen space and are converted here, because the 15-pixel
        ' edge zones are measured in client coordinates.
        Dim mouseOver As Point = Me.PointToClient(New Point(e.X, e.Y))
        ' All four flags are cleared on every move, so at most one is set afterwards and moving
        ' out of an edge zone removes the bar.
        _dragMoveAbove = False
        _dragMoveBelow = False
        _dragMoveLeft = False
        _dragMoveRight = False
        Dim dragHash As Hashtable = CType(e.Data.GetData(GetType(Hashtable)), Hashtable)
        If dragHash Is Nothing Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If

        ' Every entry must be a Run whose ID is known to _runCollection, or nothing may be
        ' dropped. After the loop, dataType holds the last entry enumerated, and that entry alone
        ' decides the source type.
        Dim htEntry As DictionaryEntry
        Dim dataType As Object = Nothing
        For Each htEntry In dragHash
            If Not TypeOf htEntry.Value Is Run Then
                e.Effect = DragDropEffects.None
                Exit Sub
            Else
                'Check if the drag originated from our application and not from some other.
                dataType = htEntry.Value
                If Not _runCollection.ContainsRun(CType(htEntry.Value, Run).ID) Then
                    e.Effect = DragDropEffects.None
                    Exit Sub
                End If
            End If
        Next

        'Check drag drop source type (the run being dragged)
        Dim sourceType As RunCollection.DataType
        ' IEvaluationTool is tested before Overlay and Run, so an item matching more than one case
        ' counts as the first match.
        Select Case True
            Case TypeOf dataType Is IEvaluationTool
                sourceType = RunCollection.DataType.Evaluation
            Case TypeOf dataType Is Overlay
                sourceType = RunCollection.DataType.Overlay
            Case TypeOf dataType Is Run
                sourceType = RunCollection.DataType.Run
            Case Else
                e.Effect = DragDropEffects.None
                Me.Invalidate()
                Exit Sub
        End Select

        'Check drag drop destination type (the run beeing dropped into)
        Dim destinationType As RunCollection.DataType
        Select Case True
            Case TypeOf _run Is IEvaluationTool
                destinationType = RunCollection.DataType.Evaluation
            Case TypeOf _run Is Overlay
                destinationType = RunCollection.DataType.Overlay
            Case TypeOf _run Is Run
                destinationType = RunCollection.DataType.Run
        End Select

        'Drag and drop used to change run order
        If sourceType = destinationType Then
            If mouseOver.Y < 15 Then
                _dragMoveAbove = True
                e.Effect = e.AllowedEffect And DragDropEffects.Move
            ElseIf Me.Height - mouseOver.Y < 15 Then
                _dragMoveBelow = True
                e.Effect = e.AllowedEffect And DragDropEffects.Move
            ElseIf mouseOver.X < 15 Then
                _dragMoveLeft = True
                e.Effect = e.AllowedEffect And DragDropEffects.Move
            ElseIf Me.Width - mouseOver.X < 15 Then
                _dragMoveRight = True
                e.Effect = e.AllowedEffect And DragDropEffects.Move
            Else
                e.Effect = _dragDropEffect
            End If
        Else
            e.Effect = _dragDropEffect
        End If

        ' Invalidate is needed because OnPaint draws the insertion bars. Repainting happens only
        ' when the effect differs from the last one applied.
        If _lastEffect <> e.Effect Then
            _lastEffect = e.Effect
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Decides once per drag entry whether the dragged items can be copied into this item. The
    ''' result is stored in _dragDropEffect for DragOver and DragDrop.
    ''' </summary>
    Private Sub _chart_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        Try
            'Check that the drag is from us and not some other drag operation.
            Dim dragHash As Hashtable = CType(e.Data.GetData(GetType(Hashtable)), Hashtable)
            If dragHash Is Nothing Then
                e.Effect = DragDropEffects.None
                Exit Sub
            End If

            Dim htEntry As DictionaryEntry
            For Each htEntry In dragHash
                If Not TypeOf htEntry.Value Is Run Then
                    e.Effect = DragDropEffects.None
                    Exit Sub
                Else
                    'Check if the drag originated from our application and not from some other.
                    If Not _runCollection.ContainsRun(CType(htEntry.Value, Run).ID) Then
                        e.Effect = DragDropEffects.None
                        Exit Sub
                    End If
                End If
            Next

            Dim runToAdd As Run
            For Each runToAdd In dragHash.Values
                Dim dragRunType As RunCollection.DataType
                Select Case True
                    Case TypeOf runToAdd Is IEvaluationTool
                        dragRunType = RunCollection.DataType.Evaluation
                    Case TypeOf runToAdd Is Overlay
                        dragRunType = RunCollection.DataType.Overlay
                    Case TypeOf runToAdd Is Run
                        dragRunType = RunCollection.DataType.Run
                End Select

                ' Evaluations may only go into an evaluation tool named "Summary". Runs and
                ' overlays may only go into an Overlay that is not an evaluation tool.
                Dim allowMove As Boolean = True
                If dragRunType = RunCollection.DataType.Evaluation Then
                    'If container is not an evaluation tool, the drop will not be allowed
                    If Not TypeOf _run Is IEvaluationTool Then allowMove = False
                    'Only Summary evaluations will accept other evaluation as custom tools.
                    If TypeOf _run Is IEvaluationTool AndAlso Not CType(_run, IEvaluationTool).Name.Equals("Summary") _
                        Then allowMove = False
                Else 'RunCollection.DataType.Overlay, RunCollection.DataType.Run
                    'Container can only accept Overlay-data and not evaluation tools.
                    If TypeOf _run Is IEvaluationTool Then allowMove = False
                    If Not TypeOf _run Is Overlay Then allowMove = False
                End If

                'Cannot drag to ourself.
                If _run.ID.Equals(runToAdd.ID) Then
                    allowMove = False
                End If

                ' One acceptable item is enough for the whole drag to show Copy. Items that do not
                ' fit are filtered out later, when AddRunToOverlay reports them in DragDrop.
                If allowMove Then
                    e.Effect = e.AllowedEffect And DragDropEffects.Copy
                    _dragDropEffect = e.Effect
                    Exit Sub
                End If
            Next
            ' ANDing with None always yields None, so the drag is refused over this chart when no
            ' item fits.
            e.Effect = e.AllowedEffect And DragDropEffects.None
            _dragDropEffect = e.Effect
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copy adds every dragged item to this item as an overlay and collects failures into one
    ''' message. Move hands the dragged table to _runCollection for reordering around this item.
    ''' </summary>
    Private Sub _chart_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim tmpErr As Boolean = False
        Dim addedToLegend As Boolean = False
        Dim tmpMsg As String = Nothing
        Try
            Dim dragHash As Hashtable = CType(e.Data.GetData(GetType(Hashtable)), Hashtable)
            If dragHash Is Nothing Then
                Exit Sub
            End If

            Dim runToAdd As Run
            Dim addedToOverlayEmpty As Boolean
            If e.Effect = DragDropEffects.Copy Then
                ' The target is treated as empty if it has no curves before the drop. That flag
                ' goes out with MiniChartUpdated.
                If _run.Curves.Count < 1 Then addedToOverlayEmpty = True
                ' One undo point covers the whole drop. It is removed again if no item could be
                ' added.
                _runCollection.AddUndoPoint("Add run to overlay ")
                'Cast type.
                For Each runToAdd In dragHash.Values
                    Try
                        ' A failure on one item is recorded and the loop continues with the next
                        ' item, so the other items can still be added.
                        _runCollection.AddRunToOverlay(runToAdd, CType(_run, Overlay), _preferences.AddRunNameToCurves)
                        addedToLegend = True 'At least one curve was added to the legend.
                    Catch sumEx As SummaryException
                        tmpErr = True
                        Select Case sumEx.Type
                            Case SummaryException.SummaryExceptionType.EvaluationNotFinalized
                                tmpMsg &= vbLf & runToAdd.DisplayName & " - Only finalized evaluation items are allowed in a summary."
                            Case SummaryException.SummaryExceptionType.EvaluationClassMissmatch
                                tmpMsg &= vbLf & runToAdd.DisplayName & " - Only the same type of evaluation items are allowed in a summary."
                            Case SummaryException.SummaryExceptionType.EvaluationTypeMissmatch
                                tmpMsg &= vbLf & runToAdd.DisplayName & " - Only evaluations using the same parameters, e.g. fit model, are allowed."
                        End Select
                    Catch ex As RunException
                        tmpErr = True
                        Select Case ex.Type
                            Case RunException.RunExceptionType.RunExists
                                tmpMsg &= vbLf & runToAdd.DisplayName & " - The item has already been added."
                            Case RunException.RunExceptionType.XAxisUnitUnmatched
                                tmpMsg &= vbLf & runToAdd.DisplayName & " - The X axis unit is unmatched"
                            Case RunException.RunExceptionType.FailedToCloneRun
                                tmpMsg &= vbLf & runToAdd.DisplayName & " - Failed to copy the run."
                            ' Unexpected run errors are logged and reported as unknown, while the
                            ' loop still moves on.
                            Case Else
                                _log.ExceptionLog(ex)
                                tmpMsg &= vbLf & runToAdd.DisplayName & " - Unknown error."
                        End Select
                    End Try
                Next
                UpdateChart() 'The chart needs to be updated even if no run was added, i.e. all runs failed.
                If Not addedToLegend Then
                    _runCollection.RemoveLastUndoPoint() 'No changes where made
                End If
                If tmpErr Then
                    MsgBox("Failed to add the following items:" & vbLf & tmpMsg, MsgBoxStyle.Information, "TraceDrawer")
                End If
                RaiseEvent MiniChartUpdated(Me, New MiniChartUpdateEventArgs(addedToOverlayEmpty))
            ElseIf e.Effect = DragDropEffects.Move Then
                ' The target item is the insertion point. The new position is before it if the top
                ' or left bar was shown, and after it otherwise.
                _runCollection.MoveRuns(dragHash, _run, _dragMoveAbove Or _dragMoveLeft)
                RaiseEvent MiniChartOrderChanged(Me, New EventArgs)
                ' Clears the drag flags and repaints, because no DragLeave follows a completed
                ' drop.
                MiniatureChart_DragLeave(Me, New System.EventArgs)
            End If
        Catch ex As RunCollectionException
            OnException(ex)
            _runCollection.RemoveLastUndoPoint()
        Catch ex As Exception
            OnException(ex)
            _runCollection.RemoveLastUndoPoint()
        End Try
    End Sub

    ''' <summary>
    ''' Clears every insertion flag and resets _lastEffect, so the next DragOver repaints even if
    ''' its effect equals the old one.
    ''' </summary>
    Private Sub MiniatureChart_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DragLeave
        _dragMoveBelow = False
        _dragMoveAbove = False
        _dragMoveLeft = False
        _dragMoveRight = False
        _lastEffect = DragDropEffects.None
        Me.Invalidate()
    End Sub

#End Region

    Private Sub _chart_DoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        RaiseEvent MiniChartDoubleClick(Me, e)
    End Sub

    Private Sub _chart_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        RaiseEvent MiniChartClick(Me, e)
    End Sub

    Private Sub _chart_MouseUpEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        RaiseEvent MiniChartMouseUp(Me, e)
    End Sub

    Private Sub _chart_MouseDownEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Stored so that MouseMove can measure the drag threshold from the point where the button
        ' went down.
        _muoseDownPosition = New Point(e.X, e.Y)
    End Sub

#End Region

#End Region

End Class
