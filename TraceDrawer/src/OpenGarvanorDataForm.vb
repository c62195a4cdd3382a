' Lets the user import a tab-separated text export, decrypted with Rijndael, as a Run. The file is
' parsed into curves grouped by channel. The user then picks channels, time offsets and an
' optional reference channel to subtract, edits curve metadata in a list view and previews it all
' on a ZedGraph chart before OK returns a new Run. showDialog sets the order: OpenData decrypts
' and parses, with CreateTDxportToolRun first because it fixes the decimal format that curve
' parsing uses, then Initailize fills the controls and runs the update step once so the run holds
' curves before the form is shown. _channelCurves holds the source curves per channel, while
' _run.Curves holds the derived curves that the curve list view and chart show, each list row
' carrying its Curve in Tag. The flags _initiating, _populatingListView and _checkAll stop
' handlers from reacting while the code itself changes controls.
Imports ZedGraph
Imports System
Imports System.IO
Imports System.IO.Path
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.ComponentModel

Public Class OpenGarvanorDataForm

    ''' <summary>
    ''' Header texts of the curve list view; the *_COLUMN indices below must match the order in
    ''' which InitializeCurvesListView adds these headers, because the edit, fill and navigation
    ''' handlers switch on those indices.
    ''' </summary>
    Private Const _CURVE_INCLUDED As String = "Include"
    Private Const _CURVE_NAME As String = "Curve name"
    Private Const _CURVE_LIGAND As String = "Ligand"
    Private Const _CURVE_LIGAND_CONCENTRATION As String = "Ligand conc.(M)"
    Private Const _CURVE_TARGET As String = "Target"
    Private Const _CURVE_INCLUDED_COLUMN As Integer = 0
    Private Const _CURVE_NAME_COLUMN As Integer = 1
    Private Const _CURVE_LIGAND_COLUMN As Integer = 2
    Private Const _CURVE_LIGAND_CONCENTRATION_COLUMN As Integer = 3
    Private Const _CURVE_TARGET_COLUMN As Integer = 4

    Private Const _HELP_FILE_NAME As String = "Open_Garvanor"

    ''' <summary>
    ''' Curves are grouped by the part of their name that starts at the last occurrence of this
    ''' token, matched case-insensitively; see CreateTDExportToolCurves.
    ''' </summary>
    Private Const _CHANNEL_TOKEN As String = "ch"
    ''' <summary>
    ''' First entry of the reference combo box; index 0 means _updateButton_Click adds plain channel
    ''' curves with no reference subtraction.
    ''' </summary>
    Private Const _REF_CHANNEL_NONE_NAME As String = "None"
    Private Const _CHANNEL_INCLUDED As String = ""
    Private Const _CHANNEL_NAME As String = "Channel"
    Private Const _CHANNEL_OFFSET As String = "Offset (s)"

    Private Const _CHANNEL_CHECK_COLUMN As Integer = 0
    Private Const _CHANNEL_NAME_COLUMN As Integer = 1
    Private Const _CHANNEL_OFFSET_COLUMN As Integer = 2

    ''' <summary>
    ''' Run property holding semicolon-separated per-channel offsets, read once by GetOffsets.
    ''' </summary>
    Private Const _PROPERTY_CHANNEL_OFFSET As String = "Channel Offset"

    ''' <summary>
    ''' Number format detected from the first curve's data block; every numeric parse of file
    ''' content uses it, so it must be set before any curve is parsed.
    ''' </summary>
    Private _decimalNumberFormat As NumberFormatInfo
    ''' <summary>
    ''' Sixteen-byte key and IV buffers handed to the Rijndael decryptor in OpenData.
    ''' </summary>
    Private _cryptoKey As Byte() = New Byte(15) {}
    Private _cryptoIV As Byte() = New Byte(15) {}
    Private _run As Run
    ''' <summary>
    ''' True while the constructor and Initailize fill controls, so the x-axis combo box handler
    ''' ignores the selection changes this causes.
    ''' </summary>
    Private _initiating As Boolean
    Private _okButtonClicked As Boolean = False
    ''' <summary>
    ''' Source curves per channel name, in file order; the channel list view and the reference combo
    ''' box list these keys, and _updateButton_Click derives the run's curves from them. Left empty
    ''' after a failed decrypt, which showDialog reports as no curves.
    ''' </summary>
    Private _channelCurves As Dictionary(Of String, List(Of Curve))
    Private _refCurves As List(Of Curve)
    Private _updatingChart As Boolean
    ''' <summary>
    ''' Set during bulk check changes so _curvesListViewEx_ItemCheck skips its per-item visibility
    ''' update and chart refresh; the bulk handlers set visibility themselves and refresh once.
    ''' </summary>
    Private _checkAll As Boolean
    ''' <summary>
    ''' Set while PopulateCurvesListView adds rows, because adding an item that is already checked
    ''' raises ItemCheck.
    ''' </summary>
    Private _populatingListView As Boolean
    ''' <summary>
    ''' Text and subitem index captured when the curve list context menu opens, later used by
    ''' _fillColumnMenuItem_Click.
    ''' </summary>
    Private _fillColumnText As String
    Private _fillColumnSubItem As Integer
    ''' <summary>
    ''' Column being edited in either list view; _listViewEditTextbox_TextChanged reads it to
    ''' restrict only the concentration column to numeric input.
    ''' </summary>
    Private _editedColumn As Integer
    Private _listViewColumnSorter As ListViewColumnSorter = New ListViewColumnSorter
    Private _progressForm As ProgressForm
    ''' <summary>
    ''' Declared WithEvents so that each new menu item assigned in _chart_ContextMenuBuilder is
    ''' wired to _zoomToExtentsMenuItem_Click.
    ''' </summary>
    Private WithEvents _zoomToExtentsMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' Coordinate readout drawn on the chart; created once and added again whenever the chart's
    ''' object list is cleared.
    ''' </summary>
    Private _coords As ZedGraph.TextObj
    ''' <summary>
    ''' True between a left mouse down and the next mouse up on the chart; during that time the
    ''' readout shows the start point plus the distance from it.
    ''' </summary>
    Private _relativeCoords As Boolean
    Private _startX As Double
    Private _startY As Double

    Public Sub New()
        MyBase.New()

        ' Also covers events raised by the designer code inside InitializeComponent.
        _initiating = True
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        _initiating = False
    End Sub

    ''' <summary>
    ''' Returns the new Run when the user confirms with OK, otherwise Nothing, which includes a file
    ''' that yields no channel curves. A progress form stays visible while the file is decrypted and
    ''' parsed, before this form is shown modally.
    ''' </summary>
    Public Overloads Function showDialog(ByVal parent As Form, ByVal filename As String, ByVal maximized As Boolean) As Run
        Try
            Icon = parent.Icon
            _cryptoKey(2) = CType(0, [Byte])
            _cryptoIV(3) = CType(0, [Byte])
            _cryptoKey(15) = CType(0, [Byte])
            _cryptoIV(15) = CType(0, [Byte])

            _progressForm = New ProgressForm("Opening run: " & filename)
            _progressForm.Show(Me)
            _progressForm.ProgressOperation = "Creating data..."
            ' OpenData also fills _channelCurves; on a decryption failure it leaves the dictionary
            ' empty and returns an empty Run, which the check below reports to the user.
            _run = OpenData(filename)
            If _channelCurves.Count = 0 Then
                _progressForm.Hide()
                _progressForm.Dispose()
                MessageBox.Show(parent, "The file """ & filename & """ do not contain any recognizable curves.", "TraceDrawer", MessageBoxButtons.OK, MessageBoxIcon.Information, _
                    MessageBoxDefaultButton.Button1)
                Return Nothing
            End If
            ' Needs both _run and _channelCurves, so it can only run after OpenData.
            Initailize()
            _progressForm.Hide()
            _progressForm.Dispose()
            If maximized Then
                WindowState = FormWindowState.Maximized
            End If
            ' Blocks until OK or Cancel closes the form; _okButton_Click replaces _run with the
            ' filtered copy from CreateRun before setting _okButtonClicked.
            Me.ShowDialog(parent)
            If _okButtonClicked Then
                Return _run
            End If
        Finally
            ' Runs on exceptions as well, so the progress form does not stay open when parsing
            ' throws.
            If Not _progressForm Is Nothing Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fills every control from _run and builds the first set of derived curves. Order matters: the
    ''' channel rows must exist before _updateButton_Click reads the checked channels and their
    ''' offsets, and the curve list view must be filled before the chart is drawn, because
    ''' DrawCurves takes its curves from the list view rows.
    ''' </summary>
    Private Sub Initailize()
        _initiating = True
        _refCurves = New List(Of Curve)

        Text = "Opening " & _run.FilenameIncludingPath

        ' Binding the DataSource raises SelectedIndexChanged, which is ignored here because
        ' _initiating is True.
        _xAxisUnitComboBox.DataSource = System.Enum.GetValues(GetType(Run.XAxisUnits))
        ' An x label read from the file locks the unit that CreateTDxportToolRun chose; without
        ' one the user may choose it, starting from Minutes.
        If _run.XAxisLabel = "" Then
            _run.XAxisUnit = Run.XAxisUnits.Minutes
            _xAxisUnitComboBox.Enabled = True
        Else
            _xAxisUnitComboBox.Enabled = False
        End If

        ' A y label read from the file locks the text box; otherwise a default label is filled in
        ' and left editable.
        If _run.YAxisLabel = "" Then
            _run.YAxisLabel = "Signal uRIU"
            _yAxisUnitTextBox.Enabled = True
        Else
            _yAxisUnitTextBox.Enabled = False
        End If

        Dim channelOffsets As List(Of Double) = GetOffsets()
        PopulateCurveSelectionControls(channelOffsets)

        ' With the reference combo box still at "None" and every channel checked, this adds an
        ' offset copy of every curve of every channel to _run.
        _updateButton_Click(Me, New EventArgs())

        UpdateProperties()

        PopulateCurvesListView()
        InitalizeCoords()
        InitiateChart()
        ' Draws the curves from the freshly filled list view; AxisChange then fits the axis ranges
        ' to them.
        UpdateChart(True)
        _chart.GraphPane.AxisChange()
        _chart.Refresh()

        _initiating = False
    End Sub

    ''' <summary>
    ''' Returns one offset per channel, in the key order of _channelCurves. The stored property is
    ''' used only when its count of parseable entries equals the channel count; for example
    ''' "1.5;x;2" with three channels yields two values, so every channel falls back to 0. When the
    ''' property is used it is removed from the run.
    ''' </summary>
    Private Function GetOffsets() As List(Of Double)
        Dim offsets As List(Of Double) = New List(Of Double)
        Dim channelOffsets As String
        Dim offset As Double
        Dim [property] As CustomProperty = _run.GetProperty(_PROPERTY_CHANNEL_OFFSET)
        If Not [property] Is Nothing Then
            channelOffsets = [property].Value.ToString
            Dim channelOffsets2 As String() = channelOffsets.Split(";"c)
            For Each channelOffsets In channelOffsets2
                ' Parsed with the invariant culture and NumberStyles.Any, so a comma is taken as a
                ' group separator and "1,5" reads as 15.
                If Double.TryParse(channelOffsets, System.Globalization.NumberStyles.Any, System.Globalization.NumberFormatInfo.InvariantInfo, offset) Then
                    offsets.Add(offset)
                End If
            Next
        End If
        If offsets.Count = _channelCurves.Count Then
            _run.RemoveProperty(_PROPERTY_CHANNEL_OFFSET)
        Else
            offsets.Clear()
            For i As Integer = 0 To _channelCurves.Count - 1
                offsets.Add(0)
            Next
        End If
        Return offsets
    End Function

    ''' <summary>
    ''' Rebuilds the curve list view's columns; Clear also removes all rows. A width of -2 sizes
    ''' each column to its header text.
    ''' </summary>
    Private Sub InitializeCurvesListView()
        _curvesListViewEx.Clear()
        _curvesListViewEx.Columns.Add(_CURVE_INCLUDED, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_NAME, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND_CONCENTRATION, -2, HorizontalAlignment.Right)
        _curvesListViewEx.Columns.Add(_CURVE_TARGET, -2, HorizontalAlignment.Left)
    End Sub

    ''' <summary>
    ''' Same column setup for the channel list: check column, channel name and a right-aligned
    ''' offset.
    ''' </summary>
    Private Sub InitializeChannelListView()
        _channelListViewEx.Clear()
        _channelListViewEx.Columns.Add(_CHANNEL_INCLUDED, -2, HorizontalAlignment.Left)
        _channelListViewEx.Columns.Add(_CHANNEL_NAME, -2, HorizontalAlignment.Left)
        _channelListViewEx.Columns.Add(_CHANNEL_OFFSET, -2, HorizontalAlignment.Right)

    End Sub

    ''' <summary>
    ''' Creates the readout once, anchored at the bottom-left corner of the pane (pane fraction 0,1)
    ''' and drawn behind all other objects, without border or fill.
    ''' </summary>
    Private Sub InitalizeCoords()
        If _coords Is Nothing Then
            _coords = New ZedGraph.TextObj()
            _coords.Tag = "Coord"
            _coords.Text = String.Format("({0},{1})", "0", "0")
            _coords.FontSpec.Border.IsVisible = False
            _coords.FontSpec.Fill.IsVisible = False
            _coords.ZOrder = ZOrder.H_BehindAll
            _coords.Location = New Location(CDbl(0), CDbl(1), CoordType.PaneFraction)
            _coords.Location.AlignH = AlignH.Left
            _coords.Location.AlignV = AlignV.Bottom
        End If
        _chart.GraphPane.GraphObjList.Add(_coords)
    End Sub

    ''' <summary>
    ''' True when the text has digits followed by one or more commas and then digits, E, + or -, as
    ''' in "12,5" or "1,3E-06"; data written only with dots and tabs never matches.
    ''' </summary>
    Private Function ContainsDecimalComma(ByVal inData As String) As Boolean
        Return Regex.Match(inData, "(?<x>\d*,+[\dE+-]+)").Success
    End Function

    ''' <summary>
    ''' Starts from a copy of the invariant (dot) format and switches to decimal comma when
    ''' ContainsDecimalComma matches; the choice then applies to every number in the file.
    ''' </summary>
    Private Sub SetupDecimalNumberFormat(ByVal inData As String)
        _decimalNumberFormat = CType(NumberFormatInfo.InvariantInfo.Clone(), NumberFormatInfo)
        If ContainsDecimalComma(inData) Then
            SetDecimalCommaNumberFormat()
        End If
    End Sub

    ''' <summary>
    ''' Group separators are emptied so that a comma can only mean the decimal point.
    ''' </summary>
    Private Sub SetDecimalCommaNumberFormat()
        _decimalNumberFormat.CurrencyDecimalSeparator = ","
        _decimalNumberFormat.CurrencyGroupSeparator = ""
        _decimalNumberFormat.NumberDecimalSeparator = ","
        _decimalNumberFormat.NumberGroupSeparator = ""
        _decimalNumberFormat.PercentDecimalSeparator = ","
        _decimalNumberFormat.PercentGroupSeparator = ""
    End Sub

    ''' <summary>
    ''' Adds one checked row per channel with its offset, and lists the same names in the reference
    ''' combo box after "None". Each item's Name is its channel name, which lets _updateButton_Click
    ''' find the reference row by key. Offsets are matched to channels by position, so the list from
    ''' GetOffsets must have the same count and order as _channelCurves.Keys.
    ''' </summary>
    Private Sub PopulateCurveSelectionControls(ByVal offsets As List(Of Double))
        Dim columnHeader As ColumnHeader = New ColumnHeader()

        _channelListViewEx.BeginUpdate()

        ' Resets the curve list view's columns; the channel list keeps its existing columns.
        InitializeCurvesListView()
        _refChannelComboBox.Items.Clear()
        _refChannelComboBox.Items.Add(_REF_CHANNEL_NONE_NAME)
        Dim i As Integer = 0
        For Each channelName As String In _channelCurves.Keys
            Dim item As ListViewItem = New ListViewItem(_CHANNEL_INCLUDED, 0)
            item.Name = channelName
            item.UseItemStyleForSubItems = False
            item.Checked = True
            item.SubItems.Add(channelName)
            item.SubItems.Add(offsets.Item(i).ToString(_preferences.NumberFormat))
            _channelListViewEx.Items.Add(item)
            _refChannelComboBox.Items.Add(channelName)
            i += 1
        Next
        _refChannelComboBox.SelectedIndex = 0
        ' A throwaway column is appended while the widths are set to -2, so the last real column
        ' is sized to its contents instead of stretching over the remaining width; the throwaway
        ' column is removed afterward.
        columnHeader.Text = _CHANNEL_INCLUDED
        _channelListViewEx.Columns.Add(columnHeader)
        For Each header As ColumnHeader In _channelListViewEx.Columns
            header.Width = -2
        Next

        _channelListViewEx.Columns.Remove(columnHeader)
        _channelListViewEx.EndUpdate()
    End Sub

    ''' <summary>
    ''' Rebuilds the curve list view from _run.Curves, one row per curve, with its Curve in Tag.
    ''' Each row's checked state mirrors Curve.Visible, and the Include cell is painted in the
    ''' curve's chart color, which needs UseItemStyleForSubItems set to False.
    ''' </summary>
    Private Sub PopulateCurvesListView()
        Dim columnHeader As ColumnHeader
        Dim item As ListViewItem
        Dim lineValues(4) As String
        columnHeader = New ColumnHeader()
        _populatingListView = True

        _curvesListViewEx.BeginUpdate()
        InitializeCurvesListView()
        Dim defaultBackColor As System.Drawing.Color
        defaultBackColor = _curvesListViewEx.BackColor

        For Each curve As Curve In _run.Curves
            item = New ListViewItem(_CHANNEL_INCLUDED, 0)
            item.UseItemStyleForSubItems = False
            item.Checked = curve.Visible
            item.SubItems(0).BackColor = curve.ZedGraphColor
            item.SubItems.Add(curve.Name)
            item.SubItems.Add(curve.Ligand)
            ' Zero is shown plainly; any other concentration uses the preference format with an
            ' exponent, so with a NumberFormat of "0.00" the value 0.0000015 shows as "1.50E-06".
            If curve.LigandConcentration = 0 Then
                item.SubItems.Add(curve.LigandConcentration.ToString())
            Else
                item.SubItems.Add(curve.LigandConcentration.ToString(_preferences.NumberFormat & "E00"))
            End If
            item.SubItems.Add(curve.Target)
            item.Tag = curve
            _curvesListViewEx.Items.Add(item)
        Next
        ' The same throwaway-column trick as in PopulateCurveSelectionControls.
        columnHeader.Text = ""
        _curvesListViewEx.Columns.Add(columnHeader)
        For Each header As ColumnHeader In _curvesListViewEx.Columns
            header.Width = -2
        Next
        _curvesListViewEx.Columns.Remove(columnHeader)
        _curvesListViewEx.EndUpdate()
        _populatingListView = False

    End Sub

    ''' <summary>
    ''' Decrypts the whole file with Rijndael into one string and parses it. A
    ''' CryptographicException, such as a padding error when the content does not decrypt, yields an
    ''' empty Run and an empty channel dictionary instead of an error. Other exceptions, such as a
    ''' missing file, propagate to showDialog's caller.
    ''' </summary>
    Private Function OpenData(ByVal filename As String) As Run
        Dim result As String
        Dim rijndaelManaged As RijndaelManaged = New RijndaelManaged()
        Dim run As Run

        Try
            rijndaelManaged.Key = _cryptoKey
            rijndaelManaged.IV = _cryptoIV

            Using fileStream As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)
                Using cryptoStream As CryptoStream = New CryptoStream(fileStream, rijndaelManaged.CreateDecryptor(), CryptoStreamMode.Read)
                    Using reader As StreamReader = New StreamReader(cryptoStream)
                        result = reader.ReadToEnd()
                    End Using
                End Using
            End Using
            _progressForm.ProgressOperation = "Creating data..."
            run = ParseTDExportToolFile(filename, result)
            ' Stores the full path in the run's mandatory file name property.
            run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename), run.FilenameIncludingPath)
            Return run
        Catch e As System.Security.Cryptography.CryptographicException
            _channelCurves = New Dictionary(Of String, List(Of Curve))
            Return New Run
        Finally
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds each curve that has at least one point, renamed to a name unique within the run; curves
    ''' without points are dropped.
    ''' </summary>
    Private Sub AddCurvesToRun(ByVal run As Run, ByVal curves As Hashtable)
        Dim tempCurveName As String
        For Each curve As Curve In curves.Values
            If curve.NumberOfPoints > 0 Then
                tempCurveName = curve.Name
                curve.Name = run.GetUniqueCurveName(tempCurveName)
                run.AddCurve(curve)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parses the tab-separated field at index in data with the detected format, returning False
    ''' when the field is missing or not numeric; for example "1,5\t2,0" with index 1 and a decimal
    ''' comma format gives 2.0.
    ''' </summary>
    Private Function GetColumnValue(ByVal data As String, ByVal index As Integer, ByRef value As Double) As Boolean
        Dim rows As String()

        rows = data.Split(ControlChars.Tab)
        If index > rows.Length - 1 Then
            Return False
        End If
        Return Double.TryParse(rows(index), NumberStyles.Float, _decimalNumberFormat, value)
    End Function

    ''' <summary>
    ''' CreateTDxportToolRun must come first because it sets _decimalNumberFormat, which
    ''' CreateTDExportToolCurve uses for every number.
    ''' </summary>
    Private Function ParseTDExportToolFile(ByVal path As String, ByVal fileContent As String) As Run

        Dim run As Run = New Run

        run = CreateTDxportToolRun(path, fileContent)
        CreateTDExportToolCurves(fileContent, run.ID)

        Return run

    End Function

    ''' <summary>
    ''' Splits the content into sections, each running from one "Curve&lt;tab&gt;&lt;number&gt;"
    ''' marker to the next, and files each parsed curve under its channel in a fresh _channelCurves.
    ''' Colors and symbols rotate once per accepted curve. Curves whose name lacks the channel token
    ''' are dropped, and names are made unique within their channel.
    ''' </summary>
    Private Sub CreateTDExportToolCurves(ByVal fileContent As String, ByVal runId As String)
        Dim curveSection As String
        Dim curveSections As MatchCollection

        Dim curve As Curve
        Dim channelCurves As List(Of Curve)
        Dim channelName As String
        Dim channelNameindex As Integer
        Dim colorRotator As ColorRotator = New ColorRotator
        Dim symbolRotator As New ColorSymbolRotator
        Dim i As Integer

        curveSections = Regex.Matches(fileContent, "Curve\t\d+")

        _channelCurves = New Dictionary(Of String, List(Of Curve))

        If curveSections.Count = 0 Then
            Exit Sub
        End If
        ' For n markers the loop reads sections 0 to n-2, each ending at the next marker;
        ' afterward i equals n-1 and the block below reads the last section up to the end. For
        ' example, n = 3 loops over i = 0 and 1 and then reads the tail at i = 2. With a single
        ' marker max is raised to 0 and the loop itself reads to the end, so the tail block is
        ' skipped.
        Dim max As Integer = curveSections.Count - 2
        If max < 0 Then max = 0
        _progressForm.ProgressMax = max
        For i = 0 To max
            _progressForm.Progress = i
            If curveSections.Count > 1 Then
                curveSection = fileContent.Substring(curveSections(i).Index, curveSections(i + 1).Index - curveSections(i).Index)
            Else
                curveSection = fileContent.Substring(curveSections(i).Index)
            End If
            curve = CreateTDExportToolCurve(curveSection, runId)
            If Not curve Is Nothing Then
                curve.ZedGraphColor = colorRotator.GetNextColor
                curve.ZedGraphSymbol = symbolRotator.NextSymbol
                ' The channel name is the original-case text from the last "ch" in any case up to
                ' the end, so "Spot1 Ch2" gives "Ch2".
                channelNameindex = curve.Name.ToLower.LastIndexOf(_CHANNEL_TOKEN)
                If channelNameindex <> -1 Then
                    channelName = curve.Name.Substring(channelNameindex)
                    If _channelCurves.ContainsKey(channelName) Then
                        channelCurves = _channelCurves.Item(channelName)
                    Else
                        channelCurves = New List(Of Curve)
                        _channelCurves.Add(channelName, channelCurves)
                    End If
                    ' The name changes only if another curve already in this channel has the same
                    ' name.
                    curve.Name = Run.GetUniqueCurveName(curve.Name, channelCurves)
                    channelCurves.Add(curve)
                End If
            End If
        Next
        ' Tail section from the last marker to the end, handled exactly like the loop body.
        If curveSections.Count > 1 Then
            curveSection = fileContent.Substring(curveSections(i).Index)
            curve = CreateTDExportToolCurve(curveSection, runId)
            If Not curve Is Nothing Then
                curve.ZedGraphColor = colorRotator.GetNextColor
                curve.ZedGraphSymbol = symbolRotator.NextSymbol
                channelNameindex = curve.Name.ToLower.LastIndexOf(_CHANNEL_TOKEN)
                If channelNameindex <> -1 Then
                    channelName = curve.Name.Substring(channelNameindex)
                    If _channelCurves.ContainsKey(channelName) Then
                        channelCurves = _channelCurves.Item(channelName)
                    Else
                        channelCurves = New List(Of Curve)
                        _channelCurves.Add(channelName, channelCurves)
                    End If
                    curve.Name = Run.GetUniqueCurveName(curve.Name, channelCurves)
                    channelCurves.Add(curve)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses one curve section and returns Nothing when its type is not "curve" (in any case) or
    ''' its name ends in "LevelIndicator". Header fields are read with look-behind patterns that
    ''' take the rest of the line after "Curve &lt;field&gt;&lt;tab&gt;". A section with no type
    ''' line counts as "curve".
    ''' </summary>
    Private Function CreateTDExportToolCurve(ByVal curveSection As String, ByVal runId As String) As Curve
        Dim newCurve As Curve
        Dim curveEvents As String()
        Dim x As Double
        Dim y As Double
        Dim match As System.Text.RegularExpressions.Match
        Dim matches As MatchCollection
        Dim curveName As String
        Dim [protected] As Boolean
        Dim curveType As String
        Dim result As String
        Dim firstEvent As Boolean = True
        curveName = Nothing
        match = Regex.Match(curveSection, "(?<=Curve name\t).*")
        If match.Success Then
            curveName = match.Value.Trim
        End If
        match = Regex.Match(curveSection, "(?<=Curve protected\t).*")
        If match.Success Then
            ' Boolean.Parse accepts only True or False, in any case, and throws on any other text.
            [protected] = Boolean.Parse(match.Value.Trim)
        End If
        curveType = "curve"
        match = Regex.Match(curveSection, "(?<=Curve type\t).*")
        If match.Success Then
            curveType = match.Value.Trim
        End If
        If curveName.EndsWith("LevelIndicator") Then
            curveType = "scatter"
        End If
        If curveType.ToUpper.Equals("CURVE") Then
            newCurve = New Curve(runId)
            newCurve.Name = curveName
        Else
            Return Nothing
        End If

        match = Regex.Match(curveSection, "(?<=Curve ligand\t).*")
        If match.Success Then
            newCurve.Ligand = match.Value.Trim
        End If

        match = Regex.Match(curveSection, "(?<=Curve concentration \(M\)\t).*")
        If match.Success Then
            result = match.Value.Trim
            ' An empty concentration field becomes 0, which the list view shows without an
            ' exponent.
            If result.Length = 0 Then
                newCurve.LigandConcentration = 0
            Else
                newCurve.LigandConcentration = Double.Parse(result, System.Globalization.NumberStyles.Any, _decimalNumberFormat)
            End If
        End If

        match = Regex.Match(curveSection, "(?<=Curve target\t).*")
        If match.Success Then
            newCurve.Target = match.Value.Trim
        End If

        match = Regex.Match(curveSection, "(?<=Curve description\t).*")
        If match.Success Then
            newCurve.Description = match.Value.Trim
        End If

        ' Each event line is "Curve event<tab>position<tab>label": field 0 is parsed as the
        ' position and field 1 is the label. Finding any event suppresses the automatic "Start"
        ' event below.
        matches = Regex.Matches(curveSection, "(?<=Curve event\t).*")
        For Each match In matches
            curveEvents = match.Value.Split(ControlChars.Tab)
            newCurve.AddCurveEvent(New CurveEvent(curveEvents(1), Double.Parse(curveEvents(0), System.Globalization.NumberStyles.Float, _decimalNumberFormat), newCurve), True)
            firstEvent = False
        Next

        ' Every tab-separated pair of tokens made only of digits, comma, dot, E, + and - is read
        ' as an x/y point, in section order. When the section had no event lines, the first
        ' point's x also becomes a "Start" event.
        matches = Regex.Matches(curveSection, "(?<x>[,.\dE+-]+)\t(?<y>[,.\dE+-]+)")
        For Each match In matches
            x = Double.Parse(match.Groups("x").Value, System.Globalization.NumberStyles.Float, _decimalNumberFormat)
            y = Double.Parse(match.Groups("y").Value, System.Globalization.NumberStyles.Float, _decimalNumberFormat)
            newCurve.AppendDataPoint(x, y)
            If firstEvent Then
                newCurve.AddCurveEvent(New CurveEvent("Start", x, newCurve))
                firstEvent = False
            End If
        Next

        Return newCurve

    End Function

    ''' <summary>
    ''' Builds the Run and its properties from the file header. The number format is detected from
    ''' the first curve's data only: the text after the "X&lt;tab&gt;Y" header up to the second
    ''' curve marker, or up to the end when there is just one curve.
    ''' </summary>
    Private Function CreateTDxportToolRun(ByVal path As String, ByVal fileContent As String) As Run
        Dim start As Integer
        Dim [stop] As Integer
        Dim tempFileContent As String
        Dim run As Run = Nothing

        Dim match As System.Text.RegularExpressions.Match
        Dim matches As MatchCollection

        matches = Regex.Matches(fileContent, "Curve\t\d+")
        start = fileContent.IndexOf("X" & vbTab & "Y")
        ' Moves past the header and its newline; a header found at index 100 gives start 104.
        start += ("X" & vbTab & "Y" & vbLf).Length
        If matches.Count > 1 Then
            [stop] = matches(1).Index
            tempFileContent = fileContent.Substring(start, [stop] - start)
        Else
            tempFileContent = fileContent.Substring(start)
        End If
        SetupDecimalNumberFormat(tempFileContent)

        run = New Run(path, True, _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)

        match = Regex.Match(fileContent, "(?<=Result filename\t).*")
        If match.Success Then
            run.AddProperty(New CustomProperty("Source file", match.Value.Trim, True))
        End If

        match = Regex.Match(fileContent, "(?<=Plot name\t).*")
        If match.Success Then
            run.DisplayName = match.Value.Trim
        End If

        ' The unit is set by the first token found, checked in the order (h), (min), (s), (days);
        ' anything else gives Other. For example "Time (min)" gives Minutes.
        match = Regex.Match(fileContent, "(?<=Plot xlabel\t).*")
        If match.Success Then
            run.XAxisLabel = match.Value.Trim
            If (match.Value.IndexOf("(h)") <> -1) = True Then
                run.XAxisUnit = Run.XAxisUnits.Hours
            ElseIf (match.Value.IndexOf("(min)") <> -1) = True Then
                run.XAxisUnit = Run.XAxisUnits.Minutes
            ElseIf (match.Value.IndexOf("(s)") <> -1) = True Then
                run.XAxisUnit = Run.XAxisUnits.Seconds
            ElseIf (match.Value.IndexOf("(days)") <> -1) = True Then
                run.XAxisUnit = Run.XAxisUnits.Days
            Else
                run.XAxisUnit = Run.XAxisUnits.Other
            End If
        End If

        ' When a "TimeFromStart" line is present it overrides the plot label and unit above,
        ' because it is applied later; the label is the rest of that line from the token on.
        match = Regex.Match(fileContent, "(TimeFromStart).*")
        If match.Success Then
            run.XAxisLabel = match.Value.Trim
            If (match.Value.IndexOf("(h)") <> -1) = True Then
                run.XAxisUnit = Run.XAxisUnits.Hours
            ElseIf (match.Value.IndexOf("(min)") <> -1) = True Then
                run.XAxisUnit = Run.XAxisUnits.Minutes
            ElseIf (match.Value.IndexOf("(s)") <> -1) = True Then
                run.XAxisUnit = Run.XAxisUnits.Seconds
            ElseIf (match.Value.IndexOf("(days)") <> -1) = True Then
                run.XAxisUnit = Run.XAxisUnits.Days
            Else
                run.XAxisUnit = Run.XAxisUnits.Other
            End If
        End If


        match = Regex.Match(fileContent, "(?<=Plot ylabel\t).*")
        If match.Success Then
            ' The raw label is wrapped, so "RU" becomes "Signal (RU)".
            run.YAxisLabel = String.Format("Signal ({0})", match.Value.Trim)
        End If

        Dim runProperty() As String
        Dim unparsedDate As DateTime
        ' Each "Property<tab>name<tab>value" line becomes a run property. An "Analysis date" that
        ' parses is rewritten as the current culture's short date and time. An "Analysis temp" is
        ' parsed with the detected format and written in the preference format. Other values are
        ' copied unchanged.
        matches = Regex.Matches(fileContent, "(?<=Property\t).*")
        For Each match In matches
            runProperty = match.Value.Split(ControlChars.Tab)
            If runProperty(0).ToLower.Equals("Analysis date".ToLower) Then
                If DateTime.TryParse(runProperty(1).Trim, unparsedDate) Then
                    run.UpdateOrAddPropertyValue(runProperty(0), unparsedDate.ToShortDateString & " " & unparsedDate.ToShortTimeString, True)
                Else
                    run.UpdateOrAddPropertyValue(runProperty(0), runProperty(1).Trim, True)
                End If
            ElseIf runProperty(0).ToLower.Equals("Analysis temp".ToLower) Then
                run.UpdateOrAddPropertyValue(runProperty(0), Double.Parse(runProperty(1), System.Globalization.NumberStyles.Any, _decimalNumberFormat).ToString(_preferences.NumberFormat), True)
            Else
                run.UpdateOrAddPropertyValue(runProperty(0), runProperty(1), True)
            End If
        Next
        Return run
    End Function

    ''' <summary>
    ''' Fixed chart styling: no legend, no zero lines and unscaled fonts, with a 1% grace on both
    ''' axes so curves do not touch the chart edges.
    ''' </summary>
    Private Sub InitiateChart()

        With _chart.GraphPane
            .Title.Text = _run.Filename
            .IsFontsScaled = False
            .Legend.IsVisible = False
            .XAxis.MajorGrid.IsZeroLine = False
            .YAxis.MajorGrid.IsZeroLine = False
            .XAxis.Scale.MinGrace = 0.01
            .XAxis.Scale.MaxGrace = 0.01
            .YAxis.Scale.MinGrace = 0.01
            .YAxis.Scale.MaxGrace = 0.01
        End With
    End Sub

    ''' <summary>
    ''' True when id contains four non-digit characters immediately followed by "04".
    ''' </summary>
    Private Function CheckInstrumentTypeFluo(ByVal id As String) As Boolean
        Dim regex As Regex

        regex = New Regex("\D{4}04")
        Return regex.IsMatch(id)
    End Function

    ''' <summary>
    ''' Returns a clone of _run that holds only the curves from the Tag of each checked row, named
    ''' and described from the text boxes. When Y zero is checked, each curve is shifted so that its
    ''' first point has y = 0; a first y of 120 moves every point by -120. Selection flags are
    ''' cleared, and the result refuses further curve additions.
    ''' </summary>
    Private Function CreateRun() As Run

        Dim curve As Curve
        Dim curves As New ArrayList
        Dim run As Run
        Dim listViewItem As ListViewItem


        run = CType(_run.Clone(), Run)

        run.DisplayName = _nameTextbox.Text
        run.Description = _descriptionTextBox.Text


        For Each listViewItem In _curvesListViewEx.CheckedItems
            curve = CType(listViewItem.Tag, Curve)
            If curve Is Nothing Then
                Throw New Exception("Create Run - Curve not found: " + curve.Name)
            End If
            curve.ZedGraphSelected = False
            If _yZeroCheckBox.Checked Then
                curve.Translation(0, -curve.YArray(0), True)
            End If
            curves.Add(curve)
        Next

        ' Replaces the clone's curves with the checked set, in list view order.
        run.RemoveAllCurves()
        run.AddCurves(curves)

        run.AllowCurveAdd = False

        Return run

    End Function

    ''' <summary>
    ''' Copies run fields into the editable controls; the name box shows DisplayName without any
    ''' extension, so "run1.txt" shows as "run1".
    ''' </summary>
    Private Sub UpdateProperties()
        Dim format As String
        format = ""

        _nameTextbox.Text = System.IO.Path.GetFileNameWithoutExtension(_run.DisplayName) & format
        _descriptionTextBox.Text = _run.Description
        _yAxisUnitTextBox.Text = _run.YAxisLabel
        _xAxisUnitComboBox.SelectedItem = _run.XAxisUnit
        _runPropertyGrid.SelectedObject = _run.GetPropertyCollection(False)
        _runPropertyGrid.Refresh()
    End Sub

    ''' <summary>
    ''' Titles always refresh; curves are rebuilt only when redrawCurves is True, which the
    ''' text-only edits skip.
    ''' </summary>
    Private Sub UpdateChart(ByVal redrawCurves As Boolean)
        _chart.GraphPane.Title.Text = _run.DisplayName
        _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
        _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel
        If redrawCurves Then
            DrawCurves()
        End If
        _chart.Invalidate()
    End Sub

    ''' <summary>
    ''' Rebuilds the chart from the curve list view rows in their current order, so sorting the list
    ''' changes the order of the chart's curve list. Every row's curve is added whatever its check
    ''' state. Event markers and their labels are added only while the events box is checked.
    ''' Clearing GraphObjList also removes the coordinate readout, which is why it is added again.
    ''' </summary>
    Private Sub DrawCurves()
        Dim curve As Curve = Nothing
        Dim myEvent As CurveEvent
        Dim listViewItem As ListViewItem

        _chart.GraphPane.CurveList.Clear()
        _chart.GraphPane.GraphObjList.Clear()
        If Not _coords Is Nothing Then
            _chart.GraphPane.GraphObjList.Add(_coords)
        End If
        For Each listViewItem In _curvesListViewEx.Items
            curve = CType(listViewItem.Tag, Curve)
            _chart.GraphPane.CurveList.Add(curve.ZedGraphCurve)
            If _showCurveEventsCheckBox.Checked Then
                For Each myEvent In curve.CurveEvents
                    _chart.GraphPane.CurveList.Insert(0, myEvent.ZedgraphItem)
                    _chart.GraphPane.GraphObjList.Add(myEvent.ZedgraphItemName)
                Next
            End If
        Next
        If Not curve Is Nothing Then
            _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
            _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel
        End If
    End Sub

    ''' <summary>
    ''' Absolute readout "(x,y)" in the preference number format.
    ''' </summary>
    Private Sub UpdateCoords(ByVal xCoord As Double, ByVal yCoord As Double)
        _coords.Text = String.Format("({0},{1})", xCoord.ToString(_preferences.NumberFormat), yCoord.ToString(_preferences.NumberFormat))
    End Sub

    ''' <summary>
    ''' Relative readout "(x0,y0) : (dx,dy)"; a start at (10,5) with the pointer at (12,8) shows
    ''' "(10,5) : (2,3)".
    ''' </summary>
    Private Sub UpdateCoords(ByVal xBase As Double, ByVal yBase As Double, ByVal relativeX As Double, ByVal relativeY As Double)
        _coords.Text = String.Format("({0},{1}) : ({2},{3})", xBase.ToString(_preferences.NumberFormat), yBase.ToString(_preferences.NumberFormat), relativeX.ToString(_preferences.NumberFormat), relativeY.ToString(_preferences.NumberFormat))
    End Sub

    ''' <summary>
    ''' Zooms out to the full extents and clears the zoom history. With keepZoomStack the existing
    ''' states are copied first and pushed back afterward, and the top one is then popped and
    ''' applied.
    ''' </summary>
    Private Sub ZoomToExtents(ByVal keepZoomStack As Boolean)
        Dim zoomStack As ZoomStateStack = Nothing

        If keepZoomStack Then
            _chart.GraphPane.ZoomStack.Push(_chart.GraphPane, ZoomState.StateType.Zoom)
            zoomStack = _chart.GraphPane.ZoomStack.Clone()
        End If
        _chart.ZoomOutAll(_chart.GraphPane)
        _chart.RestoreScale(_chart.GraphPane)
        _chart.Invalidate()
        _chart.GraphPane.ZoomStack.Clear()

        If keepZoomStack Then
            For i As Integer = 0 To zoomStack.Count - 1
                _chart.GraphPane.ZoomStack.Push(zoomStack.Item(i))
            Next
            _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
        End If
        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' Shows a wait cursor and disables the form while busy; re-enabling also gives focus back to
    ''' the form.
    ''' </summary>
    Private Sub EnableGUI(ByVal enable As Boolean)
        If enable Then
            Cursor = System.Windows.Forms.Cursors.Default
            Enabled = True
            Focus()
        Else
            Cursor = System.Windows.Forms.Cursors.WaitCursor
            Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Keyboard navigation for the curve cell editor. Tab, or Right with the caret at the end of
    ''' the text, moves to the next column or to the Name column of the next row. Left with the
    ''' caret at 0 moves back, wrapping to the last column of the previous row. Up, Down and Return
    ''' keep the column and change the row. Every move first commits the edit through
    ''' EndEditing(True) and stays put if that fails.
    ''' </summary>
    Private Sub _editingControl_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _listViewEditTextbox.KeyDown
        Dim eventHandled As Boolean = True
        Dim listViewItem As ListViewItem
        Dim editedColumn As Integer
        Dim maxIndex As Integer

        Try

            ' True only when exactly Shift or exactly Control is held, which keeps the earlier
            ' selection so rows moved through stay selected; Ctrl and Shift together match neither
            ' and clear it.
            Dim shiftAndOrCtrlPressed As Boolean = (e.Modifiers = Keys.Shift Or e.Modifiers = Keys.Control)
            Dim currentSelectionIndex As Integer
            listViewItem = _curvesListViewEx.LastEditedItem
            editedColumn = _curvesListViewEx.LastEditedSubItem
            maxIndex = _curvesListViewEx.Items.Count
            Dim maxColumn As Integer = listViewItem.SubItems.Count
            currentSelectionIndex = _listViewEditTextbox.SelectionStart
            Select Case e.KeyCode

                Case Keys.Tab
                    If _curvesListViewEx.EndEditing(True) Then
                        If editedColumn < maxColumn - 1 Then
                            _editedColumn = editedColumn + 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, listViewItem, editedColumn + 1)
                        ElseIf listViewItem.Index + 1 < maxIndex Then
                            If Not shiftAndOrCtrlPressed Then
                                _curvesListViewEx.SelectedItems.Clear()
                            End If
                            _curvesListViewEx.Items(listViewItem.Index + 1).Selected = True
                            _editedColumn = _CURVE_NAME_COLUMN
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(listViewItem.Index + 1), _CURVE_NAME_COLUMN)
                        End If
                    End If
                Case Keys.Right
                    ' With text "abc" and the caret at 1 the key moves the caret inside the box;
                    ' with the caret at 3 it moves to another cell.
                    If _listViewEditTextbox.Text.Length > currentSelectionIndex Then
                        eventHandled = False
                    Else
                        If _curvesListViewEx.EndEditing(True) Then
                            If editedColumn < maxColumn - 1 Then
                                _editedColumn = editedColumn + 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, listViewItem, editedColumn + 1)
                            ElseIf listViewItem.Index + 1 < maxIndex Then
                                If Not shiftAndOrCtrlPressed Then
                                    _curvesListViewEx.SelectedItems.Clear()
                                End If
                                _curvesListViewEx.Items(listViewItem.Index + 1).Selected = True
                                _editedColumn = _CURVE_NAME_COLUMN
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(listViewItem.Index + 1), _CURVE_NAME_COLUMN)
                            End If
                        End If
                    End If
                Case Keys.Left
                    If currentSelectionIndex <> 0 Then
                        eventHandled = False
                    Else
                        If _curvesListViewEx.EndEditing(True) Then
                            ' The Include column is never edited, so Left stops at Name before
                            ' wrapping to the previous row.
                            If editedColumn > _CURVE_NAME_COLUMN Then
                                _editedColumn = editedColumn - 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, listViewItem, editedColumn - 1)
                            ElseIf listViewItem.Index > 0 Then
                                If Not shiftAndOrCtrlPressed Then
                                    _curvesListViewEx.SelectedItems.Clear()
                                End If
                                _curvesListViewEx.Items(listViewItem.Index - 1).Selected = True
                                _editedColumn = maxColumn - 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(listViewItem.Index - 1), maxColumn - 1)
                            End If
                        End If
                    End If

                Case Keys.Up
                    If _curvesListViewEx.EndEditing(True) AndAlso listViewItem.Index > 0 Then
                        If Not shiftAndOrCtrlPressed Then
                            _curvesListViewEx.SelectedItems.Clear()
                        End If
                        _curvesListViewEx.Items(listViewItem.Index - 1).Selected = True
                        _editedColumn = editedColumn
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(listViewItem.Index - 1), editedColumn)
                    Else
                        ' At the first row, or when the edit is rejected, focus goes back to the
                        ' list.
                        _curvesListViewEx.Focus()
                    End If
                Case Keys.Return, Keys.Down
                    If _curvesListViewEx.EndEditing(True) AndAlso listViewItem.Index < maxIndex - 1 Then
                        If Not shiftAndOrCtrlPressed Then
                            _curvesListViewEx.SelectedItems.Clear()
                        End If
                        _curvesListViewEx.Items(listViewItem.Index + 1).Selected = True
                        _editedColumn = editedColumn
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(listViewItem.Index + 1), editedColumn)
                    Else
                        _curvesListViewEx.Focus()
                    End If
                Case Else
                    eventHandled = False
            End Select
            e.Handled = eventHandled
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sorting only reorders rows; the chart follows the new order at the next DrawCurves.
    ''' </summary>
    Private Sub _curvesListViewEx_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _curvesListViewEx.ColumnClick
        Try
            _curvesListViewEx.BeginUpdate()
            _listViewColumnSorter.SortListView(_curvesListViewEx, e.Column)
            _curvesListViewEx.EndUpdate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts in-place editing for any clicked cell except the Include check column.
    ''' </summary>
    Private Sub _curvesListViewEx_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _curvesListViewEx.OnSubItemClicked
        Try
            If e.SubItemIndex = _CURVE_INCLUDED_COLUMN Then
                Return
            End If
            _editedColumn = e.SubItemIndex
            _curvesListViewEx.StartEditing(_listViewEditTextbox, e.Item, e.SubItemIndex)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the concentration column is restricted to numeric input.
    ''' </summary>
    Private Sub _listViewEditTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _listViewEditTextbox.TextChanged
        Try
            If _editedColumn = _CURVE_LIGAND_CONCENTRATION_COLUMN Then
                CheckNumericInput(_listViewEditTextbox)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Validates an edited curve cell and writes it to the row's Curve. Unchanged text is ignored.
    ''' A name already used in the run, or a concentration that is not numeric, is refused with a
    ''' message and e.Cancel. A valid concentration is reformatted the same way
    ''' PopulateCurvesListView shows it.
    ''' </summary>
    Private Sub _curvesListViewEx_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _curvesListViewEx.OnSubItemEndEditing
        Dim curve As Curve = Nothing
        Dim value As Double
        Try
            If e.DisplayText.Equals(e.Item.SubItems.Item(e.SubItemIndex).Text) Then
                Return
            End If
            curve = CType(e.Item.Tag, Curve)
            Select Case e.SubItemIndex
                Case _CURVE_NAME_COLUMN
                    ' Keeping the current name never reaches this check, because unchanged text
                    ' returned earlier.
                    If _run.ContainsCurveName(e.DisplayText) Then
                        MsgBox("The curve name must be unique.", MsgBoxStyle.Information, "TraceDrawer")
                        _listViewEditTextbox.Focus()
                        e.Cancel = True
                        Exit Sub
                    End If
                    curve.Name = e.DisplayText
                Case _CURVE_LIGAND_COLUMN
                    curve.Ligand = e.DisplayText
                Case _CURVE_LIGAND_CONCENTRATION_COLUMN
                    If StringToDouble(e.DisplayText, value) Then
                        curve.LigandConcentration = value
                        If value = 0 Then
                            e.DisplayText = value.ToString()
                        Else
                            e.DisplayText = value.ToString(_preferences.NumberFormat & "E00")
                        End If
                    Else
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                        e.Cancel = True
                    End If
                Case _CURVE_TARGET_COLUMN
                    curve.Target = e.DisplayText
                Case Else
                    ' The Include column never gets here, because editing cannot start on it.
                    Throw New Exception("Unknown column")
            End Select
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Highlights a row's curve on the chart as the row is selected or deselected.
    ''' </summary>
    Private Sub _curvesListViewEx_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles _curvesListViewEx.ItemSelectionChanged
        Dim curve As Curve
        Try

            curve = CType(e.Item.Tag, Curve)
            curve.ZedGraphHighlighted = e.IsSelected
            _chart.Invalidate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ItemCheck fires before Checked changes, so visibility comes from e.NewValue. Skipped during
    ''' bulk updates and list population, where the callers set visibility themselves.
    ''' </summary>
    Private Sub _curvesListViewEx_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles _curvesListViewEx.ItemCheck
        Dim curve As Curve
        Try
            If _checkAll OrElse _populatingListView Then Return

            curve = CType(_curvesListViewEx.Items(e.Index).Tag, Curve)
            If e.NewValue = CheckState.Checked Then
                curve.Visible = True
            Else
                curve.Visible = False
            End If
            curve.ZedGraphHighlighted = _curvesListViewEx.SelectedIndices.Contains(e.Index)
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Captures the cell under the last click. "Fill column" is offered only for Ligand,
    ''' Concentration and Target, because Include is a check box and names must be unique.
    ''' </summary>
    Private Sub _curvesChecklistContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curvesChecklistContextMenu.Popup
        Dim listViewItem As ListViewItem = Nothing
        Dim mousePosition As Point
        Try
            mousePosition = _curvesListViewEx.CurrentMouseClickPosition
            _fillColumnSubItem = _curvesListViewEx.GetSubItemAt(mousePosition.X, mousePosition.Y, listViewItem)
            If listViewItem Is Nothing OrElse _fillColumnSubItem = -1 Then
                _fillSeparatorMenuItem.Visible = False
                _fillColumnMenuItem.Visible = False
            Else
                _fillColumnText = listViewItem.SubItems(_fillColumnSubItem).Text
                Select Case _fillColumnSubItem
                    Case _CURVE_INCLUDED_COLUMN, _CURVE_NAME_COLUMN
                        _fillSeparatorMenuItem.Visible = False
                        _fillColumnMenuItem.Visible = False
                    Case Else
                        _fillSeparatorMenuItem.Visible = True
                        _fillColumnMenuItem.Visible = True
                        _fillColumnMenuItem.Text = String.Format("&Fill column with ""{0}""", _fillColumnText)
                End Select
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the captured text through the end-editing handler for every row, so each curve gets
    ''' the value, then writes it into the cells.
    ''' </summary>
    Private Sub _fillColumnMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fillColumnMenuItem.Click
        Dim listViewItem As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()
            For Each listViewItem In _curvesListViewEx.Items
                _curvesListViewEx_OnSubItemEndEditing(sender, New SubItemEndEditingEventArgs(listViewItem, _fillColumnSubItem, _fillColumnText, False))
                listViewItem.SubItems(_fillColumnSubItem).Text = _fillColumnText
            Next
            _curvesListViewEx.EndUpdate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' _checkAll suppresses the per-item ItemCheck work; every curve in the run is hidden and the
    ''' chart refreshes once.
    ''' </summary>
    Private Sub _uncheckAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _uncheckAllMenuItem.Click
        Dim listViewItem As ListViewItem
        Dim curve As Curve
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True

            For Each listViewItem In _curvesListViewEx.Items
                listViewItem.Checked = False
            Next
            For Each curve In _run.Curves
                curve.Visible = False
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as _uncheckAll_Click, but makes every curve visible.
    ''' </summary>
    Private Sub _checkAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _checkAllMenuItem.Click
        Dim listViewItem As ListViewItem
        Dim curve As Curve
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True

            For Each listViewItem In _curvesListViewEx.Items
                listViewItem.Checked = True
            Next
            For Each curve In _run.Curves
                curve.Visible = True
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks and shows only the selected rows, with a single chart refresh.
    ''' </summary>
    Private Sub _checkSelectedMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _checkSelectedMenuItem.Click
        Dim listViewItem As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each listViewItem In _curvesListViewEx.SelectedItems
                listViewItem.Checked = True
                CType(listViewItem.Tag, Curve).Visible = True
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unchecks and hides only the selected rows, with a single chart refresh.
    ''' </summary>
    Private Sub _uncheckSelectedMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _uncheckSelectedMenuItem.Click
        Dim listViewItem As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each listViewItem In _curvesListViewEx.SelectedItems
                listViewItem.Checked = False
                CType(listViewItem.Tag, Curve).Visible = False
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flips each row and sets its curve's visibility to the new state.
    ''' </summary>
    Private Sub _invertCheckStateMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _invertCheckStateMenuItem.Click
        Dim listViewItem As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each listViewItem In _curvesListViewEx.Items
                listViewItem.Checked = Not listViewItem.Checked
                CType(listViewItem.Tag, Curve).Visible = listViewItem.Checked
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shifts the curve along x by minus the offset, so an offset of 5 moves a point at x = 65 to x
    ''' = 60.
    ''' </summary>
    Private Sub SetCurveOffset(ByRef curve As Curve, ByVal offset As Double)
        curve.Translation(-offset, 0, True)
    End Sub

    ''' <summary>
    ''' A double-click undoes one zoom step when the chart is zoomed.
    ''' </summary>
    Private Sub _chart_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.DoubleClick
        Try
            If _chart.GraphPane.IsZoomed Then
                _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
            End If
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Strips ZedGraph's default copy, page setup, print, save image, scale reset and point value
    ''' items, matched by their text, and appends "Zoom to extents". Items are collected first and
    ''' removed after the loop because the collection cannot change during enumeration.
    ''' </summary>
    Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraph.ZedGraphControl, _
        ByVal menu As ContextMenuStrip, ByVal mousePt As System.Drawing.Point, _
        ByVal objState As ZedGraph.ZedGraphControl.ContextMenuObjectState) Handles _chart.ContextMenuBuilder
        Dim menuItem As ToolStripItem
        Dim removeMenuItems As New ArrayList

        Try
            For Each menuItem In menu.Items
                If Not menuItem Is Nothing Then
                    Select Case menuItem.Text
                        Case "Copy"
                            removeMenuItems.Add(menuItem)
                        Case "Page Setup..."
                            removeMenuItems.Add(menuItem)
                        Case "Print..."
                            removeMenuItems.Add(menuItem)
                        Case "Save Image As..."
                            removeMenuItems.Add(menuItem)
                        Case "Set Scale to Default"
                            removeMenuItems.Add(menuItem)
                        Case "Show Point Values"
                            removeMenuItems.Add(menuItem)
                    End Select
                End If
            Next
            For Each menuItem In removeMenuItems
                menu.Items.Remove(menuItem)
            Next
            ' A new item is made each time; assigning it to the WithEvents field moves the Click
            ' handler to it.
            _zoomToExtentsMenuItem = New ToolStripMenuItem("Zoom to extents")
            menu.Items.Add(_zoomToExtentsMenuItem)

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The left button records the start point in data coordinates for the relative readout.
    ''' Returns False, the default for a Function without Return, so ZedGraph still carries out its
    ''' own mouse handling.
    ''' </summary>
    Private Function _chart_MouseDownEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseDownEvent
        Dim mousePosition As PointF = New PointF(e.X, e.Y)
        Dim unitsPerPixel As Double
        Try
            If e.Button = MouseButtons.Left Then
                sender.GraphPane.ReverseTransform(mousePosition, _startX, unitsPerPixel, _startY, unitsPerPixel)
                _relativeCoords = True
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Converts the pointer position to data coordinates and updates the readout, either absolute
    ''' or relative to the mouse-down point; the second and fourth outputs are not used.
    ''' </summary>
    Private Function _chart_MouseMoveEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseMoveEvent
        Dim mousePosition As PointF = New PointF(e.X, e.Y)
        Dim xAtMousePt As Double
        Dim xAtMousePtError As Double
        Dim yAtMousePt As Double
        Dim yAtMousePtError As Double
        Try
            sender.GraphPane.ReverseTransform(mousePosition, xAtMousePt, xAtMousePtError, yAtMousePt, yAtMousePtError)
            If _relativeCoords Then
                UpdateCoords(_startX, _startY, xAtMousePt - _startX, yAtMousePt - _startY)
            Else
                UpdateCoords(xAtMousePt, yAtMousePt)
            End If
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Any button release ends relative mode.
    ''' </summary>
    Private Function _chart_MouseUpEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseUpEvent
        Try
            _relativeCoords = False
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function

    Private Sub _zoomToExtentsMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _zoomToExtentsMenuItem.Click
        ZoomToExtents(False)
    End Sub

    ''' <summary>
    ''' Writes a grid edit back to the run property with the same label, as a string.
    ''' </summary>
    Private Sub _runPropertyGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles _runPropertyGrid.PropertyValueChanged
        Try
            _run.UpdatePropertyValue(e.ChangedItem.Label, CStr(e.ChangedItem.Value))
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The selected item's text is parsed back into the enum; only the titles are refreshed.
    ''' </summary>
    Private Sub _xAxisUnitComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _xAxisUnitComboBox.SelectedIndexChanged
        Try
            If _initiating Then Return
            _run.XAxisUnit = CType(System.Enum.Parse(GetType(Run.XAxisUnits), _xAxisUnitComboBox.SelectedItem.ToString()), Run.XAxisUnits)
            UpdateChart(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the y label when focus leaves the box.
    ''' </summary>
    Private Sub _yAxisUnitTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _yAxisUnitTextBox.Leave
        Try
            _run.YAxisLabel = _yAxisUnitTextBox.Text
            UpdateChart(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _nameTextbox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _nameTextbox.Leave
        Try
            _run.DisplayName = _nameTextbox.Text
            UpdateChart(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the name at once instead of waiting for focus to leave the box.
    ''' </summary>
    Private Sub _nameTextbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _nameTextbox.KeyPress
        'The enter key is pressed.
        If e.KeyChar = ControlChars.Cr Then
            _nameTextbox_Leave(sender, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Removes the selected curves from the run by the name in column 1, then rebuilds the list and
    ''' chart. The source channel curves are untouched, so Update can add the curves again.
    ''' </summary>
    Private Sub _removeSelectedButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _removeSelectedButton.Click
        Dim item As ListViewItem

        Try
            For Each item In _curvesListViewEx.SelectedItems
                _run.RemoveCurve(item.SubItems(1).Text)
            Next
            PopulateCurvesListView()
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the run's curves; the channel curves remain, so Update can rebuild them.
    ''' </summary>
    Private Sub _removeAllButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _removeAllButton.Click
        Try
            _run.RemoveAllCurves()
            PopulateCurvesListView()
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the first help file found beside the executable, trying .pdf, then .html, then .htm. A
    ''' Win32Exception from OpenDocument is taken to mean no program handles that file type, and
    ''' pdfFile picks the message.
    ''' </summary>
    Private Sub _helpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _helpButton.Click
        Dim path As String
        Dim pdfFile As Boolean
        Try

            path = Combine(Application.StartupPath, _HELP_FILE_NAME & ".pdf")
            If File.Exists(path) Then
                pdfFile = True
                OpenDocument(path)
                Exit Sub
            End If

            path = Combine(Application.StartupPath, _HELP_FILE_NAME & ".html")
            If File.Exists(path) Then
                pdfFile = False
                OpenDocument(path)
                Exit Sub
            End If

            path = Combine(Application.StartupPath, _HELP_FILE_NAME & ".htm")
            If File.Exists(path) Then
                pdfFile = False
                OpenDocument(path)
                Exit Sub
            End If

            MsgBox("Unable to find the help file.", MsgBoxStyle.Exclamation, "TraceDrawer")
        Catch e1 As Win32Exception
            If pdfFile Then
                MsgBox("You need a PDF reader to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                MsgBox("You need a html browser to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refuses a run that _runCollection already holds, naming it, and refuses a display name
    ''' already in use. Otherwise it clears offsets and builds the final run from the checked rows.
    ''' CreateRun applies the Y-zero shift itself when that box is checked. Finally it closes with
    ''' OK.
    ''' </summary>
    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim runName As String = Nothing

        Try
            If _runCollection.ContainsRun(_run, runName) Then
                MsgBox("The run has already been added." & vbLf & "It can be found by the name """ & runName & """", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
                Exit Sub
            End If
            If _runCollection.ContainsRunDisplayName(_nameTextbox.Text) Then
                MsgBox("The name has been used." & vbLf & "Please rename the run.", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
                Exit Sub
            End If
            _run.ClearAllCurveOffsets(True, True)
            _run = CreateRun()

            _okButtonClicked = True
            ' Setting DialogResult closes the modal form, so ShowDialog in showDialog returns.
            DialogResult = DialogResult.OK
            Owner.Focus()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes with Cancel, so showDialog returns Nothing.
    ''' </summary>
    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        Try
            _okButtonClicked = False
            DialogResult = DialogResult.Cancel
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the offset column of a channel row can be edited.
    ''' </summary>
    Private Sub _channelListViewEx_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _channelListViewEx.OnSubItemClicked
        Try
            If e.SubItemIndex = _CHANNEL_OFFSET_COLUMN Then
                _editedColumn = e.SubItemIndex
                _channelListViewEx.StartEditing(_channelListviewEditTextBox, e.Item, e.SubItemIndex)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts only numeric offsets, redisplayed in the preference format; a new offset takes
    ''' effect only when Update is clicked.
    ''' </summary>
    Private Sub _channelListViewEx_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _channelListViewEx.OnSubItemEndEditing
        Dim value As Double
        Try
            If e.DisplayText.Equals(e.Item.SubItems.Item(e.SubItemIndex).Text) Then
                Return
            End If
            Select Case e.SubItemIndex
                Case _CHANNEL_OFFSET_COLUMN
                    If StringToDouble(e.DisplayText, value) Then
                        e.DisplayText = value.ToString(_preferences.NumberFormat)
                    Else
                        MsgBox("The offset value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                        e.Cancel = True
                    End If
                Case Else
                    Throw New Exception("Unknown channel column")
            End Select
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Offset editor navigation. Left and Up go to the previous channel row. Tab, Enter, Right and
    ''' Down go to the next. The column never changes. At either end, or when the edit is rejected,
    ''' focus goes back to the list.
    ''' </summary>
    Private Sub _channelListviewEditTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _channelListviewEditTextBox.KeyDown
        Dim eventHandled As Boolean = True
        Dim listViewItem As ListViewItem
        Dim editedColumn As Integer
        Dim maxIndex As Integer

        Try
            Dim currentSelectionIndex As Integer
            listViewItem = _channelListViewEx.LastEditedItem
            editedColumn = _channelListViewEx.LastEditedSubItem
            maxIndex = _channelListViewEx.Items.Count
            Dim maxColumn As Integer = listViewItem.SubItems.Count
            currentSelectionIndex = _channelListviewEditTextBox.SelectionStart
            Select Case e.KeyCode
                Case Keys.Left, Keys.Up
                    If _channelListViewEx.EndEditing(True) AndAlso listViewItem.Index > 0 Then
                        _channelListViewEx.Items(listViewItem.Index - 1).Selected = True
                        _channelListViewEx.StartEditing(_channelListviewEditTextBox, _channelListViewEx.Items(listViewItem.Index - 1), editedColumn)
                    Else
                        _channelListViewEx.Focus()
                    End If
                Case Keys.Tab, Keys.Enter, Keys.Right, Keys.Down
                    If _channelListViewEx.EndEditing(True) AndAlso listViewItem.Index < maxIndex - 1 Then
                        _channelListViewEx.Items(listViewItem.Index + 1).Selected = True
                        _channelListViewEx.StartEditing(_channelListviewEditTextBox, _channelListViewEx.Items(listViewItem.Index + 1), editedColumn)
                    Else
                        _channelListViewEx.Focus()
                    End If
                Case Else
                    eventHandled = False
            End Select
            e.Handled = eventHandled
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every change to the offset editor is checked for numeric input.
    ''' </summary>
    Private Sub _channelListviewEditTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _channelListviewEditTextBox.TextChanged
        Try
            CheckNumericInput(_channelListviewEditTextBox)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds derived curves from the checked channels. With reference "None", each channel curve
    ''' is cloned, shifted by its channel's offset and added, replacing a curve of the same name.
    ''' With a reference channel, each other channel's curve is paired with the reference curve that
    ''' shares its name prefix, both are shifted by their own offsets, and their difference is added
    ''' instead. Curves are only added or replaced here, never removed.
    ''' </summary>
    Private Sub _updateButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _updateButton.Click
        Dim currentChannel As Curve = Nothing
        Dim currentChannelCurve As Curve = Nothing
        Dim temporaryChannelCurve As Curve = Nothing
        Dim refChannelCurve As Curve = Nothing
        Dim temporaryRefChannelCurve As Curve = Nothing
        Dim channelCurves As List(Of Curve)
        Dim differenceCurve As Curve
        Dim channelListViewItem As ListViewItem
        Dim offset As Double
        Dim refOffset As Double
        Dim refChannel As String = ""
        Dim refFound As Boolean

        Try
            If _refChannelComboBox.SelectedIndex > -1 Then
                refChannel = _refChannelComboBox.SelectedItem.ToString
            End If
            For Each channelListViewItem In _channelListViewEx.CheckedItems

                channelCurves = _channelCurves.Item(channelListViewItem.SubItems(_CHANNEL_NAME_COLUMN).Text)

                If refChannel.Equals(_REF_CHANNEL_NONE_NAME) Then ' Add the curves without the reference curve.
                    For Each currentChannel In channelCurves
                        ' Offsets are read back from the displayed text with Double.TryParse in
                        ' the current culture; a failure stops the whole update and opens the
                        ' editor on that offset.
                        If Not Double.TryParse(channelListViewItem.SubItems.Item(_CHANNEL_OFFSET_COLUMN).Text, offset) Then
                            MsgBox("the offset value is not numerical.", MsgBoxStyle.Information, "TraceDrawer")
                            _channelListViewEx.StartEditing(_channelListviewEditTextBox, channelListViewItem, _CHANNEL_OFFSET_COLUMN)
                            Exit Sub
                        End If
                        currentChannelCurve = currentChannel.CloneEx()
                        SetCurveOffset(currentChannelCurve, offset)
                        If _run.ContainsCurveName(currentChannelCurve.Name) Then 'If the channel has been updated
                            _run.RemoveCurve(currentChannelCurve.Name)
                        End If
                        _run.AddCurve(currentChannelCurve)
                    Next
                End If

                ' In this mode the reference channel's own row adds nothing.
                If _refChannelComboBox.SelectedIndex > 0 AndAlso Not refChannel.Equals(channelListViewItem.SubItems(_CHANNEL_NAME_COLUMN).Text) Then
                    For Each currentChannel In channelCurves
                        refFound = False
                        For Each refChannelCurve In _channelCurves(refChannel)
                            ' The prefix is the curve name before its channel name, so "Spot1 Ch2"
                            ' in channel "Ch2" gives "Spot1 ", which reference curve "Spot1 Ch1"
                            ' matches. Curves without a partner are skipped.
                            If refChannelCurve.Name.StartsWith(currentChannel.Name.Substring(0, currentChannel.Name.IndexOf(channelListViewItem.SubItems(_CHANNEL_NAME_COLUMN).Text))) Then
                                refFound = True
                                Exit For
                            End If
                        Next
                        If Not refFound Then Continue For
                        If Not Double.TryParse(channelListViewItem.SubItems.Item(_CHANNEL_OFFSET_COLUMN).Text, offset) Then
                            MsgBox("the offset value is not numerical.", MsgBoxStyle.Information, "TraceDrawer")
                            _channelListViewEx.StartEditing(_channelListviewEditTextBox, channelListViewItem, _CHANNEL_OFFSET_COLUMN)
                            Exit Sub
                        End If
                        ' Finds the reference row by key, which works because
                        ' PopulateCurveSelectionControls set each item's Name to its channel.
                        If Not Double.TryParse(_channelListViewEx.Items.Item(refChannel).SubItems.Item(_CHANNEL_OFFSET_COLUMN).Text, refOffset) Then
                            MsgBox("the offset value is not numerical.", MsgBoxStyle.Information, "TraceDrawer")
                            _channelListViewEx.StartEditing(_channelListviewEditTextBox, channelListViewItem, _CHANNEL_OFFSET_COLUMN)
                            Exit Sub
                        End If
                        currentChannelCurve = currentChannel.CloneEx
                        temporaryRefChannelCurve = refChannelCurve.CloneEx()
                        SetCurveOffset(currentChannelCurve, offset)
                        SetCurveOffset(temporaryRefChannelCurve, refOffset)
                        ' Named "<curve>-<reference channel>", for example "Spot1 Ch2-Ch1", and
                        ' drawn in the channel curve's color.
                        differenceCurve = currentChannelCurve.Subtract(String.Format("{0}-{1}", currentChannelCurve.Name, refChannel), temporaryRefChannelCurve)
                        differenceCurve.ZedGraphColor = currentChannelCurve.ZedGraphColor
                        If _run.ContainsCurveName(differenceCurve.Name) Then 'If the channel has been updated
                            _run.RemoveCurve(differenceCurve.Name)
                        End If
                        _run.AddCurve(differenceCurve)
                    Next
                End If
            Next
            ' Rebuilds the list and chart, then fits the axes to the new curves.
            PopulateCurvesListView()
            UpdateChart(True)
            _chart.AxisChange()

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Events are drawn as part of the curve set, so a full redraw is needed.
    ''' </summary>
    Private Sub _showCurveEventsCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _showCurveEventsCheckBox.CheckedChanged
        Try
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Resets every curve offset; when the box is checked, each curve is then shifted to start at y
    ''' = 0, and the axes are refitted.
    ''' </summary>
    Private Sub _yZeroCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _yZeroCheckBox.CheckedChanged
        Try
            _run.ClearAllCurveOffsets(True, True)
            If _yZeroCheckBox.Checked Then
                _run.SetOffsetAllCurvesZeroStartY()
            End If
            _chart.GraphPane.AxisChange()
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

End Class
