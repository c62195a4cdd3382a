Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Collections.Generic
Imports System.ComponentModel
Imports ZedGraph
Imports System.Drawing.Bitmap
Imports System.Configuration
Imports System.Runtime.InteropServices


''' <summary>
''' Renders a kinetic interaction map held by an InteractionMapTool as a two-pane ZedGraph chart: a
''' vertical colour-scale bar on the left and the scaled map bitmap, with peak-group markers drawn
''' over it, on the right. The constructor runs Initalize with _initiating set, so control values
''' copied from the tool do not fire the change handlers; after that, every handler writes the new
''' setting back to the tool and then rebuilds the bitmaps or the peak list. Chart clicks become map
''' cell indices and are passed to the tool's peak-group methods. An undo point is pushed before
''' each change and withdrawn when the change fails. Finalizing disables every editing control.
''' Later clicks are then ignored.
''' </summary>
Public Class ImapToolForm

    ''' <summary>
    ''' Band limits at each fifth of the normalised range. CreateIMapColor uses them to split the
    ''' colour ramp into five linear segments.
    ''' </summary>
    Private Const ONE_5 As Double = 0.2
    Private Const TWO_5 As Double = 0.4
    Private Const THREE_5 As Double = 0.6
    Private Const FOUR_5 As Double = 0.8
    ''' <summary>
    ''' Screen pixels per map cell in each direction. The mouse handlers divide by a literal 10 that
    ''' must stay equal to this value, or clicks will land on the wrong cell.
    ''' </summary>
    Friend Const BITMAP_SCALE As Integer = 10
    'The width of the color scale bitmap
    Private Const _COLOR_SCALE_BITMAP_WIDTH As Integer = 9
    Private Const _KA_GRID_OFFSET As Double = 0.12
    Private Const _KD_GRID_OFFSET As Double = 0.1
    'Undo constants
    Private Const _UNDO_ADD_MANUAL_PEAK As String = "Add manual peak"
    Private Const _UNDO_ADD_AUTO_PEAK As String = "Add automatic peak"
    Private Const _UNDO_ENLARGE_PEAK As String = "Enlarge peak"
    Private Const _UNDO_REDUCE_PEAK As String = "Reduce peak"
    ''' <summary>
    ''' appSettings key whose value is the 3D viewer executable path, taken as relative to the
    ''' application directory.
    ''' </summary>
    Private Const _CONFIG_IM_3D_VIEWER As String = "im3DViewer"
    ''' <summary>
    ''' Model for the map data, peak groups and display settings. Every handler reads it, and
    ''' changes are written back to it so they persist beyond this form.
    ''' </summary>
    Private _imapItem As InteractionMapTool
    'Peak
    Private _initiating As Boolean = True
    ''' <summary>
    ''' WithEvents fields are reassigned each time the chart context menu is built, so their Handles
    ''' clauses always follow the newest menu item instances.
    ''' </summary>
    Private WithEvents _export3DMenuItem As ToolStripMenuItem
    Private WithEvents _exportMenuItem As ToolStripMenuItem
    Private WithEvents _copyPeaksMenuItem As ToolStripMenuItem
    Private WithEvents _pastePeaksMenuItem As ToolStripMenuItem
    Private WithEvents _clearPeaksMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' Mirrors the radius box through its ValueChanged handler. Callers pass it minus one as the
    ''' pattern radius for the cursor and for manual peak edits.
    ''' </summary>
    Private _peakRadius As Integer
    ''' <summary>
    ''' Full viewer path, or an empty string when the setting is missing. The context menu offers
    ''' the 3D item only when this is non-empty and the file exists.
    ''' </summary>
    Private _im3DViewerPath As String

    'Summary GUI
    Private _addedHandler As Boolean
    ''' <summary>
    ''' Cursor built on MouseEnter from the current radius pattern. MouseMoveEvent applies it in
    ''' every mode except automatic.
    ''' </summary>
    Private _cur As System.Windows.Forms.Cursor

    ''' <summary>
    ''' The optional resize gives the tab page the caller's size but never lets it get shorter than
    ''' the chart plus 2 pixels. For example, with a 448-pixel chart and a requested height of 300,
    ''' the page becomes 450 high.
    ''' </summary>
    Public Sub New(ByVal imap As InteractionMapTool, ByVal tabPageSize As Size, ByVal resize As Boolean)
        MyBase.New()
        InitializeComponent()
        ' Must be set before Initalize, which reads every setting and the map dimensions from the
        ' tool.
        _imapItem = imap
        Me.Initalize()
        If resize Then
            _imapTabPage.Size = tabPageSize
            If _imapTabPage.Height < _chart.Height + 2 Then
                _imapTabPage.Height = _chart.Height + 2
            End If
        End If
        ' Only from this point on do the control change handlers act. Before it they return at
        ' once.
        _initiating = False
    End Sub

    ''' <summary>
    ''' ZedGraph renders the whole master pane, so the image holds the colour scale, the map and the
    ''' peak markers together.
    ''' </summary>
    Public ReadOnly Property GetImapBitmapWithGroups() As Bitmap
        Get
            Return _chart.GetImage()
        End Get
    End Property

    ''' <summary>
    ''' The flag makes sure the CurveUpdated subscription is added only once, however often this is
    ''' called. Dispose removes it again.
    ''' </summary>
    Public Sub AddImanGUIHandlers()
        If Not _addedHandler Then
            _addedHandler = True
            AddHandler _imapItem.IMAinGUI.CurveUpdated, AddressOf OnCurvePropertyChanged
        End If
    End Sub

    ''' <summary>
    ''' The order matters. InitializeGUI sizes the chart before InitMasterPaneChart reads its client
    ''' rectangle, and the master pane must exist before the two bitmap builders replace the fills
    ''' in PaneList(0) and PaneList(1).
    ''' </summary>
    Private Sub Initalize()
        _im3DViewerPath = ConfigurationManager.AppSettings(_CONFIG_IM_3D_VIEWER)
        ' A non-empty setting is resolved against the application directory; a missing or empty
        ' one leaves the path empty, which hides the 3D menu item.
        If Not _im3DViewerPath Is Nothing AndAlso _im3DViewerPath.Length > 0 Then
            _im3DViewerPath = IO.Path.Combine(My.Application.Info.DirectoryPath, _im3DViewerPath)
        Else
            _im3DViewerPath = ""
        End If
        _grayScaleCheckBox.Checked = _imapItem.GrayScale
        _solidSelectionCheckBox.Checked = _imapItem.SolidSelection
        _logValuesCheckBox.Checked = _imapItem.LogValues
        _hideLowConcCurvesCheckBox.Checked = _imapItem.HideLowConcentrationeCurves
        ' The track bar minimum is 2, so a stored scale below it is raised to 2 before the track
        ' bar is given the value. The message reports the original figure.
        If _imapItem.ColorScale < 2 Then
            MsgBox("The scale cannot be set lower than " & _colorScaleTrackBar.Minimum.ToString("0") & "%, calculated scale was " & _imapItem.ColorScale.ToString("0") & "%.", MsgBoxStyle.Information, "TraceDrawer")
            _imapItem.ColorScale = 2
        End If
        _colorScaleTextBox.Text = _imapItem.ColorScale.ToString("0")
        ' A scale above the track bar's range stays in the text box only, as typed ones do.
        If _imapItem.ColorScale <= _colorScaleTrackBar.Maximum Then _colorScaleTrackBar.Value = _imapItem.ColorScale
        InitializeGUI()
        InitMasterPaneChart()
        Me.CreateColorScaleBitmap()
        CreateIMapPicture()
        ' Sets the top of the colour-scale axis so that it labels the map value that reaches the
        ' top colour, times 100. At ColorScale 50 the maximum is 200; at 200 it is 50.
        _chart.MasterPane.PaneList(0).YAxis.Scale.Max = (100 / _imapItem.ColorScale) * 100
        _chart.MasterPane.PaneList(0).AxisChange()
        'Peak group 
        PopulateListView()
        If _imapItem.Finalized Then
            Me.FinalizeGUI()
        End If
    End Sub

    ''' <summary>
    ''' Automatic mode is the default on every open. The chart gets one 10-pixel row per ka value
    ''' and one BITMAP_SCALE column per kd value, plus fixed room for axes. With 40 ka and 50 kd
    ''' values, the chart is 448 by 579 pixels.
    ''' </summary>
    Private Sub InitializeGUI()
        'Select automatic mode by default
        _peakAutoRadioButton.Checked = True
        _chart.Height = 48 + _imapItem.kaValues.Length * 10
        _chart.Width = 79 + _imapItem.kdValues.Length * BITMAP_SCALE
        Dim width As Integer = _chart.Left + _chart.Width
        Dim height As Integer = _chart.Top + _chart.Height
        ' The two check boxes sit on the chart's bottom-left corner. The controls panel fills the
        ' space to the right of the chart, up to the tab page width.
        _grayScaleCheckBox.Left = _chart.Left + 6
        _grayScaleCheckBox.Top = height - _grayScaleCheckBox.Height - 4
        _solidSelectionCheckBox.Left = _grayScaleCheckBox.Left + _grayScaleCheckBox.Width + 6
        _solidSelectionCheckBox.Top = _grayScaleCheckBox.Top
        _controlsPanel.Top = _chart.Top
        _controlsPanel.Left = width + 3
        _controlsPanel.Height = height
        _controlsPanel.Width = _imapTabPage.Width - width
    End Sub

    ''' <summary>
    ''' Builds a new master pane with two GraphPanes: the colour scale in PaneList(0), on a 0–1 by
    ''' 0–100 frame, and the map in PaneList(1), with log kd on X and log ka on Y. The bitmap fills
    ''' created here only give the frames their sizes. The image builders later replace them with
    ''' the real pictures.
    ''' </summary>
    Private Sub InitMasterPaneChart()
        'Create a masterpane
        Dim master As New MasterPane
        Dim fillImap, fillColorScale As Fill
        Dim colorScaleBitmap, IMapBitmap As Bitmap
        Dim graphPane As GraphPane
        Dim rect As RectangleF
        Dim rcLeft, rcTop As Integer
        Dim width As Single
        Dim offsetY As Single
        master.PaneList.Clear()
        master.Border.IsVisible = False
        ' The master pane covers the chart control exactly. With zero margins and gap, pane
        ' positions map directly to control pixels, which the mouse handlers depend on.
        master.Rect = _chart.ClientRectangle
        master.Margin.All = 0.0F
        master.InnerPaneGap = 0.0F
        master.IsFontsScaled = False
        master.IsPenWidthScaled = False
        'Create first bitmap and rectangle for the color scale pane
        colorScaleBitmap = New Bitmap(_COLOR_SCALE_BITMAP_WIDTH, _imapItem.kaValues.Length * BITMAP_SCALE, Imaging.PixelFormat.Format24bppRgb)
        ' rcLeft and rcTop are still 0 here, so the colour-scale pane starts at the control's
        ' top-left corner.
        rect = New RectangleF(rcLeft, rcTop, colorScaleBitmap.Width * 4, colorScaleBitmap.Height)
        'Add color scale pane to the master
        graphPane = New GraphPane(rect, "", " ", "")
        graphPane.IsFontsScaled = False
        graphPane.IsPenWidthScaled = False
        'Save the pane width
        width = graphPane.Rect.Width
        graphPane.Border.IsVisible = False
        graphPane.Margin.All = 5
        graphPane.Margin.Top = 10
        graphPane.Margin.Bottom = 10
        graphPane.Margin.Left = 5
        graphPane.Margin.Right = 9
        'Create a fill object
        fillColorScale = New Fill(colorScaleBitmap, WrapMode.Clamp)
        fillColorScale.AlignH = AlignH.Left
        fillColorScale.AlignV = AlignV.Top
        fillColorScale.IsScaled = False
        ' Set the Chart fill
        graphPane.Chart.Fill = fillColorScale.Clone()
        'Set the axixes
        graphPane.XAxis.Scale.IsSkipFirstLabel = True
        graphPane.XAxis.Scale.IsSkipLastLabel = True
        graphPane.XAxis.Scale.FontSpec.Size = 8
        graphPane.XAxis.Scale.LabelGap = 0.1F
        graphPane.XAxis.Title.Gap = 0
        graphPane.XAxis.MajorTic.IsInside = False
        graphPane.XAxis.MajorTic.IsOutside = False
        graphPane.XAxis.MinorTic.IsOutside = False
        graphPane.XAxis.MinorTic.IsInside = False
        graphPane.XAxis.MajorTic.IsOpposite = False
        graphPane.XAxis.MinorTic.IsOpposite = False
        graphPane.XAxis.Title.FontSpec.Size = 10
        graphPane.YAxis.Scale.IsVisible = False
        graphPane.YAxis.Scale.FontSpec.Size = 8
        graphPane.YAxis.Scale.LabelGap = 1.4F
        graphPane.YAxis.MajorTic.IsOpposite = False
        graphPane.YAxis.MinorTic.IsOpposite = False
        graphPane.YAxis.MajorTic.IsInside = False
        graphPane.YAxis.MajorTic.IsOutside = False
        graphPane.YAxis.MinorTic.IsOutside = False
        graphPane.YAxis.MinorTic.IsInside = False
        graphPane.YAxis.Scale.Min = 0
        graphPane.YAxis.Scale.Max = 100
        graphPane.XAxis.Scale.Min = 0
        graphPane.XAxis.Scale.Max = 1
        graphPane.YAxis.Scale.IsUseTenPower = False
        'Set the size of the pane
        graphPane.Rect = New Rectangle(rcLeft, rcTop, colorScaleBitmap.Width + 27, colorScaleBitmap.Height + 20)
        'Add the pane to the master pane list
        master.Add(graphPane)
        'We will begin setting the locations of the images.
        ' Initialize new location.
        rcLeft = CInt(graphPane.Rect.X + graphPane.Rect.Width) - 4
        ' The map pane starts 4 pixels left of the colour-scale pane's right edge, so the two
        ' panes overlap slightly.
        rcTop = 0
        'Set the images
        'Create a bitmap
        IMapBitmap = New Bitmap(_imapItem.kdValues.Length * BITMAP_SCALE, _imapItem.kaValues.Length * BITMAP_SCALE, Imaging.PixelFormat.Format24bppRgb)
        rect = New RectangleF(rcLeft, rcTop, IMapBitmap.Width, IMapBitmap.Height)
        'Create a graph pane
        graphPane = New GraphPane(rect, "", "Stability (Log kd)", "Recognition (Log ka)")
        ' Records the map bitmap width before the rectangle is enlarged. SetLayout uses it, with
        ' the saved colour-scale width, as the size proportions of the two panes.
        offsetY = graphPane.Rect.Width
        graphPane.IsFontsScaled = False
        graphPane.IsPenWidthScaled = False
        graphPane.Border.IsVisible = False
        graphPane.Margin.All = 5
        graphPane.Margin.Top = 10
        graphPane.Margin.Bottom = 10
        graphPane.Margin.Left = 5
        graphPane.Margin.Right = 5
        'Create fill object
        fillImap = New Fill(IMapBitmap, WrapMode.Clamp)
        fillImap.AlignH = AlignH.Left
        fillImap.AlignV = AlignV.Top
        fillImap.IsScaled = False
        ' Set the Chart fill
        graphPane.Chart.Fill = fillImap.Clone()
        'Set Y-axis (ka-axis)
        graphPane.XAxis.Scale.FontSpec.Size = 8
        graphPane.XAxis.Scale.LabelGap = 0.1F
        graphPane.XAxis.Title.FontSpec.Size = 10
        graphPane.XAxis.Title.Gap = 0
        graphPane.XAxis.MajorTic.IsOpposite = False
        graphPane.XAxis.MinorTic.IsOpposite = False
        graphPane.XAxis.MajorTic.IsInside = False
        graphPane.XAxis.MinorTic.IsOutside = False
        graphPane.XAxis.MinorTic.IsInside = False
        graphPane.YAxis.Scale.FontSpec.Size = 8
        graphPane.YAxis.Scale.LabelGap = 0.1F
        graphPane.YAxis.MajorTic.IsOpposite = False
        graphPane.YAxis.MinorTic.IsOpposite = False
        graphPane.YAxis.MajorTic.IsInside = False
        graphPane.YAxis.MinorTic.IsOutside = False
        graphPane.YAxis.MinorTic.IsInside = False
        graphPane.YAxis.Title.FontSpec.Size = 10
        graphPane.XAxis.MajorGrid.Color = Color.DarkGray
        graphPane.XAxis.MajorGrid.IsVisible = True
        graphPane.YAxis.MajorGrid.Color = Color.DarkGray
        graphPane.YAxis.MajorGrid.IsVisible = True
        ' These fixed axis limits frame the grid drawn over the bitmap. The bitmap itself is
        ' placed by its fill alignment, not by axis values.
        graphPane.XAxis.Scale.Min = -7.1
        graphPane.XAxis.Scale.Max = 1.1
        graphPane.YAxis.Scale.Min = 1.88
        graphPane.YAxis.Scale.Max = 8.12
        'Set the size of the pane
        graphPane.Rect = New Rectangle(rcLeft, rcTop, IMapBitmap.Width + 44, IMapBitmap.Height + 148)
        'Add the pane to the master pane list
        master.Add(graphPane)
        'Set relation beween panes
        Using layoutGraphics As Graphics = _chart.CreateGraphics()
            master.SetLayout(layoutGraphics, False, New Integer() {1, 1}, New Single() {width, offsetY})
        End Using
        ' Replacing the master pane discards any earlier panes. This method must run before code
        ' that indexes PaneList(0) or PaneList(1).
        Me._chart.MasterPane = master
        Me._chart.AxisChange()
        Me._chart.Invalidate()
    End Sub

    ''' <summary>
    ''' Called again after every scale, colour-mode or peak change, so the map bitmap is always
    ''' rebuilt in full from the map data.
    ''' </summary>
    Private Sub CreateIMapPicture()
        Dim bitmap As Bitmap
        Dim fillImap As Fill
        bitmap = CreateIMapBitmap(BITMAP_SCALE, _imapItem.ColorScale, _imapItem.GrayScale)
        ' The copy is stored before any markers are drawn, so the tool keeps an image of the map
        ' without peak groups. The clone leaves it unaffected by the drawing that follows.
        _imapItem.Imap_BitmapWithoutPeakGroups = CType(bitmap.Clone, Bitmap)

        ' Markers are drawn straight into the map bitmap, so they scale and scroll with it.
        AddPeakGroupDefinitions(bitmap, BITMAP_SCALE, _imapItem.SolidSelection)
        fillImap = New Fill(bitmap, WrapMode.Clamp)
        fillImap.AlignH = AlignH.Left
        fillImap.AlignV = AlignV.Top
        fillImap.IsScaled = True
        _chart.MasterPane.PaneList(1).Chart.Fill = fillImap
        _chart.Invalidate()
    End Sub

    ''' <summary>
    ''' Each point is a (ka index, kd index) cell. The kd index gives the column; the ka index is
    ''' counted up from the bottom row, because the map bitmap is flipped vertically. With 40 ka
    ''' values and BITMAP_SCALE 10, point (0, 3) goes to x 30, y 390. Solid mode fills the cell.
    ''' Outline mode draws a DrawRectangle of scale by scale pixels, which covers one extra pixel on
    ''' the right and bottom edges.
    ''' </summary>
    Private Sub AddPeakGroupDefinitions(ByRef bitmap As Bitmap, ByVal bitmapScale As Integer, ByVal solidSelection As Boolean)
        Dim g As Graphics
        Dim pen As Pen
        Dim brush As SolidBrush
        g = Graphics.FromImage(bitmap)
        ' Groups are drawn in list order, so where cells overlap, a later group's marker covers an
        ' earlier one.
        For Each peakGroup As PeakGroup In _imapItem.PeakGroups
            pen = New Pen(peakGroup.Color)
            'Draw peak area
            For Each pt As Point In peakGroup.Points
                If solidSelection Then
                    brush = New SolidBrush(pen.Color)
                    g.FillRectangle(brush, pt.Y * bitmapScale, (_imapItem.kaValues.Length - 1 - pt.X) * bitmapScale, bitmapScale, bitmapScale)
                    brush.Dispose()
                Else
                    g.DrawRectangle(pen, pt.Y * bitmapScale, (_imapItem.kaValues.Length - 1 - pt.X) * bitmapScale, bitmapScale, bitmapScale)
                End If
            Next
            pen.Dispose()
        Next
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Paints a 9-pixel-wide gradient as tall as the map. Row i from the bottom gets the colour for
    ''' i divided by (height minus 1), at scale 1, so the bottom row shows value 0 and the top row
    ''' value 1. The bar therefore shows the full colour range, while the scale setting is expressed
    ''' only by the axis maximum.
    ''' </summary>
    Private Sub CreateColorScaleBitmap()
        Dim bitmap As Bitmap
        Dim color As Color
        Dim fillImap As Fill
        Try
            bitmap = New Bitmap(9, _imapItem.kaValues.Length * BITMAP_SCALE, Imaging.PixelFormat.Format24bppRgb)
            For i As Integer = 0 To (_imapItem.kaValues.Length * BITMAP_SCALE) - 1
                If _imapItem.GrayScale Then
                    color = Me.CreateIMapGrayScale(i / ((_imapItem.kaValues.Length * BITMAP_SCALE) - 1), 1)
                Else
                    color = Me.CreateIMapColor(i / ((_imapItem.kaValues.Length * BITMAP_SCALE) - 1), 1)
                End If
                For j As Integer = 0 To (9 - 1)
                    ' The row index is inverted so that low values appear at the bottom, matching
                    ' the upward axis.
                    bitmap.SetPixel(0 + j, (_imapItem.kaValues.Length * BITMAP_SCALE) - 1 - i, color)
                Next
            Next
            fillImap = New Fill(bitmap, WrapMode.Clamp)
            fillImap.AlignH = AlignH.Left
            fillImap.AlignV = AlignV.Top
            fillImap.IsScaled = True
            _chart.MasterPane.PaneList(0).Chart.Fill = fillImap
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same gradient as the parameterless overload, but with a chosen pixel scale and width, and it
    ''' returns the bitmap instead of installing it in the chart.
    ''' </summary>
    Private Function CreateColorScaleBitmap(ByVal bitmapScale As Integer, ByVal width As Integer) As Bitmap
        Dim bitmap As Bitmap
        Dim color As Color
        bitmap = New Bitmap(width, _imapItem.kaValues.Length * bitmapScale, Imaging.PixelFormat.Format24bppRgb)
        For i As Integer = 0 To (_imapItem.kaValues.Length * bitmapScale) - 1
            If _imapItem.GrayScale Then
                color = Me.CreateIMapGrayScale(i / ((_imapItem.kaValues.Length * bitmapScale) - 1), 1)
            Else
                color = Me.CreateIMapColor(i / ((_imapItem.kaValues.Length * bitmapScale) - 1), 1)
            End If
            For j As Integer = 0 To (width - 1)
                bitmap.SetPixel(0 + j, (_imapItem.kaValues.Length * bitmapScale) - 1 - i, color)
            Next
        Next
        Return bitmap
    End Function

    ''' <summary>
    ''' Builds one pixel per map cell, flips the image vertically, then enlarges each cell to a
    ''' bitmapScale square. The map value is multiplied by colorScale/100 before colouring, so at
    ''' ColorScale 50 a map value of 2.0 already reaches the top colour.
    ''' </summary>
    Private Function CreateIMapBitmap(ByVal bitmapScale As Integer, ByVal colorScale As Double, ByVal grayScale As Boolean) As Bitmap
        Dim bitmap, bitmap2 As Bitmap
        Dim color As Color
        Dim g As Graphics
        Dim counter As Integer
        Dim kaLength As Integer = _imapItem.kaValues.Length
        Dim kdLength As Integer = _imapItem.kdValues.Length
        Dim bitmapData As Imaging.BitmapData
        Dim argb() As Integer
        ' The bitmap is 24-bit, but the lock requests 32-bit ARGB. The buffer therefore holds one
        ' Integer per pixel with no row padding, and Width times Height elements cover it exactly.
        bitmap = New Bitmap(kdLength, kaLength, Imaging.PixelFormat.Format24bppRgb)
        'Transforrm mapdata to bitmapdata
        bitmapData = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format32bppArgb)
        'Move data
        ReDim argb(((bitmap.Width * bitmap.Height)) - 1)
        ' Reads the locked pixels into the array first. Every element is overwritten in the loop,
        ' and the write-back below then fills the whole image.
        Marshal.Copy(bitmapData.Scan0, argb, 0, argb.Length)
        counter = 0
        ' MapData row i (ka index) fills bitmap row i, and column j (kd index) fills bitmap column
        ' j, so ka index 0 is on the top row until the flip.
        For i As Integer = 0 To kaLength - 1
            For j As Integer = 0 To kdLength - 1
                If grayScale Then
                    color = CreateIMapGrayScale(_imapItem.MapData(i, j), (colorScale / 100))
                Else
                    color = CreateIMapColor(_imapItem.MapData(i, j), (colorScale / 100))
                End If
                argb(counter) = color.ToArgb
                counter += 1
            Next
        Next
        Marshal.Copy(argb, 0, bitmapData.Scan0, argb.Length)
        bitmap.UnlockBits(bitmapData)
        'Flip the bitmap on the ka-axis
        bitmap.RotateFlip(RotateFlipType.Rotate180FlipX)
        'Creates a new bitmap with the same orientation as the image on screen
        bitmap2 = New Bitmap(kdLength * bitmapScale, kaLength * bitmapScale, Imaging.PixelFormat.Format24bppRgb)
        ' Nearest-neighbour scaling gives each cell a flat square. The Half pixel offset keeps the
        ' edge cells from being shaded by interpolation.
        g = Graphics.FromImage(bitmap2)
        g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half 'This must added to avoid bilinear interpolation among the borders
        g.DrawImage(bitmap, 0, 0, bitmap2.Width, bitmap2.Height)
        g.Dispose()
        bitmap.Dispose()
        Return bitmap2
    End Function

    ''' <summary>
    ''' The value is scaled, then clamped to just below 1 so it falls in one of five bands.
    ''' Color.FromArgb takes red, green, blue, so the first local fills the red channel, the second
    ''' the green channel, and the local named red the blue channel. On screen the ramp runs black,
    ''' blue, cyan, green, yellow, red.
    ''' </summary>
    Public Function CreateIMapColor(ByVal d As Double, ByVal colorScale As Double) As Color
        Dim green As Double = 1
        Dim blue As Double = 1
        Dim red As Double = 1
        d = d * colorScale
        If d < 0 Then d = 0
        ' A value of exactly 1 or more would otherwise land past the last band.
        If d >= 1 Then d = 0.9999999999999999
        ' Worked example: d = 0.3 falls in the second band. The local named blue becomes 0.5,
        ' green stays 0, and the local named red stays 1, giving FromArgb(0, 128, 255), a blue
        ' with some green.
        If d < ONE_5 Then
            red = d / ONE_5
            green = 0
            blue = 0
        ElseIf d < TWO_5 Then
            blue = (d - ONE_5) / ONE_5
            green = 0
        ElseIf d < THREE_5 Then
            red = 1 - ((d - TWO_5) / ONE_5)
            green = 0
        ElseIf d < FOUR_5 Then
            red = 0
            green = (d - THREE_5) / ONE_5
        Else
            red = 0
            blue = 1 - ((d - FOUR_5) / ONE_5)
        End If
        Return Color.FromArgb(CInt(255 * green), CInt(255 * blue), CInt(255 * red))
    End Function

    ''' <summary>
    ''' Scaled and clamped as in the colour ramp, then inverted, so 0 is white and values near 1 are
    ''' near black. For example, d = 0.5 gives 255 minus CInt(127.5), that is 255 − 128 = 127.
    ''' </summary>
    Public Function CreateIMapGrayScale(ByVal d As Double, ByVal colorScale As Double) As Color
        Dim value As Integer
        d = d * colorScale
        If d < 0 Then d = 0
        If d >= 1 Then d = 0.9999999999999999
        value = 255 - CInt(255 * d)
        Return Color.FromArgb(value, value, value)
    End Function

    ''' <summary>
    ''' Shared refresh after any peak-group change: redraws the map with its markers, reapplies the
    ''' highest-concentration filter and rebuilds the list.
    ''' </summary>
    Private Sub UpdateGroupGUI()
        CreateIMapPicture()
        HideLowConcCurves(_imapItem.HideLowConcentrationeCurves)
        PopulateListView()
    End Sub

    ''' <summary>
    ''' Rebuilds the columns and all rows from the tool's peak groups, then restores the first
    ''' previously selected row by index if it still exists. The first cell shows only the group
    ''' colour as its background. UseItemStyleForSubItems must be False for that sub-item colour to
    ''' show.
    ''' </summary>
    Friend Sub PopulateListView()
        Dim cols(7) As String
        Dim column As ColumnHeader
        Dim listViewItem As ListViewItem
        Dim previousSelection As Integer
        _groupListViewEx.BeginUpdate()
        If _groupListViewEx.SelectedIndices.Count > 0 Then
            previousSelection = _groupListViewEx.SelectedIndices.Item(0)
        Else
            previousSelection = -1
        End If
        ' ListView.Clear removes items and columns alike, so the headers are rebuilt on every call
        ' to match the log setting.
        InitializeListView()
        If _imapItem.LogValues Then
            For Each peakGroup As PeakGroup In _imapItem.PeakGroups
                cols(0) = ""
                cols(1) = peakGroup.Id.ToString
                cols(2) = peakGroup.PosKa.ToString(_preferences.NumberFormat)
                cols(3) = peakGroup.PosKd.ToString(_preferences.NumberFormat)
                cols(4) = peakGroup.KD.ToString(_preferences.NumberFormat)
                cols(5) = peakGroup.Weight.ToString(_preferences.NumberFormat)
                cols(6) = peakGroup.MinKa.ToString(_preferences.NumberFormat) & " - " & _
                        peakGroup.MaxKa.ToString(_preferences.NumberFormat)
                cols(7) = peakGroup.MinKd.ToString(_preferences.NumberFormat) & " - " & _
                          peakGroup.MaxKd.ToString(_preferences.NumberFormat)
                listViewItem = _groupListViewEx.Items.Add(New ListViewItem(cols))
                listViewItem.UseItemStyleForSubItems = False
                listViewItem.SubItems.Item(0).BackColor = peakGroup.Color
            Next
        Else
            ' Values are stored as logarithms. In linear mode each is shown as 10 to that power,
            ' for example PosKa 5.3 as about 2.0E+05. Weight is shown unchanged in both modes.
            For Each peakGroup As PeakGroup In _imapItem.PeakGroups
                cols(0) = ""
                cols(1) = peakGroup.Id.ToString
                cols(2) = (10.0 ^ peakGroup.PosKa).ToString(_preferences.NumberFormatScientific)
                cols(3) = (10.0 ^ peakGroup.PosKd).ToString(_preferences.NumberFormatScientific)
                cols(4) = (10.0 ^ peakGroup.KD).ToString(_preferences.NumberFormatScientific)
                cols(5) = peakGroup.Weight.ToString(_preferences.NumberFormat)
                cols(6) = (10.0 ^ peakGroup.MinKa).ToString(_preferences.NumberFormatScientific) & " - " & _
                          (10.0 ^ peakGroup.MaxKa).ToString(_preferences.NumberFormatScientific)
                cols(7) = (10.0 ^ peakGroup.MinKd).ToString(_preferences.NumberFormatScientific) & " - " & _
                          (10.0 ^ peakGroup.MaxKd).ToString(_preferences.NumberFormatScientific)
                listViewItem = _groupListViewEx.Items.Add(New ListViewItem(cols))
                listViewItem.UseItemStyleForSubItems = False
                listViewItem.SubItems.Item(0).BackColor = peakGroup.Color
            Next
        End If
        ' A width of -2 autosizes a column to its content and header, but on the last column it
        ' stretches to fill the view. A temporary blank column takes that last place while the
        ' real columns are sized, and is then removed.
        column = New ColumnHeader
        column.Text = ""
        _groupListViewEx.Columns.Add(column)
        For i As Integer = 0 To _groupListViewEx.Columns.Count - 2
            _groupListViewEx.Columns.Item(i).Width = -2
        Next
        _groupListViewEx.Columns.Remove(column)
        _groupListViewEx.EndUpdate()
        If previousSelection > -1 AndAlso previousSelection < _groupListViewEx.Items.Count Then
            _groupListViewEx.SelectedIndices.Add(previousSelection)
        End If
    End Sub

    Private Sub InitializeListView()
        Dim logString As String = ""
        Me._groupListViewEx.Clear()
        'Add columns
        If _imapItem.LogValues Then
            logString = " log"
        End If
        Me._groupListViewEx.Columns.Add("Color", 30, HorizontalAlignment.Left)
        Me._groupListViewEx.Columns.Add("Id", 30, HorizontalAlignment.Right)
        Me._groupListViewEx.Columns.Add("Pos. " & logString & " ka", 30, HorizontalAlignment.Right)
        Me._groupListViewEx.Columns.Add("Pos. " & logString & " kd", 30, HorizontalAlignment.Right)
        Me._groupListViewEx.Columns.Add("Pos. " & logString & " KD", 30, HorizontalAlignment.Right)
        Me._groupListViewEx.Columns.Add("Weight (%)", 30, HorizontalAlignment.Right)
        Me._groupListViewEx.Columns.Add("Width " & logString & " ka", 30, HorizontalAlignment.Right)
        Me._groupListViewEx.Columns.Add("Width " & logString & " kd", 30, HorizontalAlignment.Right)
    End Sub

    ''' <summary>
    ''' Disables all editing controls. Copying peak groups, display options and list selection stay
    ''' available. Nothing re-enables them, so a finalized map stays read-only for the life of this
    ''' form.
    ''' </summary>
    Private Sub FinalizeGUI()
        _colorScaleTextBox.Enabled = False
        _colorScaleTrackBar.Enabled = False
        _autoScaleButton.Enabled = False
        _clearGroupsButton.Enabled = False
        _pastePeakGroupsButton.Enabled = False
        _peakAutoRadioButton.Enabled = False
        _toleranceNumericUpDown.Enabled = False
        _peakManualRadioButton.Enabled = False
        _addToPeakRadioButton.Enabled = False
        _removeFromRadioButton.Enabled = False
        _radiusNumericUpDown.Enabled = False
        _deletePeakGroupMenuItem.Enabled = False
        _finalizeButton.Enabled = False
    End Sub

    ''' <summary>
    ''' Tolerance applies only to automatic detection, and the radius applies to the other three
    ''' modes. The handler calling this also fires when automatic mode is left for enlarge or
    ''' reduce, so the radius box is enabled for those modes too.
    ''' </summary>
    Private Sub UpdatePeakGUI(ByVal autoMode As Boolean)
        _toleranceLabel.Enabled = autoMode
        _toleranceNumericUpDown.Enabled = autoMode
        _radiusLabel.Enabled = Not autoMode
        _radiusNumericUpDown.Enabled = Not autoMode
    End Sub

    ''' <summary>
    ''' All curves of every raw-data curve are first shown, or hidden when hide is set. Then the
    ''' curve set whose highest concentration is the largest is shown in any case. For example, with
    ''' highest concentrations of 10, 50 and 25, only the 50 set stays visible. Sorting works on a
    ''' copy, so each curve's own c array keeps its order.
    ''' </summary>
    Private Sub HideLowConcCurves(ByVal hide As Boolean)
        Dim max As Double = Double.MinValue
        Dim maxC As Double
        Dim sortedCValues() As Double
        Dim selectedCurve As rmathif.CurveXYC = Nothing
        For Each curve As rmathif.CurveXYC In _imapItem.RawDataCurves
            For Each c As Curve In _imapItem.GetCurves(curve.id)
                c.Visible = Not hide
            Next
            ReDim sortedCValues(curve.c.Length - 1)
            Array.Copy(curve.c, sortedCValues, sortedCValues.Length)
            Array.Sort(sortedCValues)
            maxC = sortedCValues(sortedCValues.Length - 1)
            If maxC > max Then
                max = maxC
                selectedCurve = curve
            End If
        Next
        'Show selected curve
        For Each c As Curve In _imapItem.GetCurves(selectedCurve.id)
            ' When hide is False, this repeats the visibility already set above.
            c.Visible = True
        Next
    End Sub

    ''' <summary>
    ''' Each point in the tool's cursor pattern for the current radius becomes an outlined square,
    ''' twice BITMAP_SCALE on each side, offset by one cell. The bitmap is sized by the largest X
    ''' and Y in the pattern.
    ''' </summary>
    Private Function DrawCursorBitmap() As Bitmap
        Dim maxX As Integer
        Dim maxY As Integer
        Dim pt As Point
        Dim points As List(Of Point)
        Dim rect As Rectangle
        Dim g As Graphics
        Dim bmp2 As Bitmap
        Dim rects As New List(Of Rectangle)
        'Calculate rectangle coordinates (fill all points in radius that exist in _imapItem.CreateCursorPattern.
        points = _imapItem.CreateCursorPattern(_peakRadius - 1)
        For Each pt In points
            If pt.X >= maxX Then maxX = pt.X
            If pt.Y >= maxY Then maxY = pt.Y
            rect = New Rectangle((pt.X - 1) * BITMAP_SCALE * 2, (pt.Y - 1) * BITMAP_SCALE * 2, BITMAP_SCALE * 2, BITMAP_SCALE * 2)
            rects.Add(rect)
        Next
        bmp2 = New Bitmap(maxX * BITMAP_SCALE * 2 + 2, maxY * BITMAP_SCALE * 2 + 2)
        g = Graphics.FromImage(bmp2)
        ' The outline contrasts with the low end of each scheme: black on the grayscale map, where
        ' low values are white, and white on the colour map, where they are black.
        If _grayScaleCheckBox.Checked Then
            g.DrawRectangles(Pens.Black, rects.ToArray)
        Else
            g.DrawRectangles(Pens.White, rects.ToArray)
        End If
        g.Dispose()
        Return bmp2
    End Function

