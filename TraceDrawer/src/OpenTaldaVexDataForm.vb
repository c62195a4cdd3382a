Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Globalization
Imports ZedGraph

''' <summary>
''' Form for openeing ligand trap exporttool files (.txt).
''' </summary>
Public Class OpenTaldaVexDataForm
    Inherits System.Windows.Forms.Form

#Region "Constants"
    ''' <summary>
    ''' The name of checked column.
    ''' </summary>
    Private Const _CURVE_INCLUDED As String = "Include"
    ''' <summary>
    ''' The name of the curve name column.
    ''' </summary>
    Private Const _CURVE_NAME As String = "Curve name"
    ''' <summary>
    ''' The name of the ligand column.
    ''' </summary>
    Private Const _CURVE_LIGAND As String = "Ligand"
    ''' <summary>
    ''' The name of the ligand concentration column.
    ''' </summary>
    Private Const _CURVE_LIGAND_CONCENTRATION As String = "Ligand conc.(M)"
    ''' <summary>
    ''' The name of the target column.
    ''' </summary>
    Private Const _CURVE_TARGET As String = "Target"
    ''' <summary>
    ''' The index of included column.
    ''' </summary>
    Private Const _CURVE_INCLUDED_COLUMN As Integer = 0
    ''' <summary>
    ''' The index of the curve name column.
    ''' </summary>
    Private Const _CURVE_NAME_COLUMN As Integer = 1
    ''' <summary>
    ''' The index of the ligand column.
    ''' </summary>
    Private Const _CURVE_LIGAND_COLUMN As Integer = 2
    ''' <summary>
    ''' The index of the ligand concentration column.
    ''' </summary>
    Private Const _CURVE_LIGAND_CONCENTRATION_COLUMN As Integer = 3
    ''' <summary>
    ''' The index of the target column.
    ''' </summary>
    Private Const _CURVE_TARGET_COLUMN As Integer = 4

    Private Const _HELP_FILE_NAME As String = "Open_TaldaVex"
#End Region

#Region "Fields"
    Private _decimalNumberFormat As NumberFormatInfo
    ''' <summary>
    ''' The crypto key.
    ''' </summary>
    Private _cryptoKey(15) As Byte
    ''' <summary>
    ''' The crypto initiation vector.
    ''' </summary>
    Private _cryptoIV(15) As Byte

    ''' <summary>
    ''' The run.
    ''' </summary>
    Private _run As Run
    ''' <summary>
    ''' Flag indicating whether the form is being initiated or not.
    ''' </summary>
    Private _initiating As Boolean
    ''' <summary>
    ''' Flag that indicates when the OK button is pressed.
    ''' </summary>
    Private _okButtonClicked As Boolean = False
    ''' <summary>
    ''' Flag that indicates if the chart is updating.
    ''' </summary>
    Private _updatingChart As Boolean
    ''' <summary>
    ''' Flag that indicates when checking or unchecking everything at once.
    ''' </summary>
    Private _checkAll As Boolean
    ''' <summary>
    ''' Flag that indicates if the listview is being populated.
    ''' </summary>
    Private _populatingListView As Boolean
    ''' <summary>
    ''' The text in the column to fill with value.
    ''' </summary>
    Private _fillColumnText As String
    ''' <summary>
    ''' The subitem index in the column that should be filled.
    ''' </summary>
    Private _fillColumnSubItem As Integer
    ''' <summary>
    ''' The index of the subitem being edited in the listview.
    ''' </summary>
    Private _editedColumn As Integer
    ''' <summary>
    ''' Class used to sort the columns of the listview.
    ''' </summary>
    Private _listViewColumnSorter As New ListViewColumnSorter()
    ''' <summary>
    ''' The progress form instance.
    ''' </summary>
    Private _progressForm As ProgressForm
    Private WithEvents _zoomToExtentsMenuItem As ToolStripMenuItem
    Private _coords As ZedGraph.TextObj
    Private _relativeCoords As Boolean
    Private _startX As Double
    Private _startY As Double
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Creates a new instance of the class.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        _initiating = True

        'The Windows Form Designer requires the following call.
        InitializeComponent()

        _initiating = False
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Call when a new instance of the class is created.
    ''' </summary>
    ''' <param name="parent">The parent form.</param>
    ''' <param name="filename">The filename of the file to open.</param>
    ''' <param name="maximized">True if the form should be open as maximized.</param>
    ''' <returns>The opened run if successfully opened the data otherwise nothing.</returns>
    Public Overloads Function showDialog(ByVal parent As Form, ByVal filename As String, ByVal maximized As Boolean) As Run
        Try
            Me.Icon = parent.Icon

            _cryptoKey(2) = 0
            _cryptoIV(3) = 0
            _cryptoKey(15) = 0
            _cryptoIV(15) = 0

            _progressForm = New ProgressForm("Opening run: " & filename)
            _progressForm.Show(Me)
            _progressForm.ProgressOperation = "Creating data..."

            _run = OpenData(filename)

            If (_run.Curves.Count < 1) Then

                _progressForm.Hide()
                _progressForm.Dispose()

                MessageBox.Show(parent, "The file """ & filename & """ do not contain any recognizable curves.", "TraceDrawer", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)

                Return Nothing

            End If

            Initailize()

            _progressForm.Hide()
            _progressForm.Dispose()

            If maximized Then

                Me.WindowState = FormWindowState.Maximized

            End If

            Me.ShowDialog(parent)

            If _okButtonClicked Then

                Return _run

            Else

                Return Nothing

            End If

        Finally

            If Not _progressForm Is Nothing Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If

        End Try
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Initates the user interface.
    ''' </summary>
    Private Sub Initailize()

        _initiating = True

        Me.Text = "Opening " & _run.FilenameIncludingPath

        _xAxisUnitComboBox.DataSource = System.Enum.GetValues(GetType(Run.XAxisUnits))

        If _run.XAxisLabel = "" Then

            _run.XAxisUnit = Run.XAxisUnits.Minutes
            _xAxisUnitComboBox.Enabled = True

        Else

            _xAxisUnitComboBox.Enabled = False

        End If

        If _run.YAxisLabel = "" Then

            _run.YAxisLabel = "Signal (a.u.)"
            _yAxisUnitTextBox.Enabled = True

        Else

            _yAxisUnitTextBox.Enabled = False

        End If

        UpdateProperties()

        PopulateCurvesListView()

        InitalizeCoords()

        InitiateChart()
        UpdateChart(True)
        _chart.GraphPane.AxisChange()
        _chart.Refresh()

        _initiating = False
    End Sub

    ''' <summary>
    ''' Create the listview columns and sets default settings.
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
    ''' Initialize the text object that shows current coordinates.
    ''' </summary>
    Private Sub InitalizeCoords()

        If _coords Is Nothing Then

            _coords = New TextObj()
            _coords.Tag = "Coord"
            _coords.Text = String.Format("({0},{1})", "0", "0")
            _coords.FontSpec.Border.IsVisible = False
            _coords.FontSpec.Fill.IsVisible = False
            _coords.ZOrder = ZOrder.H_BehindAll
            _coords.Location = New Location(0, 1, CoordType.PaneFraction)
            _coords.Location.AlignH = AlignH.Left
            _coords.Location.AlignV = AlignV.Bottom

        End If

        _chart.GraphPane.GraphObjList.Add(_coords)
    End Sub

    ''' <summary>
    ''' Detects if the input string contain a decimal comma.
    ''' </summary>
    ''' <param name="inData">The data to test.</param>
    ''' <returns>True if the string contains a decimal comma.</returns>
    Private Function ContainsDecimalComma(ByVal inData As String) As Boolean
        Dim regExp As New Regex("(?<x>\d*,+[\dE+-]+)")
        Return regExp.Match(inData).Success
    End Function

    ''' <summary>
    ''' Setup decimal number format according to the input data.
    ''' </summary>
    ''' <param name="inData">The inData that will be tested for decimal comma.</param>
    Private Sub SetupDecimalNumberFormat(ByVal inData As String)

        _decimalNumberFormat = CType(NumberFormatInfo.InvariantInfo.Clone, NumberFormatInfo)

        If ContainsDecimalComma(inData) Then

            SetDecimalCommaNumberFormat()

        End If

    End Sub

    ''' <summary>
    ''' Sets a number format that supports comma as decimal point.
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
    ''' Populates the listview with curves.
    ''' </summary>
    Private Sub PopulateCurvesListView()

        _populatingListView = True

        _curvesListViewEx.BeginUpdate()

        InitializeCurvesListView()

        Dim curveListViewItem As ListViewItem
        Dim listViewSubItems(4) As String
        Dim titleItem As New ColumnHeader()

        Dim currentCurve As Curve
        Dim backgroundColor As Color = _curvesListViewEx.BackColor
        For Each currentCurve In _run.Curves

            'clear the listview item
            curveListViewItem = New ListViewItem("", 0)
            curveListViewItem.UseItemStyleForSubItems = False
            curveListViewItem.Checked = currentCurve.Visible

            curveListViewItem.SubItems(0).BackColor = currentCurve.ZedGraphColor
            curveListViewItem.SubItems.Add(currentCurve.Name)
            curveListViewItem.SubItems.Add(currentCurve.Ligand)
            If currentCurve.LigandConcentration = 0F Then
                curveListViewItem.SubItems.Add(currentCurve.LigandConcentration.ToString())
            Else
                curveListViewItem.SubItems.Add(currentCurve.LigandConcentration.ToString([Global]._preferences.NumberFormat & "E00"))
            End If
            curveListViewItem.SubItems.Add(currentCurve.Target)
            curveListViewItem.Tag = currentCurve

            _curvesListViewEx.Items.Add(curveListViewItem)

        Next


        titleItem.Text = ""
        _curvesListViewEx.Columns.Add(titleItem)
        For Each c As ColumnHeader In _curvesListViewEx.Columns
            c.Width = -2
        Next
        _curvesListViewEx.Columns.Remove(titleItem)

        _curvesListViewEx.EndUpdate()

        _populatingListView = False

    End Sub

    ''' <summary>
    ''' Opens the file and reads the data.
    ''' </summary>
    ''' <param name="filename">The name of the file to open.</param>
    ''' <returns>The created run.</returns>
    Private Function OpenData(ByVal filename As String) As Run
        Dim decryptedData As String

        Dim crypto As New RijndaelManaged

        Try

            crypto.Key = _cryptoKey
            crypto.IV = _cryptoIV

            Using inputStream As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)

                Using decryptStream As CryptoStream = New CryptoStream(inputStream, crypto.CreateDecryptor(), CryptoStreamMode.Read)

                    Using sr As StreamReader = New StreamReader(decryptStream)
                        decryptedData = sr.ReadToEnd()
                    End Using

                End Using

            End Using

            _progressForm.ProgressOperation = "Creating data..."

            Dim openedRun As Run = ParseTDExportToolFile(filename, decryptedData)
            openedRun.UpdatePropertyValue(openedRun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename), openedRun.FilenameIncludingPath)

            Return openedRun

        Catch ex As CryptographicException

            Return New Run

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Adds the curves to a run and gives them an unique name. Also removes all curves empty curves from the collection.
    ''' </summary>
    ''' <param name="targetRun">The run to add curves to.</param>
    ''' <param name="curves">The curves</param>
    Private Sub AddCurvesToRun(ByVal targetRun As Run, ByVal curves As Hashtable)

        For Each currentCurve As Curve In curves.Values

            If currentCurve.NumberOfPoints > 0 Then
                Dim oldName As String = currentCurve.Name
                currentCurve.Name = targetRun.GetUniqueCurveName(oldName)
                targetRun.AddCurve(currentCurve)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Gets the value of the input column.
    ''' </summary>
    ''' <param name="data">The data row to extract value from.</param>
    ''' <param name="index">The index of the column.</param>
    ''' <param name="value">The double value to assign to.</param>
    ''' <returns>True if successfully read the value.</returns>
    Private Function GetColumnValue(ByVal data As String, ByVal index As Integer, ByRef value As Double) As Boolean
        Dim colums() As String = data.Split(vbTab)

        'Test if there is any column for the value
        If index > (colums.Length - 1) Then
            Return False
        End If

        Return Double.TryParse(colums(index), NumberStyles.Float, _decimalNumberFormat, value)
    End Function

    ''' <summary>
    ''' Parse the input file content and assign values to a run.
    ''' </summary>
    ''' <param name="filePath">The file name including path of the file content.</param>
    ''' <param name="fileContent">The file content.</param>
    ''' <returns>A ligand run otherwise nothing.</returns>
    Private Function ParseTDExportToolFile(ByVal filePath As String, ByVal fileContent As String) As Run
        Dim parsedRun As New Run

        parsedRun = CreateLTDxportToolRun(filePath, fileContent)
        parsedRun.AddCurves(CreateTDExportToolCurves(fileContent, parsedRun.ID))

        Return parsedRun

    End Function

    ''' <summary>
    ''' Create ldt curves.
    ''' </summary>
    ''' <param name="fileContent">The ldt file content.</param>
    ''' <param name="runId">The id of the run the curve is associated with.</param>
    Private Function CreateTDExportToolCurves( _
    ByVal fileContent As String, _
    ByVal runId As String) As ArrayList

        Dim curves As New ArrayList
        Dim colors As New ColorRotator
        Dim mc As MatchCollection
        Dim maxIndex As Integer
        Dim curveSection As String
        Dim newCurve As Curve
        Dim symbolRotator As New ColorSymbolRotator

        mc = Regex.Matches(fileContent, "Curve\t\d+")

        If mc.Count = 0 Then

            Return New ArrayList

        End If

        maxIndex = mc.Count - 2

        If maxIndex < 0 Then

            maxIndex = 0

        End If

        _progressForm.ProgressMax = maxIndex

        Dim cIndex As Integer
        For cIndex = 0 To maxIndex

            _progressForm.Progress = cIndex

            If mc.Count > 1 Then

                curveSection = fileContent.Substring(mc(cIndex).Index, mc(cIndex + 1).Index - mc(cIndex).Index)

            Else

                curveSection = fileContent.Substring(mc(cIndex).Index)

            End If

            newCurve = CreateTDExportToolCurve(curveSection, runId)

            If newCurve Is Nothing Then
                Continue For
            End If

            newCurve.ZedGraphColor = colors.GetNextColor

            'set the symbol type
            newCurve.ZedGraphSymbol = symbolRotator.NextSymbol

            curves.Add(newCurve)

        Next

        'Add the last curve
        If mc.Count > 1 Then

            curveSection = fileContent.Substring(mc(cIndex).Index)
            newCurve = CreateTDExportToolCurve(curveSection, runId)

            If Not newCurve Is Nothing Then

                newCurve.ZedGraphColor = colors.GetNextColor

                'set the symbol type
                newCurve.ZedGraphSymbol = symbolRotator.NextSymbol

                curves.Add(newCurve)

            End If

        End If

        Return curves

    End Function

    ''' <summary>
    ''' Create a new ligand trap curve from the input data. If the curve cannot be created from the
    ''' input data nothing is returned.
    ''' </summary>
    ''' <param name="curveSection">The curve raw data.</param>
    ''' <param name="runId">The id of the run the curve is associated with.</param>
    ''' <returns>A curve if it could be created from the input data.</returns>
    Private Function CreateTDExportToolCurve(ByVal curveSection As String, ByVal runId As String) As Curve
        Dim newCurve As Curve
        Dim firstPoint As Boolean
        Dim curveName As String = Nothing
        Dim m As Match
        Dim mc As MatchCollection
        Dim [protected] As Boolean
        Dim curveType As String = "curve"

        firstPoint = True

        'Curve name
        m = Regex.Match(curveSection, "(?<=Curve name\t).*")

        If m.Success Then

            curveName = m.Value.Trim

        End If

        'Curve protected
        m = Regex.Match(curveSection, "(?<=Curve protected\t).*")

        If m.Success Then

            [protected] = Boolean.Parse(m.Value.Trim)

        End If

        'Curve type
        m = Regex.Match(curveSection, "(?<=Curve type\t).*")

        If m.Success Then

            curveType = m.Value.Trim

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

        'Ligand
        m = Regex.Match(curveSection, "(?<=Curve ligand\t).*")

        If m.Success Then

            newCurve.Ligand = m.Value.Trim

        End If

        'Ligand concentration (M)
        m = Regex.Match(curveSection, "(?<=Curve concentration \(M\)\t).*")

        If m.Success Then
            Dim temp As String = m.Value.Trim
            If temp.Length = 0 Then
                newCurve.LigandConcentration = 0
            Else
                newCurve.LigandConcentration = Double.Parse(temp, NumberStyles.Any, _decimalNumberFormat)
            End If
        End If

        'Target
        m = Regex.Match(curveSection, "(?<=Curve target\t).*")

        If m.Success Then

            newCurve.Target = m.Value.Trim

        End If

        'Description
        m = Regex.Match(curveSection, "(?<=Curve description\t).*")

        If m.Success Then

            newCurve.Description = m.Value.Trim

        End If

        'Curve event can be more than one
        mc = Regex.Matches(curveSection, "(?<=Curve event\t).*")
        For Each m In mc

            Dim ev As String() = m.Value.Split(vbTab)
            newCurve.AddCurveEvent(New CurveEvent(ev(1), Double.Parse(ev(0), NumberStyles.Float, _decimalNumberFormat), newCurve), True)

            'because "start" should be sent as curve event the test can only be done if there are others!
            firstPoint = False
        Next

        'Curve data points
        mc = Regex.Matches(curveSection, "(?<x>[,.\dE+-]+)\t(?<y>[,.\dE+-]+)")

        For Each m In mc
            Dim x, y As Double

            x = Double.Parse(m.Groups("x").Value, NumberStyles.Float, _decimalNumberFormat)
            y = Double.Parse(m.Groups("y").Value, NumberStyles.Float, _decimalNumberFormat)

            newCurve.AppendDataPoint(x, y)

            If firstPoint Then
                newCurve.AddCurveEvent(New CurveEvent("Start", x, newCurve))
                firstPoint = False
            End If
        Next


        Return newCurve

    End Function

    ''' <summary>
    ''' Creates a Ligand Trap export tool run by reading the input data.
    ''' </summary>
    ''' <param name="filePath">The path to the data.</param>
    ''' <param name="fileContent">The raw data to parse.</param>
    ''' <returns>The exporttool run.</returns>
    Private Function CreateLTDxportToolRun(ByVal filePath As String, ByVal fileContent As String) As Run
        Dim toolRun As Run = Nothing
        Dim m As Match, mc As MatchCollection
        Dim startIndex, endIndex As Integer
        Dim fileContentTrimmed As String

        startIndex = fileContent.IndexOf("X" & vbTab & "Y")
        startIndex = startIndex + ("X" & vbTab & "Y" & vbLf).Length
        mc = Regex.Matches(fileContent, "Curve\t\d+")
        If mc.Count > 1 Then

            endIndex = mc.Item(1).Index
            fileContentTrimmed = fileContent.Substring(startIndex, endIndex - startIndex)

        Else

            fileContentTrimmed = fileContent.Substring(startIndex)

        End If

        SetupDecimalNumberFormat(fileContentTrimmed)

        toolRun = New Run(filePath, True, [Global]._preferences.ChartFontInfoClone, [Global]._preferences.ChartAxisInfoClone)

        'The original file
        m = Regex.Match(fileContent, "(?<=Result filename\t).*")

        If m.Success Then

            toolRun.AddProperty(New CustomProperty("Source file", m.Value.Trim(), True))

        End If

        'The run name
        m = Regex.Match(fileContent, "(?<=Plot name\t).*")

        If m.Success Then

            toolRun.DisplayName = m.Value.Trim

        End If

        'The xlabel
        m = Regex.Match(fileContent, "(?<=Plot xlabel\t).*")

        If m.Success Then

            toolRun.XAxisLabel = m.Value.Trim

            If m.Value.IndexOf("(h)") <> -1 Then

                toolRun.XAxisUnit = Run.XAxisUnits.Hours

            ElseIf m.Value.IndexOf("(min)") <> -1 Then

                toolRun.XAxisUnit = Run.XAxisUnits.Minutes

            ElseIf m.Value.IndexOf("(s)") <> -1 Then

                toolRun.XAxisUnit = Run.XAxisUnits.Seconds

            ElseIf m.Value.IndexOf("(days)") <> -1 Then

                toolRun.XAxisUnit = Run.XAxisUnits.Days

            Else

                toolRun.XAxisUnit = Run.XAxisUnits.Other

            End If

        End If

        'The xlabel (new version)
        m = Regex.Match(fileContent, "(TimeFromStart).*")
        If m.Success Then
            toolRun.XAxisLabel = m.Value.Trim
            If m.Value.IndexOf("(h)") <> -1 Then
                toolRun.XAxisUnit = Run.XAxisUnits.Hours
            ElseIf m.Value.IndexOf("(min)") <> -1 Then
                toolRun.XAxisUnit = Run.XAxisUnits.Minutes
            ElseIf m.Value.IndexOf("(s)") <> -1 Then
                toolRun.XAxisUnit = Run.XAxisUnits.Seconds
            ElseIf m.Value.IndexOf("(days)") <> -1 Then
                toolRun.XAxisUnit = Run.XAxisUnits.Days
            Else
                toolRun.XAxisUnit = Run.XAxisUnits.Other
            End If
        End If



        'The ylabel
        m = Regex.Match(fileContent, "(?<=Plot ylabel\t).*")

        If m.Success Then

            toolRun.YAxisLabel = String.Format("Signal ({0})", m.Value.Trim)

        End If

        'Saved properties
        mc = Regex.Matches(fileContent, "(?<=Property\t).*")
        Dim splittedProperty() As String
        For Each m In mc

            splittedProperty = m.Value.Split(vbTab)

            If splittedProperty(0).ToLower.Equals("Analysis date".ToLower) Then
                Dim d As Date


                If Date.TryParse(splittedProperty(1).Trim, d) = True Then
                    toolRun.UpdateOrAddPropertyValue(splittedProperty(0), d.ToShortDateString & " " & d.ToShortTimeString, True)
                Else
                    toolRun.UpdateOrAddPropertyValue(splittedProperty(0), splittedProperty(1).Trim, True)
                End If

            ElseIf splittedProperty(0).ToLower.Equals("Analysis temp".ToLower) Then
                toolRun.UpdateOrAddPropertyValue(splittedProperty(0), Double.Parse(splittedProperty(1), NumberStyles.Any, _decimalNumberFormat).ToString([Global]._preferences.NumberFormat), True)
            Else

                toolRun.UpdateOrAddPropertyValue(splittedProperty(0), splittedProperty(1), True)

            End If


        Next
        Return toolRun
    End Function

    ''' <summary>
    ''' Initiate the chart.
    ''' </summary>
    Private Sub InitiateChart()

        _chart.GraphPane.Title.Text = _run.Filename
        _chart.GraphPane.IsFontsScaled = False
        _chart.GraphPane.Legend.IsVisible = False

        _chart.GraphPane.XAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.YAxis.MajorGrid.IsZeroLine = False

        'add the scaling
        _chart.GraphPane.XAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.XAxis.Scale.MaxGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MaxGrace = 0.01

    End Sub

    ''' <summary>
    ''' Checks if the instrument is a fluo instrument based on the input id.
    ''' </summary>
    ''' <param name="id">The id to test.</param>
    ''' <returns>True if the id is a id for a fluo instrument.</returns>
    Private Function CheckInstrumentTypeFluo(ByVal id As String) As Boolean
        Dim regx As New Regex("\D{4}04")
        Return regx.IsMatch(id)
    End Function

    ''' <summary>
    ''' Creates a new ligand trap run.
    ''' </summary>
    ''' <returns>The created run.</returns>
    Private Function CreateRun() As Run
        Dim curves As New ArrayList
        Dim newRun As Run
        Dim curveListViewItem As ListViewItem
        Dim checkedCurve As Curve


        newRun = CType(_run.Clone, Run)

        newRun.DisplayName = _nameTextbox.Text

        newRun.Description = _descriptionTextBox.Text


        'Find checked curves
        For Each curveListViewItem In _curvesListViewEx.CheckedItems
            checkedCurve = DirectCast(curveListViewItem.Tag, Curve)

            If checkedCurve Is Nothing Then
                Throw New Exception("Create Run - Curve not found: " & checkedCurve.Name)
            End If

            checkedCurve.ZedGraphSelected = False
            'Handle start offset 
            If _xZeroCheckBox.Checked And _yZeroCheckBox.Checked Then
                checkedCurve.Translation(-checkedCurve.XArray(0), -checkedCurve.YArray(0), True)
            ElseIf _xZeroCheckBox.Checked Then
                checkedCurve.Translation(-checkedCurve.XArray(0), 0, True)
            ElseIf _yZeroCheckBox.Checked Then
                checkedCurve.Translation(0.0, -checkedCurve.YArray(0), True)
            End If


            curves.Add(checkedCurve)
        Next
        'remove all curves
        newRun.RemoveAllCurves()

        'add checked curves
        newRun.AddCurves(curves)

        newRun.AllowCurveAdd = False

        Return newRun
    End Function

    ''' <summary>
    ''' Update the properties.
    ''' </summary>
    Private Sub UpdateProperties()
        Dim extension As String = ""

        _nameTextbox.Text = (Path.GetFileNameWithoutExtension(_run.DisplayName) & extension)
        _descriptionTextBox.Text = _run.Description
        _yAxisUnitTextBox.Text = _run.YAxisLabel

        _xAxisUnitComboBox.SelectedItem = _run.XAxisUnit

        _runPropertyGrid.SelectedObject = _run.GetPropertyCollection(False)
        _runPropertyGrid.Refresh()

    End Sub

    ''' <summary>
    ''' Updates the chart.
    ''' </summary>
    ''' <param name="redrawCurves">True if the curves should be redrawn.</param>
    Private Sub UpdateChart(ByVal redrawCurves As Boolean)
        _chart.GraphPane.Title.Text = _run.DisplayName
        _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
        _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel

        If redrawCurves Then
            DrawCurves()
        End If

        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' Draws the curves.
    ''' </summary>
    Private Sub DrawCurves()
        Dim c As Curve = Nothing
        Dim ce As CurveEvent

        _chart.GraphPane.CurveList.Clear()
        _chart.GraphPane.GraphObjList.Clear()
        If Not _coords Is Nothing Then
            _chart.GraphPane.GraphObjList.Add(_coords)
        End If

        For Each item As ListViewItem In _curvesListViewEx.Items
            c = CType(item.Tag, Curve)
            _chart.GraphPane.CurveList.Add(c.ZedGraphCurve)

            If _showCurveEventsCheckBox.Checked Then
                For Each ce In c.CurveEvents
                    _chart.GraphPane.CurveList.Insert(0, ce.ZedgraphItem)
                    _chart.GraphPane.GraphObjList.Add(ce.ZedgraphItemName)
                Next
            End If
        Next

        If Not c Is Nothing Then
            _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
            _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel
        End If
    End Sub

    ''' <summary>
    ''' Update the coords text field.
    ''' </summary>
    ''' <param name="xCoord">The x coord.</param>
    ''' <param name="yCoord">The y coord.</param>
    Private Sub UpdateCoords(ByVal xCoord As Double, ByVal yCoord As Double)
        _coords.Text = String.Format("({0},{1})", xCoord.ToString([Global]._preferences.NumberFormat), yCoord.ToString([Global]._preferences.NumberFormat))
    End Sub

    ''' <summary>
    ''' Updates the coords text field.
    ''' </summary>
    ''' <param name="xBase">The x coord that is used as base for relative coords.</param>
    ''' <param name="yBase">The y coord that is used as base for relative coords.</param>
    ''' <param name="relativeX">The relative x coord.</param>
    ''' <param name="relativeY">The realtive y coord.</param>
    Private Sub UpdateCoords(ByVal xBase As Double, ByVal yBase As Double, ByVal relativeX As Double, ByVal relativeY As Double)
        _coords.Text = String.Format("({0},{1}) : ({2},{3})", xBase.ToString([Global]._preferences.NumberFormat), yBase.ToString([Global]._preferences.NumberFormat), relativeX.ToString([Global]._preferences.NumberFormat), relativeY.ToString([Global]._preferences.NumberFormat))
    End Sub

    ''' <summary>
    ''' Zoom to extent of the graph.
    ''' </summary>
    ''' <param name="keepZoomStack">True if the current zoomstack should be kept.</param>
    Private Sub ZoomToExtents(ByVal keepZoomStack As Boolean)
        Dim savedZoomStack As ZoomStateStack = Nothing

        If keepZoomStack Then
            _chart.GraphPane.ZoomStack.Push(_chart.GraphPane, ZoomState.StateType.Zoom)
            savedZoomStack = _chart.GraphPane.ZoomStack.Clone()
        End If

        _chart.ZoomOutAll(_chart.GraphPane)
        _chart.RestoreScale(_chart.GraphPane)
        _chart.Invalidate()
        _chart.GraphPane.ZoomStack.Clear()

        If keepZoomStack Then
            For i As Integer = 0 To savedZoomStack.Count - 1
                _chart.GraphPane.ZoomStack.Push(savedZoomStack(i))
            Next
            _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
        End If

        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' Enables the user interface.
    ''' </summary>
    ''' <param name="enable">True if the GUI should be enabled.</param>
    Private Sub EnableGUI(ByVal enable As Boolean)
        If enable Then
            Me.Cursor = Cursors.Default
            Me.Enabled = True
            Me.Focus()
        Else

            Me.Cursor = Cursors.WaitCursor
            Me.Enabled = False
        End If
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' Handles key events that effect the listview while editing items.
    ''' </summary>
    Private Sub _editingControl_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles _listViewEditTextbox.KeyDown
        Dim lastItem As ListViewItem
        Dim lastSubItem, itemCount, subItemCount, selectedTextLength As Integer
        Dim consumed As Boolean = True

        Try
            Dim shiftCtrlPressed As Boolean = e.Modifiers = Keys.Shift Or e.Modifiers = Keys.Control

            lastItem = _curvesListViewEx.LastEditedItem
            lastSubItem = _curvesListViewEx.LastEditedSubItem

            itemCount = _curvesListViewEx.Items.Count
            subItemCount = lastItem.SubItems.Count

            selectedTextLength = _listViewEditTextbox.SelectionStart


            Select Case e.KeyCode
                Case Keys.Tab

                    If (_curvesListViewEx.EndEditing(True)) Then

                        If (lastSubItem < (subItemCount - 1)) Then

                            _editedColumn = lastSubItem + 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, lastItem, lastSubItem + 1)

                        ElseIf ((lastItem.Index + 1) < itemCount) Then

                            If Not shiftCtrlPressed Then
                                _curvesListViewEx.SelectedItems.Clear()
                            End If

                            _curvesListViewEx.Items(lastItem.Index + 1).Selected = True
                            _editedColumn = 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(lastItem.Index + 1), 1)

                        End If

                    End If

                Case Keys.Right
                    'Process keyboard navigation only if we are at the end of the text.
                    If (_listViewEditTextbox.Text.Length > selectedTextLength) Then
                        consumed = False
                    ElseIf (_curvesListViewEx.EndEditing(True)) Then

                        If (lastSubItem < (subItemCount - 1)) Then

                            _editedColumn = lastSubItem + 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, lastItem, lastSubItem + 1)

                        ElseIf ((lastItem.Index + 1) < itemCount) Then

                            If Not shiftCtrlPressed Then
                                _curvesListViewEx.SelectedItems.Clear()
                            End If

                            _curvesListViewEx.Items(lastItem.Index + 1).Selected = True
                            _editedColumn = 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(lastItem.Index + 1), 1)

                        End If

                    End If

                Case Keys.Left
                    'Process keyboard navigation only if we are at the beginning of the text.
                    If (selectedTextLength <> 0) Then
                        consumed = False
                    ElseIf (_curvesListViewEx.EndEditing(True)) Then

                        If (lastSubItem > 1) Then

                            _editedColumn = lastSubItem - 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, lastItem, lastSubItem - 1)

                        ElseIf (lastItem.Index > 0) Then

                            If Not shiftCtrlPressed Then
                                _curvesListViewEx.SelectedItems.Clear()
                            End If

                            _curvesListViewEx.Items(lastItem.Index - 1).Selected = True
                            _editedColumn = subItemCount - 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(lastItem.Index - 1), subItemCount - 1)

                        End If

                    End If

                Case Keys.Up

                    If _curvesListViewEx.EndEditing(True) AndAlso (lastItem.Index > 0) Then

                        If Not shiftCtrlPressed Then
                            _curvesListViewEx.SelectedItems.Clear()
                        End If

                        _curvesListViewEx.Items(lastItem.Index - 1).Selected = True
                        _editedColumn = lastSubItem
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(lastItem.Index - 1), lastSubItem)

                    Else
                        _curvesListViewEx.Focus()
                    End If

                Case Keys.Down, Keys.Enter

                    If _curvesListViewEx.EndEditing(True) AndAlso (lastItem.Index < (itemCount - 1)) Then

                        If Not shiftCtrlPressed Then
                            _curvesListViewEx.SelectedItems.Clear()
                        End If

                        _curvesListViewEx.Items(lastItem.Index + 1).Selected = True
                        _editedColumn = lastSubItem
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(lastItem.Index + 1), lastSubItem)

                    Else
                        _curvesListViewEx.Focus()
                    End If

                Case Else
                    consumed = False

            End Select

            e.Handled = consumed

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles columsn click of the listview.
    ''' </summary>
    Private Sub _curvesListViewEx_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _curvesListViewEx.ColumnClick
        Try

            _curvesListViewEx.BeginUpdate()
            _listViewColumnSorter.SortListView(_curvesListViewEx, e.Column)
            _curvesListViewEx.EndUpdate()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles subitem clicking in the listview.
    ''' </summary>
    Private Sub _curvesListViewEx_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _curvesListViewEx.OnSubItemClicked
        Try

            If (e.SubItemIndex <> 0) Then
                _editedColumn = e.SubItemIndex
                _curvesListViewEx.StartEditing(_listViewEditTextbox, e.Item, e.SubItemIndex)
            End If


        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles editing text change in the textbox.
    ''' </summary>
    Private Sub _listViewEditTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _listViewEditTextbox.TextChanged
        Try

            If (_editedColumn = _CURVE_LIGAND_CONCENTRATION_COLUMN) Then
                [Global].CheckNumericInput(_listViewEditTextbox)
            End If

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles editing state changes in the listview.
    ''' </summary>
    Private Sub _curvesListViewEx_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _curvesListViewEx.OnSubItemEndEditing
        Dim doValue As Double
        Dim editedCurve As Curve

        Try

            If (e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text)) Then
                Return
            End If

            editedCurve = DirectCast(e.Item.Tag, Curve)

            Select Case e.SubItemIndex
                Case _CURVE_NAME_COLUMN
                    If (_run.ContainsCurveName(e.DisplayText)) Then
                        MsgBox("The curve name must be unique.", MsgBoxStyle.Information, "TraceDrawer")

                        _listViewEditTextbox.Focus()
                        e.Cancel = True
                    Else
                        editedCurve.Name = e.DisplayText
                    End If
                Case _CURVE_LIGAND_COLUMN
                    editedCurve.Ligand = e.DisplayText
                Case _CURVE_LIGAND_CONCENTRATION_COLUMN

                    If ([Global].StringToDouble(e.DisplayText, doValue)) Then
                        editedCurve.LigandConcentration = doValue
                        If (doValue = 0F) Then
                            e.DisplayText = doValue.ToString()
                        Else
                            e.DisplayText = doValue.ToString([Global]._preferences.NumberFormat & "E00")
                        End If
                    Else
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")

                        e.Cancel = True
                    End If

                Case _CURVE_TARGET_COLUMN
                    editedCurve.Target = e.DisplayText
                Case Else
                    Throw New Exception("Unknown column")
            End Select


        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles selection changes in the listview.
    ''' </summary>
    Private Sub _curvesListViewEx_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles _curvesListViewEx.ItemSelectionChanged
        Try

            Dim selectedCurve As Curve = CType(e.Item.Tag, Curve)

            selectedCurve.ZedGraphHighlighted = e.IsSelected

            _chart.Invalidate()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles checking changes in the listview.
    ''' </summary>
    Private Sub _curvesListViewEx_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles _curvesListViewEx.ItemCheck
        Try
            If _checkAll Or _populatingListView Then
                Return
            End If

            Dim checkedCurve As Curve = CType(_curvesListViewEx.Items(e.Index).Tag, Curve)

            If e.NewValue = CheckState.Checked Then

                checkedCurve.Visible = True

            Else

                checkedCurve.Visible = False

            End If

            checkedCurve.ZedGraphHighlighted = _curvesListViewEx.SelectedIndices.Contains(e.Index)

            _chart.Refresh()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles popup of the context menu for the curves checklist.
    ''' </summary>
    Private Sub _curvesChecklistContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curvesChecklistContextMenu.Popup
        Dim subItem As ListViewItem = Nothing

        Try

            Dim p As Point = _curvesListViewEx.CurrentMouseClickPosition

            _fillColumnSubItem = _curvesListViewEx.GetSubItemAt(p.X, p.Y, subItem)

            If (subItem Is Nothing) OrElse (_fillColumnSubItem = -1) Then
                _fillSeparatorMenuItem.Visible = False
                _fillColumnMenuItem.Visible = False
                Return
            End If

            _fillColumnText = subItem.SubItems(_fillColumnSubItem).Text

            If (_fillColumnSubItem <> 0) AndAlso (_fillColumnSubItem <> 1) Then

                _fillSeparatorMenuItem.Visible = True
                _fillColumnMenuItem.Visible = True

                _fillColumnMenuItem.Text = String.Format("&Fill column with ""{0}""", _fillColumnText)

                Return
            End If

            _fillSeparatorMenuItem.Visible = False
            _fillColumnMenuItem.Visible = False


        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles fill column click in the context menu.
    ''' </summary>
    Private Sub _fillColumnMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fillColumnMenuItem.Click
        Try

            _curvesListViewEx.BeginUpdate()
            For Each subItem As ListViewItem In _curvesListViewEx.Items
                Dim args As New SubItemEndEditingEventArgs(subItem, _fillColumnSubItem, _fillColumnText, False)
                _curvesListViewEx_OnSubItemEndEditing(sender, args)
                If Not args.Cancel Then
                    subItem.SubItems(_fillColumnSubItem).Text = args.DisplayText
                End If
            Next
            _curvesListViewEx.EndUpdate()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles uncheck all click in the context menu.
    ''' </summary>
    Private Sub _uncheckAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _uncheckAllMenuItem.Click
        Try

            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item As ListViewItem In _curvesListViewEx.Items
                item.Checked = False
            Next

            For Each c As Curve In _run.Curves
                c.Visible = False
            Next

            _checkAll = False
            _curvesListViewEx.EndUpdate()

            _chart.Refresh()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles check all click in the context menu.
    ''' </summary>
    Private Sub _checkAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _checkAllMenuItem.Click
        Try

            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item As ListViewItem In _curvesListViewEx.Items
                item.Checked = True
            Next

            For Each c As Curve In _run.Curves
                c.Visible = True
            Next

            _checkAll = False
            _curvesListViewEx.EndUpdate()

            _chart.Refresh()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles check selected click
    ''' </summary>
    Private Sub _checkSelectedMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _checkSelectedMenuItem.Click
        Try

            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item As ListViewItem In _curvesListViewEx.SelectedItems
                item.Checked = True

                Dim c As Curve = CType(item.Tag, Curve)
                c.Visible = True
            Next

            _checkAll = False
            _curvesListViewEx.EndUpdate()

            _chart.Refresh()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles uncheck selected click in the context menu.
    ''' </summary>
    Private Sub _uncheckSelectedMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _uncheckSelectedMenuItem.Click
        Try

            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item As ListViewItem In _curvesListViewEx.SelectedItems
                item.Checked = False

                Dim c As Curve = CType(item.Tag, Curve)
                c.Visible = False
            Next

            _checkAll = False
            _curvesListViewEx.EndUpdate()

            _chart.Refresh()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles invert check state click.
    ''' </summary>
    Private Sub _invertCheckStateMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _invertCheckStateMenuItem.Click
        Try

            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item As ListViewItem In _curvesListViewEx.Items

                item.Checked = Not item.Checked

                Dim c As Curve = CType(item.Tag, Curve)
                c.Visible = item.Checked
            Next

            _checkAll = False
            _curvesListViewEx.EndUpdate()

            _chart.Refresh()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles double clicks on the chart.
    ''' </summary>
    Private Sub _chart_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.DoubleClick
        Try
            If _chart.GraphPane.IsZoomed Then
                _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
            End If

            _chart.Refresh()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Updates the context menu.
    ''' </summary>
    Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraphControl, ByVal chartMenu As ContextMenuStrip, ByVal mousePt As System.Drawing.Point, ByVal objState As ZedGraphControl.ContextMenuObjectState) Handles _chart.ContextMenuBuilder
        Dim item As ToolStripItem
        Dim menuText As String
        Dim removeMenuItems As New ArrayList

        Try

            For Each item In chartMenu.Items

                If Not item Is Nothing Then
                    menuText = item.Text
                    Select Case menuText
                        Case "Copy"
                            removeMenuItems.Add(item)
                        Case "Page Setup..."
                            removeMenuItems.Add(item)
                        Case "Print..."
                            removeMenuItems.Add(item)
                        Case "Save Image As..."
                            removeMenuItems.Add(item)
                        Case "Set Scale to Default"
                            removeMenuItems.Add(item)
                        Case "Show Point Values"
                            removeMenuItems.Add(item)
                        Case Else

                    End Select
                End If
            Next

            For Each item In removeMenuItems
                chartMenu.Items.Remove(item)
            Next

            _zoomToExtentsMenuItem = New ToolStripMenuItem("Zoom to extents")
            chartMenu.Items.Add(_zoomToExtentsMenuItem)

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Updates the coordinate display text object.
    ''' </summary>
    Private Function _chart_MouseDownEvent(ByVal sender As ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseDownEvent
        Dim reverseCoordX, reverseCoordY As Double
        Dim startPoint As System.Drawing.PointF

        startPoint = New PointF(CType(e.X, Single), CType(e.Y, Single))

        Try

            If e.Button = MouseButtons.Left Then

                sender.GraphPane.ReverseTransform(startPoint, _startX, reverseCoordX, _startY, reverseCoordY)
                _relativeCoords = True

            End If

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Function

    ''' <summary>
    ''' Update the relative coordinates display text object.
    ''' </summary>
    Private Function _chart_MouseMoveEvent(ByVal sender As ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseMoveEvent
        Dim reverseCoordX, reverseCoordX2, reverseCoordY, reverseCoordY2 As Double
        Dim currentLocation As System.Drawing.PointF

        currentLocation = New PointF(CType(e.X, Single), CType(e.Y, Single))

        Try

            sender.GraphPane.ReverseTransform(currentLocation, reverseCoordX, reverseCoordX2, reverseCoordY, reverseCoordY2)

            If _relativeCoords Then
                UpdateCoords(_startX, _startY, reverseCoordX - _startX, reverseCoordY - _startY)
            Else
                UpdateCoords(reverseCoordX, reverseCoordY)
            End If

            _chart.Refresh()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Function

    ''' <summary>
    ''' Handles mouse uo events.
    ''' </summary>
    Private Function _chart_MouseUpEvent(ByVal sender As ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseUpEvent
        Try

            _relativeCoords = False

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Function


    Private Sub _zoomToExtentsMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _zoomToExtentsMenuItem.Click
        ZoomToExtents(False)
    End Sub

    ''' <summary>
    ''' Handles the property values change and updates the run.
    ''' </summary>
    Private Sub _runPropertyGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles _runPropertyGrid.PropertyValueChanged
        Try

            _run.UpdatePropertyValue(e.ChangedItem.Label, CStr(e.ChangedItem.Value))

        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles x axis unit change in the properties.
    ''' </summary>
    Private Sub _xAxisUnitComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _xAxisUnitComboBox.SelectedIndexChanged
        Try

            If _initiating Then
                Return
            End If

            _run.XAxisUnit = CType([Enum].Parse(GetType(Run.XAxisUnits), _xAxisUnitComboBox.SelectedItem.ToString()), Run.XAxisUnits)
            UpdateChart(False)

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles y axis unit leave in the properties.
    ''' </summary>
    Private Sub _yAxisUnitTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _yAxisUnitTextBox.Leave
        Try

            _run.YAxisLabel = _yAxisUnitTextBox.Text
            UpdateChart(False)

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles leave event on the name text box.
    ''' </summary>
    Private Sub _nameTextbox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _nameTextbox.Leave
        Try

            _run.DisplayName = _nameTextbox.Text
            UpdateChart(False)

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles key presses in the name text box.
    ''' </summary>
    Private Sub _nameTextbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _nameTextbox.KeyPress
        If e.KeyChar = ControlChars.Cr Then
            _nameTextbox_Leave(sender, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Handles help button.
    ''' </summary>
    Private Sub _helpButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _helpButton.Click
        Dim helpFile As String
        Dim isPdf As Boolean
        Try
            helpFile = Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".pdf")

            If File.Exists(helpFile) Then
                isPdf = True
                OpenDocument(helpFile)
                Return
            End If

            helpFile = Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".html")

            If File.Exists(helpFile) Then
                isPdf = False
                OpenDocument(helpFile)
                Return
            End If

            helpFile = Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".htm")

            If File.Exists(helpFile) Then
                isPdf = False
                OpenDocument(helpFile)
                Return
            End If

            MsgBox("Unable to find the help file.", MsgBoxStyle.Exclamation, "TraceDrawer")

        Catch ex As System.ComponentModel.Win32Exception

            If isPdf Then
                MsgBox("You need a PDF reader to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                MsgBox("You need a html browser to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            End If

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles OK button click.
    ''' </summary>
    Private Sub _okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim existingName As String = Nothing

        Try

            If [Global]._runCollection.ContainsRun(_run, existingName) Then

                MsgBox("The run has already been added." & ControlChars.Lf & "It can be found by the name """ & existingName & """", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()

                Return

            ElseIf ([Global]._runCollection.ContainsRunDisplayName(_nameTextbox.Text)) Then

                MsgBox("The name has been used." & ControlChars.Lf & "Please rename the run.", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()

                Return

            End If

            _run.ClearAllCurveOffsets(True, True)
            _run = CreateRun()
            _okButtonClicked = True

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Owner.Focus()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles cancel button click.
    ''' </summary>
    Private Sub _cancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        Try

            _okButtonClicked = False
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles show curve events checked changed.
    ''' </summary>
    Private Sub _showCurveEventsCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _showCurveEventsCheckBox.CheckedChanged
        Try

            UpdateChart(True)

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Handles x and y zero changes.
    ''' </summary>
    Private Sub _xZeroCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _yZeroCheckBox.CheckedChanged, _xZeroCheckBox.CheckedChanged
        Try
            _run.ClearAllCurveOffsets(True, True)
            If _xZeroCheckBox.Checked Then
                _run.SetOffsetAllCurvesZeroStartX()
            End If
            If _yZeroCheckBox.Checked Then
                _run.SetOffsetAllCurvesZeroStartY()
            End If

            _chart.GraphPane.AxisChange()
            _chart.Refresh()

        Catch ex As Exception

            [Global].OnException(ex)

        End Try
    End Sub

#End Region

End Class
