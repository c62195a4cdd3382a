''' <summary>
''' Renders a private copy of a ZedGraph chart to bitmaps at a user-chosen pixel size and
''' resolution, for preview, saving and the clipboard. ShowDialog drives the whole life cycle: it
''' clones the chart, loads the last session's settings, fills the controls, renders a first
''' preview, shows the form modally, and then disposes the preview and writes the settings back. The
''' size is held twice, as pixels and as physical width and height in the current unit, and
''' UpdateControls recomputes one from the other. The _initializing flag stops the TextChanged
''' handlers from reacting while code, rather than the user, writes into the text boxes. GetImage
''' renders from the cloned MasterPane, and ScaleAndShowPreview shrinks the result or sets up the
''' scroll bars. The scroll handlers then draw the offset region straight onto the picture box.
''' </summary>
Public Class ExportChartForm
    ''' <summary>
    ''' The member names are what gets stored in session state and listed in the unit combo box, so
    ''' renaming one makes Enum.Parse throw on a stored value.
    ''' </summary>
    Private Enum SizeUnit
        inch
        mm
    End Enum

    Private Const _DECIMAL_FORMAT As String = "0.00"
    ''' <summary>
    ''' Keys into Global._sessionState. ShowDialog reads them before the form opens and writes them
    ''' after it closes.
    ''' </summary>
    Private Const _STATE_SIZE_UNIT As String = "ExportChart_unit"
    Private Const _STATE_PIXEL_WIDTH As String = "ExportChart_width"
    Private Const _STATE_PIXEL_HEIGHT As String = "ExportChart_height"
	Private Const _STATE_DPI As String = "ExportChart_dpi"
	Private Const _STATE_KEEP_PROPORTIONS As String = "ExportChart_keep_props"
    Private Const _STATE_ANTI_ALIASING As String = "ExportChart_anti_aliasing"
    Private Const _STATE_SCALE_TO_FIT As String = "ExportChart_scale_to_fit"
	Private Const _STATE_SHOW_TITLE As String = "Show_Title"

	''' <summary>
	''' Offscreen control built by CloneAndSetupChart. Every render, and the title switch in
	''' VerifyInput, act on this copy, not on the caller's chart.
	''' </summary>
	Private _chart As ZedGraph.ZedGraphControl
	Private _sizeUnit As SizeUnit
	''' <summary>
	''' Physical size in the current unit, kept consistent with the pixel size as pixels = size /
	''' getUnitMultiplicator() * _dpi.
	''' </summary>
	Private _width As Double
	Private _height As Double
	Private _pixelWidth As Integer
	Private _pixelHeight As Integer
	Private _dpi As Integer
	''' <summary>
	''' Mirrors _keepProportionsCheckBox and is read by the four size TextChanged handlers.
	''' </summary>
	Private _keepProportions As Boolean
	''' <summary>
	''' Current preview bitmap. It is disposed before each new render and after the dialog closes.
	''' </summary>
	Private _image As Image
	Private _panStartPos As New Point
	''' <summary>
	''' Cleared by MouseUp and MouseLeave on the preview box.
	''' </summary>
	Private _panStart As Boolean
    
    ''' <summary>
    ''' While True, the TextChanged and SelectedIndexChanged handlers and ResizeEnd return at once.
    ''' </summary>
    Private _initializing As Boolean


	Public Sub New()
		MyBase.New()

		' Set around InitializeComponent so the designer's default texts ("300", "72") do not run
		' the size handlers.
		_initializing = True
		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
		_initializing = False

		' MouseMove and MouseDown are wired here at run time. MouseUp and MouseLeave, which end a
		' pan, use Handles clauses.
		AddHandler _previewPictureBox.MouseMove, AddressOf _previewPictureBox_MouseMove
		AddHandler _previewPictureBox.MouseDown, AddressOf _previewPictureBox_MouseDown
	End Sub


	''' <summary>
	''' The chart must be cloned first, because the default pixel size and dpi come from the clone's
	''' size and screen resolution.
	''' </summary>
	Public Function ShowDialog(ByVal owner As Form, ByVal chart As ZedGraph.ZedGraphControl) As System.Windows.Forms.DialogResult
        _initializing = True
        CloneAndSetupChart(chart)
        ' The unit is stored as its enum name, with mm as the default.
        _sizeUnit = CType([Enum].Parse(GetType(SizeUnit), Global._sessionState.GetState(_STATE_SIZE_UNIT, "mm")), SizeUnit)
		_pixelWidth = Global._sessionState.GetState(_STATE_PIXEL_WIDTH, _chart.Width)
		_pixelHeight = Global._sessionState.GetState(_STATE_PIXEL_HEIGHT, _chart.Height)
		Using dpiGraphics As Graphics = _chart.CreateGraphics()
			_dpi = Global._sessionState.GetState(_STATE_DPI, CInt(dpiGraphics.DpiX))
		End Using
		' The keep-proportions CheckedChanged handler ignores _initializing, so setting Checked
		' here still updates _keepProportions and locks the pixel boxes.
		_keepProportionsCheckBox.Checked = Global._sessionState.GetState(_STATE_KEEP_PROPORTIONS, False)
		_antiAliasingCheckBox.Checked = Global._sessionState.GetState(_STATE_ANTI_ALIASING, False)
		_scaleCheckBox.Checked = Global._sessionState.GetState(_STATE_SCALE_TO_FIT, False)
		_showTitleCheckBox.Checked = Global._sessionState.GetState(_STATE_SHOW_TITLE, True)

		PopulateControls()

		' Preview graph first time
		_preViewButton_Click(Me, New EventArgs)
		_initializing = False
		' Returns only after the form closes. The fields saved below are the last values the
		' handlers accepted from the text boxes.
		ShowDialog = MyBase.ShowDialog(owner)

		If _image IsNot Nothing Then
			_image.Dispose()
		End If
		If _chart IsNot Nothing Then
			_chart.Dispose()
		End If
		Global._sessionState.AddState(_STATE_SIZE_UNIT, _sizeUnit.ToString())
		Global._sessionState.AddState(_STATE_PIXEL_WIDTH, _pixelWidth)
		Global._sessionState.AddState(_STATE_PIXEL_HEIGHT, _pixelHeight)
		Global._sessionState.AddState(_STATE_DPI, _dpi)
		Global._sessionState.AddState(_STATE_KEEP_PROPORTIONS, _keepProportionsCheckBox.Checked)
		Global._sessionState.AddState(_STATE_ANTI_ALIASING, _antiAliasingCheckBox.Checked)
		Global._sessionState.AddState(_STATE_SCALE_TO_FIT, _scaleCheckBox.Checked)
		Global._sessionState.AddState(_STATE_SHOW_TITLE, _showTitleCheckBox.Checked)
	End Function

	''' <summary>
	''' The source control's width and height are copied so the panes get the same rectangles and
	''' label layout. Every curve in the source panes must be a LineItem, because the For Each casts
	''' each element to that type.
	''' </summary>
	Private Sub CloneAndSetupChart(ByVal chart As ZedGraph.ZedGraphControl)
		Dim Pane As ZedGraph.GraphPane
		Dim Curve As ZedGraph.LineItem
		Dim Scalef As Single

		' Sizes are fixed to graph format ratio to preserve label layout
		_chart = New ZedGraph.ZedGraphControl
		_chart.Width = chart.Width
		_chart.Height = chart.Height

		'..Setup font scaling
		_chart.MasterPane = New ZedGraph.MasterPane(chart.MasterPane)
		_chart.MasterPane.IsFontsScaled = True
		_chart.MasterPane.IsPenWidthScaled = True

		' Source curves are looked up by the same index i, so this relies on the copied MasterPane
		' having the same pane count and order as the source.
		For i As Integer = 0 To _chart.MasterPane.PaneList.Count - 1
			Pane = _chart.MasterPane.PaneList(i)
			Pane.CurveList.Clear()

			'CurveList is cloned before calling export method to prevent conflicts with live chart
			'Because log and link elements share items we have to preserve original graph item
			' Useful objects are cloned
			For Each Nextcurve As ZedGraph.LineItem In chart.MasterPane.PaneList(i).CurveList
				' Line visibility, width and style are set explicitly on each clone from the
				' source curve.
				Curve = Nextcurve.Clone
				Curve.Line.IsVisible = Nextcurve.Line.IsVisible
				Curve.Line.Width = Nextcurve.Line.Width
				Curve.Line.Style = Nextcurve.Line.Style
				Pane.CurveList.Add(Curve)
			Next

			'Make no visible to prevent line at top for single parameter streams
			Pane.Border.IsVisible = False

			'..Setup font scaling
			Pane.IsFontsScaled = True
			Pane.IsPenWidthScaled = True
			' Reference size is the pane width, capped at 1.5 times the height for wide panes.
			' Example: a 600x300 rect has ratio 2 > 1.5, so Scalef = 450; with BaseDimension 8
			' that gives 450 / 576 = 0.78125.
			Scalef = Pane.Rect.Width
			If (Pane.Rect.Width / Pane.Rect.Height) > 1.5 Then
				Scalef = Pane.Rect.Height * 1.5F
			End If
			Scalef = CSng(Scalef / (Pane.BaseDimension * 72))
			' Only the first pane of a multi-pane chart gets the extra division. The example value
			' becomes 0.78125 / 0.65 ≈ 1.20, and the tic pen width and chart border width are
			' divided by it.
			If _chart.MasterPane.PaneList.Count > 1 AndAlso i = 0 Then
				' For main graph in multipane output adjust minor tick sizes and line width for export scale
				Scalef = CSng(Scalef / 0.65F)

				With Pane.YAxis.MajorTic
					' increase tic length with screen zoom with bias
					.Size *= 4
					.PenWidth = CSng(.PenWidth / Scalef)
				End With

				' Adjust graph frame if printing relations
				Pane.Chart.Border.Width = CSng(Pane.Chart.Border.Width / Scalef)
			End If
			' Font sizes are divided by Scalef, so a factor below 1 enlarges text and a factor
			' above 1 shrinks it.
			UpdateChartFonts(Pane, Scalef)
		Next

		'-------------------------------------------
		' Adjust single pane margins so that overall
		' control size and margin remains similar
		'-------------------------------------------
		If _chart.MasterPane.PaneList.Count > 1 Then
			' Only the first pane's margins are multiplied, and only when there is more than one
			' pane.
			Pane = _chart.MasterPane.PaneList(0)
			Pane.Margin.Top *= 8
			Pane.Margin.Bottom *= 11
			Pane.Margin.Left *= 10
			Pane.Margin.Right *= 11
		End If
		'-------------------------------------------
	End Sub

	''' <summary>
	''' Divides the title, axis title, axis scale, legend and every TextObj font size by Factor.
	''' Other graph objects in GraphObjList keep their size.
	''' </summary>
	Private Sub UpdateChartFonts(ByVal Pane As ZedGraph.GraphPane, ByVal Factor As Single)
		Dim t As ZedGraph.TextObj
		Dim item As Object

		With Pane
			.Title.FontSpec.Size /= Factor
			.XAxis.Title.FontSpec.Size /= Factor
			.XAxis.Scale.FontSpec.Size /= Factor
			.YAxis.Title.FontSpec.Size /= Factor
			.YAxis.Scale.FontSpec.Size /= Factor
			.Legend.FontSpec.Size /= Factor
			For Each item In Pane.GraphObjList
				If TypeOf item Is ZedGraph.TextObj Then
					t = CType(item, ZedGraph.TextObj)
					t.FontSpec.Size /= Factor
				End If
			Next
		End With
    End Sub

    ''' <summary>
    ''' Runs while _initializing is True, so selecting the unit and writing the text boxes trigger
    ''' no handlers. Example: 600 px at 96 dpi in mm gives 600 / 96 * 25.4 = 158.75.
    ''' </summary>
    Private Sub PopulateControls()
        _unitComboBox.Items.AddRange([Enum].GetNames(GetType(SizeUnit)))

		Dim i As Integer
		Dim s As String
		For i = 0 To _unitComboBox.Items.Count - 1
			s = _unitComboBox.Items(i)
			If s = _sizeUnit.ToString Then
				_unitComboBox.SelectedIndex = i
			End If
		Next

		_pixelWidthTextBox.Text = _pixelWidth.ToString()
		_pixelHeightTextBox.Text = _pixelHeight.ToString()
		_dpiTextBox.Text = _dpi.ToString()

		_width = _pixelWidth / _dpi * getUnitMultiplicator()
		_widthTextBox.Text = _width.ToString(_DECIMAL_FORMAT)

		_height = _pixelHeight / _dpi * getUnitMultiplicator()
		_heightTextBox.Text = _height.ToString(_DECIMAL_FORMAT)
	End Sub

    ''' <summary>
    ''' True means the pixels are authoritative and the physical size is recomputed; False means the
    ''' reverse. The flag ends up False even when the caller had set it True.
    ''' </summary>
    Private Sub UpdateControls(ByVal pixelSizeChanged As Boolean)
        _initializing = True

		' User has changed pixels, update width and length
		If pixelSizeChanged Then
			' If we store as double there may be rounding problems
			_width = _pixelWidth / _dpi * getUnitMultiplicator()
			_widthTextBox.Text = _width.ToString(_DECIMAL_FORMAT)

			_height = _pixelHeight / _dpi * getUnitMultiplicator()
			_heightTextBox.Text = _height.ToString(_DECIMAL_FORMAT)
		Else
			' User has changed size, update number of pixels
			_pixelWidth = CInt(_width / getUnitMultiplicator() * _dpi)
			_pixelWidthTextBox.Text = _pixelWidth.ToString()

			_pixelHeight = CInt(_height / getUnitMultiplicator() * _dpi)
			_pixelHeightTextBox.Text = _pixelHeight.ToString()
		End If

		_initializing = False
	End Sub

	''' <summary>
	''' Millimetres per inch when the unit is mm; 1 for inches.
	''' </summary>
	Private Function getUnitMultiplicator() As Double
		If _sizeUnit = SizeUnit.inch Then
			Return 1.0#
		Else
			Return 25.4#
		End If
	End Function

	''' <summary>
	''' Collects garbage before asking ZedGraph for a possibly very large bitmap at the current
	''' pixel size, dpi and antialiasing. Callers treat an ArgumentException from this call as
	''' "image too large".
	''' </summary>
	Private Function GetImage() As System.Drawing.Image
        ' Clean up memory
        System.GC.Collect()
		Return _chart.MasterPane.GetImage(_pixelWidth, _pixelHeight, _dpi, _antiAliasingCheckBox.Checked)
	End Function

	''' <summary>
	''' Besides checking the three integer boxes, it applies the show-title choice to the cloned
	''' chart's GraphPane, so it must run before each render or copy. The parsed value in i is
	''' discarded; the fields were already set by the TextChanged handlers.
	''' </summary>
	Private Function VerifyInput() As Boolean
		Dim i As Integer

		'Update title to be shown
		_chart.GraphPane.Title.IsVisible = _showTitleCheckBox.Checked
		If Not Global.CheckIntegerInput(_pixelWidthTextBox, i) Then
			_pixelWidthTextBox.SelectAll()
			_pixelWidthTextBox.Focus()
			MsgBox("The value must be an integer.", MsgBoxStyle.Information, "TraceDrawer")
			Return False
		End If

		If Not Global.CheckIntegerInput(_pixelHeightTextBox, i) Then
			_pixelHeightTextBox.SelectAll()
			_pixelHeightTextBox.Focus()
			MsgBox("The value must be an integer.", MsgBoxStyle.Information, "TraceDrawer")
			Return False
		End If

		If Not Global.CheckIntegerInput(_dpiTextBox, i) Then
			_dpiTextBox.SelectAll()
			_dpiTextBox.Focus()
			MsgBox("The value must be an integer.", MsgBoxStyle.Information, "TraceDrawer")
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' In fit mode the factor is min(1, box width / image width, box height / image height), so the
	''' image is never enlarged. Example: a 1200x800 image in a 440x360 box gives min(0.367, 0.45) =
	''' 0.367, i.e. 440x293.
	''' </summary>
	Private Sub ScaleAndShowPreview()
		Dim Factor As Double
		If _image Is Nothing Then
			Return
		End If

		_VScrollBar.Minimum = 0
		_HScrollBar.Minimum = 0

		If _scaleCheckBox.Checked Then ' Scale image
			_VScrollBar.Enabled = False
			_HScrollBar.Enabled = False
			_VScrollBar.Value = 0
			_HScrollBar.Value = 0
			Factor = 1
			If Factor > (_previewPictureBox.Width / _image.Width) Then
				Factor = _previewPictureBox.Width / _image.Width
			End If
			If Factor > (_previewPictureBox.Height / _image.Height) Then
				Factor = _previewPictureBox.Height / _image.Height
			End If
			If Factor <> 1 Then
				Dim newImage As New Bitmap(CInt(_image.Width * Factor), CInt(_image.Height * Factor))
				Dim g As Graphics = Graphics.FromImage(newImage)
				g.DrawImage(_image, 0, 0, newImage.Width + 1, newImage.Height + 1)
				_image.Dispose()
				' The scaled bitmap replaces _image, so a later ResizeEnd rescales this reduced
				' image, not the full render.
				_image = newImage
				g.Dispose()
			End If
		Else
			_VScrollBar.Enabled = True
			_HScrollBar.Enabled = True
			_VScrollBar.Value = 0
			_HScrollBar.Value = 0
			' The scroll range is the overhang plus one. Example: a 1200 px wide image in a 440 px
			' box gives a horizontal Maximum of 761. An image smaller than the box clamps the
			' range to zero.
			_VScrollBar.Maximum = _image.Height - _previewPictureBox.Height + 1
			If (_VScrollBar.Maximum < 0) Then
				_VScrollBar.Maximum = 0
				_VScrollBar.Minimum = 0
				_VScrollBar.Value = 0
			End If
			_HScrollBar.Maximum = _image.Width - _previewPictureBox.Width + 1
			If (_HScrollBar.Maximum < 0) Then
				_HScrollBar.Maximum = 0
				_HScrollBar.Minimum = 0
				_HScrollBar.Value = 0
			End If
		End If
		_previewPictureBox.Image = _image
	End Sub

	''' <summary>
	''' Restores the clone's height/width ratio from the current physical width. Example: an 800x400
	''' chart gives ratio 0.5, so a width of 150 mm gives a height of 75.00. Pixels are then
	''' recomputed and the preview rerun.
	''' </summary>
	Private Sub _restoreProportionsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _restoreProportionsButton.Click
		Dim ratio As Double
		Try
			ratio = CDbl(_chart.Height) / CDbl(_chart.Width)
			_initializing = True
			_height = ratio * _width
			_heightTextBox.Text = _height.ToString(_DECIMAL_FORMAT)
			UpdateControls(False)
			_preViewButton_Click(Me, New EventArgs)
		Catch ex As Exception
			Global.OnException(ex)
		Finally
			_initializing = False
		End Try
	End Sub

	Private Sub _unitComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _unitComboBox.SelectedIndexChanged
		Try
			If _initializing Then
				Return
			End If

			' Pixels stay fixed; the physical width and height are re-expressed in the new unit.
			_sizeUnit = CType([Enum].Parse(GetType(SizeUnit), CStr(_unitComboBox.SelectedItem)), SizeUnit)
			UpdateControls(True)
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	Private Sub _pixelWidthTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _pixelWidthTextBox.TextChanged
		Dim ratio As Double

		Try
			If _initializing Then
				Return
			End If

			' The ratio is taken before _pixelWidth is overwritten, so it is the old aspect.
			' Example: 600x300 gives ratio 2, and typing 800 sets the height to 400. It is NaN
			' only when both values are 0.
			ratio = CDbl(_pixelWidth) / _pixelHeight
			If Global.CheckIntegerInput(_pixelWidthTextBox, _pixelWidth) Then
				If _keepProportions Then
					_initializing = True
					If Not Double.IsNaN(ratio) Then
						_pixelHeight = CInt(_pixelWidth / ratio)
					End If
					_pixelHeightTextBox.Text = _pixelHeight.ToString("0")
					_initializing = False
				End If
				UpdateControls(True)
			End If
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	Private Sub _pixelHeightTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _pixelHeightTextBox.TextChanged
		Dim ratio As Double

		Try
			If _initializing Then
				Return
			End If

			' Same old-ratio scheme as the width handler. Example: 600x300 with a new height of
			' 150 gives a width of 300.
			ratio = CDbl(_pixelWidth) / _pixelHeight
			If Global.CheckIntegerInput(_pixelHeightTextBox, _pixelHeight) Then
				If _keepProportions Then
					_initializing = True
					If Not Double.IsNaN(ratio) Then
						_pixelWidth = CInt(_pixelHeight * ratio)
					End If
					_pixelWidthTextBox.Text = _pixelWidth.ToString()
					_initializing = False
				End If
				UpdateControls(True)
			End If
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	Private Sub _dpiTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _dpiTextBox.TextChanged
		Try
			If _initializing Then
				Return
			End If
			' The physical size is kept and the pixels follow. Example: 150 mm goes from 425 px at
			' 72 dpi to 1772 px at 300 dpi.
			If Global.CheckIntegerInput(_dpiTextBox, _dpi) Then
				UpdateControls(False) 'Calculate measures
			End If
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	Private Sub _widthTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _widthTextBox.TextChanged
		Dim ratio As Double

		Try
			If _initializing Then
				Return
			End If

			' Ratio of the physical sizes before the edit. It is NaN only when both are 0, and
			' then the other dimension is left unchanged.
			ratio = _width / _height
			If Global.CheckNumericInput(_widthTextBox, _width) Then
				If _keepProportions Then
					_initializing = True
					If Not Double.IsNaN(ratio) Then
						_height = _width / ratio
					End If
					_heightTextBox.Text = _height.ToString(_DECIMAL_FORMAT)
					_initializing = False
				End If
				UpdateControls(False)
			End If
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	Private Sub _heightTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _heightTextBox.TextChanged
		Dim ratio As Double

		Try
			If _initializing Then
				Return
			End If

			ratio = _width / _height
			If Global.CheckNumericInput(_heightTextBox, _height) Then
				If _keepProportions Then
					_initializing = True
					If Not Double.IsNaN(ratio) Then
						_width = ratio * _height
					End If
					_widthTextBox.Text = _width.ToString(_DECIMAL_FORMAT)
					_initializing = False
				End If
				UpdateControls(False)
			End If
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	''' <summary>
	''' On Windows only the chart pane and this form are passed, so the pixel size, dpi and
	''' antialiasing settings are not handed to the metafile copy. Elsewhere there is no enhanced
	''' metafile clipboard (gdi32/user32): the image of the chosen size goes as a bitmap, as the
	''' chart's own Copy puts it.
	''' </summary>
	Private Sub _copyToClipBoardButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _copyToClipBoardButton.Click
		Try
			If Not VerifyInput() Then
				Return
			End If
			If Environment.OSVersion.Platform = PlatformID.Win32NT Then
				MainForm.CopyMetafileToClipboard(Me, _chart.MasterPane)
			Else
				Clipboard.SetDataObject(GetImage(), True)
			End If
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	Private Sub _saveAsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _saveAsButton.Click
		Dim format As System.Drawing.Imaging.ImageFormat
		Dim graphImage As Image

		Try
			If Not VerifyInput() Then
				Return
			End If

			_saveFileDialog.Filter = "BMP (*.bmp)|*.bmp|PNG (*.png)|*.png|JPEG (*.jpg)|*.jpg|TIFF (*.tif)|*.tif"
			' Strips the directory and extension from the last chosen name before the dialog
			' opens.
			_saveFileDialog.FileName = System.IO.Path.GetFileNameWithoutExtension(_saveFileDialog.FileName)
			If _saveFileDialog.ShowDialog(Me) = DialogResult.OK Then
				' The format follows the typed extension alone. An extension outside the four
				' listed aborts without saving.
				Select Case System.IO.Path.GetExtension(_saveFileDialog.FileName).ToLowerInvariant()
					Case ".bmp" : format = Imaging.ImageFormat.Bmp
					Case ".png" : format = Imaging.ImageFormat.Png
					Case ".jpg" : format = Imaging.ImageFormat.Jpeg
					Case ".tif" : format = Imaging.ImageFormat.Tiff
					Case Else
						MsgBox("Unknown image format.", MsgBoxStyle.Information, "TraceDrawer")
						Return
				End Select
                ' Renders at the full requested size, independent of the scaled preview.
                graphImage = GetImage()
                Try
                    graphImage.Save(_saveFileDialog.FileName, format)
                Finally
                    graphImage.Dispose()
                End Try
            End If
		Catch ex As ArgumentException
			MsgBox("The image is too large to be created, please reduce the size or resolution.", MsgBoxStyle.Information, ProductName)
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	Private Sub _closeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _closeButton.Click
		Me.DialogResult = DialogResult.OK
	End Sub

	''' <summary>
	''' Closing the form by any route runs the close handler, so the dialog always returns OK.
	''' </summary>
	Private Sub ExportChartForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
		Try
			_closeButton_Click(sender, New EventArgs)
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	''' <summary>
	''' The form is disabled during rendering. VerifyInput's result is ignored here, so the preview
	''' renders whatever values the fields hold.
	''' </summary>
	Private Sub _preViewButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _preViewButton.Click
		' No conversion needed here. Can proceed directly.
		' _pixelWidth and _pixelHeight are updated on text box update event.
		Try
			Enabled = False
			Cursor = Cursors.WaitCursor
			VerifyInput()
			If _image IsNot Nothing Then
				_image.Dispose()
			End If

			_image = GetImage()
			ScaleAndShowPreview()
		Catch ex As ArgumentException
			' The old image was already disposed, so the field is cleared to keep
			' ScaleAndShowPreview and the final disposal from touching it.
			_image = Nothing
			_previewPictureBox.Image = Nothing
			MsgBox("The image is too large to be created, please reduce the size or resolution.", MsgBoxStyle.Information, Me.ProductName)
		Catch ex As Exception
			Global.OnException(ex)
		Finally
			Cursor = Cursors.Default
			Enabled = True
		End Try
	End Sub

	''' <summary>
	''' Empty; rescaling happens once, in ResizeEnd.
	''' </summary>
	Private Sub ExportChartForm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

	End Sub

	''' <summary>
	''' Rescales the existing preview image and does not render the chart again.
	''' </summary>
	Private Sub ExportChartForm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
		Try
			If _initializing Then
				Return
			End If
			ScaleAndShowPreview()
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	''' <summary>
	''' While locked, the pixel boxes are disabled and the link images are shown, so the size can be
	''' changed only through the physical size and dpi boxes.
	''' </summary>
	Private Sub _keepProportionsCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _keepProportionsCheckBox.CheckedChanged
		Try
			If _keepProportionsCheckBox.Checked Then
				_keepProportionsPictureBox1.Visible = True
				_keepProportionsPictureBox2.Visible = True
				_pixelHeightTextBox.Enabled = False
				_pixelWidthTextBox.Enabled = False
				_keepProportions = True
			Else
				_keepProportionsPictureBox1.Visible = False
				_keepProportionsPictureBox2.Visible = False
				_pixelHeightTextBox.Enabled = True
				_pixelWidthTextBox.Enabled = True
				_keepProportions = False
			End If
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	''' <summary>
	''' Draws the region at the scroll offsets directly on the control surface. The drawing is lost
	''' when the picture box next repaints its Image.
	''' </summary>
	Private Sub _HScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles _HScrollBar.Scroll
		Dim g As System.Drawing.Graphics
		Try
			g = _previewPictureBox.CreateGraphics()
			Using g
				g.DrawImage(_previewPictureBox.Image, New Rectangle(0, 0, _previewPictureBox.Width, _previewPictureBox.Height), New Rectangle(_HScrollBar.Value, _VScrollBar.Value, _previewPictureBox.Width, _previewPictureBox.Height), System.Drawing.GraphicsUnit.Pixel)
			End Using
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

	''' <summary>
	''' Same drawing as the horizontal handler, using both scroll values.
	''' </summary>
	Private Sub _VScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles _VScrollBar.Scroll
		Dim g As System.Drawing.Graphics
		Try
			g = _previewPictureBox.CreateGraphics()
			Using g
				g.DrawImage(_previewPictureBox.Image, New Rectangle(0, 0, _previewPictureBox.Width, _previewPictureBox.Height), New Rectangle(_HScrollBar.Value, _VScrollBar.Value, _previewPictureBox.Width, _previewPictureBox.Height), System.Drawing.GraphicsUnit.Pixel)
			End Using
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub


	''' <summary>
	''' One wheel notch (Delta 120) moves 12 px, and wheeling up scrolls toward the top, clamped to
	''' the range. Setting Value does not raise Scroll, so the handler is called directly.
	''' </summary>
	Private Sub _MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
		Try
			If (_VScrollBar.Value - e.Delta / 10) < _VScrollBar.Minimum Then
				_VScrollBar.Value = _VScrollBar.Minimum
			ElseIf (_VScrollBar.Value - e.Delta / 10) > _VScrollBar.Maximum Then
				_VScrollBar.Value = _VScrollBar.Maximum
			Else
				_VScrollBar.Value -= CInt(e.Delta / 10)
			End If
			_VScrollBar_Scroll(Me, New ScrollEventArgs(ScrollEventType.ThumbPosition, _VScrollBar.Value))
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

    ''' <summary>
    ''' Moves focus to the preview button, which is the form's AcceptButton.
    ''' </summary>
    Private Sub _previewPictureBox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _previewPictureBox.Click
        _preViewButton.Focus()
    End Sub

    Private Sub _previewPictureBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _previewPictureBox.MouseUp
        _previewPictureBox.Cursor = Cursors.Default
        _panStart = False
	End Sub

	Private Sub _previewPictureBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _previewPictureBox.MouseLeave
		_previewPictureBox.Cursor = Cursors.Default
		_panStart = False
	End Sub

End Class