#Region " Event Handlers "

    ''' <summary>
    ''' Stores the scale, echoes it to the text box and redraws. The echo raises TextChanged, which
    ''' sets the track bar to the same value, so no second ValueChanged follows. The colour-scale
    ''' axis maximum is not recalculated here.
    ''' </summary>
    Private Sub _colorScaleTrackBar_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _colorScaleTrackBar.ValueChanged
        Try
            If _initiating Then Exit Sub
            _imapItem.ColorScale = _colorScaleTrackBar.Value
            _colorScaleTextBox.Text = _imapItem.ColorScale.ToString("0")
            CreateIMapPicture()
            _imapItem.IMAinGUI.UpdateMiniature()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only whole numbers within the track bar range are passed on, and the redraw happens through
    ''' the track bar's ValueChanged. Input out of range turns the text red and changes nothing.
    ''' </summary>
    Private Sub _colorScaleTextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _colorScaleTextBox.TextChanged
        Dim value As Integer
        Try
            If _initiating Then Exit Sub
            If CheckIntegerInput(_colorScaleTextBox, value) Then
                If value <= _colorScaleTrackBar.Maximum AndAlso value >= _colorScaleTrackBar.Minimum Then
                    _colorScaleTrackBar.Value = value
                Else
                    _colorScaleTextBox.ForeColor = Color.Red
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ignores events raised for any run other than this form's map.
    ''' </summary>
    Private Sub OnCurveVisibilityChanged(ByVal run As Run)
        Try
            If Not run Is _imapItem Then Exit Sub
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps all curves of one peak group alike. The first changed curve's style is copied to every
    ''' curve whose group id matches its Tag, and its colour is also given to the peak group so the
    ''' map marker and list colour match. The list is rebuilt even when no curves were passed.
    ''' </summary>
    Private Sub OnCurvePropertyChanged(ByVal run As Run, ByVal curves As ArrayList)
        Dim currentCurve As Curve
        Dim curveList As List(Of Curve)
        Dim peakGroup As PeakGroup = Nothing
        Try
            If Not run Is _imapItem Then Exit Sub
            If curves.Count > 0 Then
                'Use the first curves, they all belong to the same peakgroup.
                currentCurve = CType(curves(0), Curve)
                'Get all curves from the same peakgroup
                curveList = _imapItem.GetPeakCurves(currentCurve.Tag)
                'Find the peak group this curve belongs to
                For Each pg As PeakGroup In _imapItem.PeakGroups
                    ' Peak groups are matched by comparing the Id text with the curve's Tag
                    ' string.
                    If pg.Id.ToString.Equals(currentCurve.Tag) Then
                        peakGroup = pg
                        Exit For
                    End If
                Next
                If Not peakGroup Is Nothing Then
                    peakGroup.Color = currentCurve.ZedGraphColor
                End If
                For Each c As Curve In curveList
                    c.ZedGraphColor = currentCurve.ZedGraphColor
                    c.ZedGraphLineType = currentCurve.ZedGraphLineType
                    c.ZedGraphLineWidth = currentCurve.ZedGraphLineWidth
                    c.ZedGraphSymbol = currentCurve.ZedGraphSymbol
                    c.ZedGraphSymbolSize = currentCurve.ZedGraphSymbolSize
                    c.ZedGraphSymbolSize = currentCurve.ZedGraphSymbolSize
                    c.ZedGraphSymbolVisible = currentCurve.ZedGraphSymbolVisible
                Next
            End If
            PopulateListView()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both the gradient bar and the map are rebuilt, because each picks its colouring from the
    ''' GrayScale setting.
    ''' </summary>
    Private Sub _blackWhiteCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _grayScaleCheckBox.CheckedChanged
        Try
            If _initiating Then Exit Sub
            _imapItem.GrayScale = _grayScaleCheckBox.Checked
            CreateColorScaleBitmap()
            CreateIMapPicture()
            _imapItem.IMAinGUI.UpdateMiniature()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The setting decides between filled cells and outlines when markers are redrawn in
    ''' CreateIMapPicture.
    ''' </summary>
    Private Sub _solidSelectionCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _solidSelectionCheckBox.CheckedChanged
        Try
            If _initiating Then Exit Sub
            _imapItem.SolidSelection = _solidSelectionCheckBox.Checked
            CreateColorScaleBitmap()
            CreateIMapPicture()
            _imapItem.IMAinGUI.UpdateMiniature()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps only ZedGraph's first default item, relabelled as copy to clipboard, and replaces the
    ''' rest with this form's commands. Paste and clear are disabled once the map is finalized.
    ''' </summary>
    Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraph.ZedGraphControl, ByVal menu As ContextMenuStrip, ByVal mousePt As System.Drawing.Point, ByVal objState As ZedGraph.ZedGraphControl.ContextMenuObjectState) Handles _chart.ContextMenuBuilder
        Dim item As ToolStripItem
        Try
            item = menu.Items(0)
            menu.Items.Clear()
            item.Text = "&Copy to clipboard"
            menu.Items.Add(item)
            ' Fresh items are built on every menu opening. Assigning them to the WithEvents fields
            ' moves the Handles wiring to these new instances.
            _exportMenuItem = New ToolStripMenuItem("&Export image...")
            menu.Items.Add(_exportMenuItem)
            ' The file is checked each time the menu opens, so the item appears or disappears as
            ' the viewer is installed or removed.
            If _im3DViewerPath.Length > 0 AndAlso IO.File.Exists(_im3DViewerPath) Then
                _export3DMenuItem = New ToolStripMenuItem("&Open 3D viewer...")
                menu.Items.Add(_export3DMenuItem)
            End If
            menu.Items.Add("-")
            _copyPeaksMenuItem = New ToolStripMenuItem("C&opy peak groups")
            menu.Items.Add(_copyPeaksMenuItem)
            _pastePeaksMenuItem = New ToolStripMenuItem("&Paste peak groups")
            menu.Items.Add(_pastePeaksMenuItem)
            _pastePeaksMenuItem.Enabled = Not _imapItem.Finalized
            menu.Items.Add("-")
            _clearPeaksMenuItem = New ToolStripMenuItem("C&lear peak groups")
            menu.Items.Add(_clearPeaksMenuItem)
            _clearPeaksMenuItem.Enabled = Not _imapItem.Finalized
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' No custom cursor is needed in automatic mode. The bitmap is released after the cursor has
    ''' been made from it.
    ''' </summary>
    Private Sub _chart_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.MouseEnter
        Try
            If _peakAutoRadioButton.Checked Then Exit Sub
            Dim bmp As Bitmap = DrawCursorBitmap()
            _cur = DrawPictureCursor(bmp, Color.Transparent)
            bmp.Dispose()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returning True marks the move as handled, so ZedGraph skips its default processing and the
    ''' radius cursor set here stays in place. In automatic mode False keeps ZedGraph's default
    ''' behaviour.
    ''' </summary>
    Private Function _chart_MouseMoveEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseMoveEvent
        Dim location As Point
        Dim j, i As Integer
        location = e.Location
        location.X = Math.Floor(location.X - _chart.MasterPane.PaneList(1).Chart.Rect.X)
        location.Y = Math.Floor(location.Y - _chart.MasterPane.PaneList(1).Chart.Rect.Y)
        j = Math.Floor(location.X / 10)
        i = Math.Floor(location.Y / 10)
        'Show screen cursor bitmap
        If _peakAutoRadioButton.Checked Then
            Return False
        Else
            _chart.Cursor = Me._cur
            Return True
        End If
    End Function

    ''' <summary>
    ''' Restores the normal cursor on leaving the chart, whatever the current mode.
    ''' </summary>
    Private Sub _chart_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.MouseLeave
        Try
            _chart.Cursor = Cursors.Default
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A left click inside the map's chart area becomes a map cell and is applied according to the
    ''' selected mode. Each change pushes an undo point first and withdraws it if the tool reports
    ''' failure, so failed attempts leave nothing on the undo stack. Clicks are ignored once the map
    ''' is finalized.
    ''' </summary>
    Private Sub _chart_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _chart.MouseClick
        Dim location As Point
        Dim selPane As GraphPane
        Dim concIndex, kaIndex As Integer
        Dim pane As GraphPane
        Dim addedPeakInfo As Boolean
        Try
            If _imapItem.Finalized Then Exit Sub
            If e.Button = Windows.Forms.MouseButtons.Left Then
                ' Clicks on the colour-scale pane or outside any pane are ignored.
                pane = _chart.MasterPane.FindPane(New PointF(e.X, e.Y))
                selPane = _chart.MasterPane.PaneList(1)
                location = e.Location
                'Handle only the chart area in the second pane
                If pane Is selPane Then
                    ' Offsets are measured from the top-left of the map's chart rectangle. Points
                    ' beyond its width or height are rejected before indexing.
                    location.X = Math.Floor(location.X - selPane.Chart.Rect.X)
                    location.Y = Math.Floor(location.Y - selPane.Chart.Rect.Y)
                    'Handle x
                    If location.X < 0 OrElse location.X > selPane.Chart.Rect.Width Then
                        Exit Sub
                    End If
                    'Handle y
                    If location.Y < 0 OrElse location.Y > selPane.Chart.Rect.Height Then
                        Exit Sub
                    End If
                    ' Column index from X; row index from Y, counted from
                    ' the top. For example, x 37 gives column 3, and y 25 gives row 2.
                    concIndex = Math.Floor(location.X / 10)
                    kaIndex = Math.Floor(location.Y / 10)
                    'Add peak using modus
                    If _peakManualRadioButton.Checked Then
                        _imapItem.IMAinGUI.AddUndo(_UNDO_ADD_MANUAL_PEAK)
                        ' The screen row is turned back into a ka index because the bitmap is
                        ' flipped. With 40 ka values, row 2 is ka index 37.
                        If Not _imapItem.CreatePeakGroupManual(_imapItem.kaValues.Length - 1 - kaIndex, concIndex, _peakRadius - 1) Then
                            _imapItem.IMAinGUI.RemoveLastAddUndoPoint()
                            MsgBox("The peak is already added.", MsgBoxStyle.Information, "TraceDrawer")
                            Exit Sub
                        End If
                        addedPeakInfo = True
                        ' After a manual peak is created, the mode switches to enlarge, so further
                        ' clicks extend the new group, which is selected below.
                        _addToPeakRadioButton.Checked = True
                    ElseIf _peakAutoRadioButton.Checked Then
                        _imapItem.IMAinGUI.AddUndo(_UNDO_ADD_AUTO_PEAK)
                        If Not _imapItem.CreatePeakGroup(_imapItem.kaValues.Length - 1 - kaIndex, concIndex, _toleranceNumericUpDown.Value) Then
                            _imapItem.IMAinGUI.RemoveLastAddUndoPoint()
                            MsgBox("The peak is already added.", MsgBoxStyle.Information, "TraceDrawer")
                            Exit Sub
                        End If
                        addedPeakInfo = True
                    ElseIf _addToPeakRadioButton.Checked Then
                        ' Enlarge and reduce act on exactly one selected group, identified by the
                        ' Id text in the second list column.
                        If _groupListViewEx.SelectedItems.Count <> 1 Then
                            MsgBox("A peak must be selected.", MsgBoxStyle.Information, "TraceDrawer")
                            Exit Sub
                        End If
                        _imapItem.IMAinGUI.AddUndo(_UNDO_ENLARGE_PEAK)
                        If Not _imapItem.AddToPeakGroupManual(_imapItem.kaValues.Length - 1 - kaIndex, concIndex, _peakRadius - 1, CInt(_groupListViewEx.SelectedItems(0).SubItems(1).Text)) Then
                            _imapItem.IMAinGUI.RemoveLastAddUndoPoint()
                            MsgBox("The new area is not connected to the selected peak.", MsgBoxStyle.Information, "TraceDrawer")
                            Exit Sub
                        End If
                    ElseIf _removeFromRadioButton.Checked Then
                        If _groupListViewEx.SelectedItems.Count <> 1 Then
                            MsgBox("A peak must be selected.", MsgBoxStyle.Information, "TraceDrawer")
                            Exit Sub
                        End If
                        _imapItem.IMAinGUI.AddUndo(_UNDO_REDUCE_PEAK)
                        If Not _imapItem.RemoveFromPeakGroupManual(_imapItem.kaValues.Length - 1 - kaIndex, concIndex, _peakRadius - 1, CInt(_groupListViewEx.SelectedItems(0).SubItems(1).Text)) Then
                            _imapItem.IMAinGUI.RemoveLastAddUndoPoint()
                            MsgBox("Removal failed because the selected peak is plitted into several areas.", MsgBoxStyle.Information, "TraceDrawer")
                            Exit Sub
                        End If
                    Else
                        MsgBox("Unknown peak command", MsgBoxStyle.Exclamation, "TraceDrawer")
                        Exit Sub
                    End If
                    UpdateGroupGUI()
                    ' New groups are selected as the last list row so that further enlarge or
                    ' reduce clicks apply to them.
                    If addedPeakInfo Then
                        _groupListViewEx.SelectedIndices.Clear()
                        _groupListViewEx.SelectedIndices.Add(_groupListViewEx.Items.Count - 1)
                    End If
                    _imapItem.IMAinGUI.PopulateOverviewGUI()
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the list depends on this setting, so the map is not redrawn.
    ''' </summary>
    Private Sub _logValuesCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _logValuesCheckBox.CheckedChanged
        Try
            If _initiating Then Exit Sub
            _imapItem.LogValues = _logValuesCheckBox.Checked
            PopulateListView()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Curve selection follows the list: every curve is deselected, then the curves of each
    ''' selected group, matched by the Id text, are selected. The overview is refreshed in both
    ''' cases, including when nothing is selected.
    ''' </summary>
    Private Sub _groupListViewEx_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _groupListViewEx.SelectedIndexChanged
        Dim curve As Curve
        Dim tag As String
        Dim selectedCurves As New List(Of Curve)
        Try
            For Each curve In _imapItem.Curves(False)
                curve.ZedGraphSelected = False
            Next
            If _groupListViewEx.SelectedItems.Count = 0 Then
                _imapItem.IMAinGUI.RefreshSelectionState()
                Exit Sub
            End If
            For Each item As ListViewItem In _groupListViewEx.SelectedItems
                tag = item.SubItems(1).Text
                selectedCurves = _imapItem.GetPeakCurves(tag)
                For Each curve In selectedCurves
                    curve.ZedGraphSelected = True
                Next
            Next
            _imapItem.IMAinGUI.RefreshSelectionState()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes all groups, then refreshes the map, the list and the overview. No undo point is
    ''' pushed here.
    ''' </summary>
    Private Sub _clearGroupsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _clearGroupsButton.Click
        Try
            _imapItem.ClearPeakGroups()
            UpdateGroupGUI()
            _imapItem.IMAinGUI.PopulateOverviewGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the tool's group list on the clipboard under the custom format name that paste looks
    ''' for. An empty list is refused.
    ''' </summary>
    Private Sub _copyPeakGroupsButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _copyPeakGroupsButton.Click
        Dim dataObj As IDataObject
        Try
            If _imapItem.PeakGroups.Count = 0 Then
                MsgBox("There are no peak groups to copy.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If
            dataObj = New DataObject("PeakGroups", _imapItem.PeakGroups)
            Clipboard.SetDataObject(dataObj)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Paste replaces, not merges. The user is asked before existing groups are overwritten, and
    ''' the display refreshes only when the tool accepts the pasted definition.
    ''' </summary>
    Private Sub _pastePeakGroupsButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _pastePeakGroupsButton.Click
        Dim dataObj As IDataObject
        Try
            dataObj = Clipboard.GetDataObject
            If dataObj.GetDataPresent("PeakGroups") Then
                If _imapItem.PeakGroups.Count > 0 AndAlso MsgBox("The defined peak groups will be overwritten, do you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TraceDrawer") = MsgBoxResult.No Then
                    Exit Sub
                End If
                If _imapItem.SetPeakGroupDefinition(CType(dataObj.GetData("PeakGroups"), List(Of PeakGroup))) Then
                    UpdateGroupGUI()
                    _imapItem.IMAinGUI.PopulateOverviewGUI()
                End If
            Else
                MsgBox("The clipboard does not contain peak group data.", MsgBoxStyle.Information, "TraceDrawer")
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The tool is marked first and the controls are then disabled. Later chart clicks and
    ''' context-menu commands check the tool's Finalized flag.
    ''' </summary>
    Private Sub _finalizeButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _finalizeButton.Click
        Try
            _imapItem.SetAsFinalized()
            FinalizeGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does not redraw directly. Writing the text runs TextChanged, which moves the track bar,
    ''' whose ValueChanged redraws. A computed value below the minimum is raised to 2; one above 200
    ''' only turns the text red.
    ''' </summary>
    Private Sub _autoScaleButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _autoScaleButton.Click
        Dim value As Integer
        Try
            value = _imapItem.GetAutoColorScale()
            If value < _colorScaleTrackBar.Minimum Then
                MsgBox("The scale cannot be set lower than " & _colorScaleTrackBar.Minimum.ToString("0") & "%, calculated scale was " & value.ToString("0") & "%.", MsgBoxStyle.Information, "TraceDrawer")
                value = 2
            End If
            _colorScaleTextBox.Text = value.ToString()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both the automatic and manual buttons. Any switch out of automatic unchecks that
    ''' button, so this covers every mode change.
    ''' </summary>
    Private Sub _peakAutoRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _peakManualRadioButton.CheckedChanged, _peakAutoRadioButton.CheckedChanged
        Try
            UpdatePeakGUI(_peakAutoRadioButton.Checked)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only stores the radius. The cursor bitmap picks it up on the next MouseEnter.
    ''' </summary>
    Private Sub _radiusNumericUpDown_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _radiusNumericUpDown.ValueChanged
        _peakRadius = CInt(_radiusNumericUpDown.Value)
    End Sub

    ''' <summary>
    ''' Stores the setting, applies it to the curves and refreshes the overview so the other views
    ''' show the same curves.
    ''' </summary>
    Private Sub _hideLowConcCurvesCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _hideLowConcCurvesCheckBox.CheckedChanged
        Try
            If _initiating Then Exit Sub
            _imapItem.HideLowConcentrationeCurves = _hideLowConcCurvesCheckBox.Checked
            HideLowConcCurves(_imapItem.HideLowConcentrationeCurves)
            _imapItem.IMAinGUI.PopulateOverviewGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selected rows are handled in list order, and each id is lowered by the number of groups
    ''' already removed. For example, selected ids 2 and 5 lead to RemovePeakGroup(2) and then
    ''' RemovePeakGroup(4). This relies on groups after a removed one being renumbered down by one.
    ''' </summary>
    Private Sub _deletePeakGroupMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _deletePeakGroupMenuItem.Click
        Dim id As Integer
        Dim counter As Integer = 0
        Try
            'find id
            For Each item As ListViewItem In _groupListViewEx.SelectedItems
                id = Integer.Parse(item.SubItems(1).Text)
                _imapItem.RemovePeakGroup(id - counter)
                counter += 1
            Next
            UpdateGroupGUI()
            _imapItem.IMAinGUI.PopulateOverviewGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The export dialog is given the chart control and is owned by the form that hosts the tab
    ''' page.
    ''' </summary>
    Private Sub _exportMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _exportMenuItem.Click
        Try
            Dim form As New ExportChartForm()
            form.ShowDialog(_imapTabPage.FindForm, _chart)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the ka and kd values and the map data as XML to a fixed file in the temp folder,
    ''' replacing any earlier export. The viewer is then started with the quoted file path and the
    ''' current colour scale as arguments.
    ''' </summary>
    Private Sub _export3DMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _export3DMenuItem.Click
        Dim impData As InteractionMapExport.InteractionMapExportData
        Dim p As New Process
        Dim path As String
        Try
            impData = New InteractionMapExport.InteractionMapExportData(17732521)
            impData.ka = _imapItem.kaValues
            impData.kd = _imapItem.kdValues
            impData.ImapData = _imapItem.MapData
            path = IO.Path.Combine(IO.Path.GetTempPath, "IMAP.imp")
            impData.GetXML.Save(path)
            p.StartInfo.FileName = _im3DViewerPath
            p.StartInfo.Arguments = """" & path & """ " & _imapItem.ColorScale.ToString
            p.Start()
        Catch ex As Exception
            OnException(ex)
        Finally
            p.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The menu commands reuse the button handlers, so both routes behave the same. The menu items
    ''' are disabled on finalized maps.
    ''' </summary>
    Private Sub _clearPeaksMenuItem_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles _clearPeaksMenuItem.Click
        Try
            _clearGroupsButton_Click(Me, New EventArgs())
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _copyPeaksMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _copyPeaksMenuItem.Click
        Try
            _copyPeakGroupsButton_Click(Me, New EventArgs())
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _pastePeaksMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _pastePeaksMenuItem.Click
        Try
            _pastePeakGroupsButton_Click(Me, New EventArgs())
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

End Class
