Imports System.Xml

''' <summary>
''' Interaction-map evaluation tool held as an overlay: a ka-by-kd grid of map values, peak groups
''' carved out of that grid, and simulated binding curves for each group and raw curve, all reported
''' through the evaluation-tool interface and saved to and loaded from XML.
''' </summary>
<Serializable()> _
Public Class InteractionMapTool
    Inherits Overlay

    Implements IEvaluationTool

#Region "Declarations"

    ''' <summary>
    ''' Returned by ClassName and written as the ClassName attribute of the saved Evaluation
    ''' element.
    ''' </summary>
    Friend Const CLASS_NAME As String = "InteractionMapTool"

    ''' <summary>
    ''' Returned by Name as the tool's item name.
    ''' </summary>
    Public Const ITEM_NAME As String = "InteractionMap"

    ''' <summary>
    ''' Every peak curve is named "&lt;raw curve id&gt;: Peak group &lt;id&gt;". RemovePeakGroup and
    ''' GetPeakCurves depend on the group id being the last characters of that name.
    ''' </summary>
    Friend Const PEAK_GROUP_CURVE_PREFIX As String = "Peak group"

    ''' <summary>
    ''' Written as the Version attribute on save. LoadXML reads the solidSelection attribute only
    ''' when this version is 2 or higher.
    ''' </summary>
    Public Const _FILE_VERSION As String = "2"

    ''' <summary>
    ''' Element and attribute names of the saved XML. SaveToolXML and LoadXML must use the same
    ''' strings, so renaming one here stops earlier saved analyses from loading.
    ''' </summary>
    Private Const _XML_INTERACTION_MAP As String = "InteractionMap"
    Private Const _XML_FINALIZED As String = "finalized"
    Private Const _XML_COLOR_SCALE As String = "colorScale"
    Private Const _XML_GRAY_SCALE As String = "grayScale"
    Private Const _XML_SOLID_SELECTION As String = "solidSelection"
    Private Const _XML_HIDE_LOW_CONC As String = "hideLowConc"
    Private Const _XML_LOG_VALUES As String = "logValues"
    Private Const _XML_KA_VALUES As String = "kaValues"
    Private Const _XML_KD_VALUES As String = "kdValues"
    Private Const _XML_MAP_DATA As String = "MapData"
    Private Const _XML_PEAK_GROUPS As String = "PeakGroups"
    Private Const _XML_MAP_MIN As String = "MapMinValue"
    Private Const _XML_MAP_MAX As String = "MapMaxValue"

    Private Const _XML_RAW_CURVES As String = "rawCurves"
    Private Const _XML_RAW_CURVE As String = "rawCurve"
    Private Const _XML_NAME As String = "name"
    Private Const _XML_CURVE_X As String = "x"
    Private Const _XML_CURVE_Y As String = "y"
    Private Const _XML_CURVE_C As String = "c"

    ''' <summary>
    ''' These strings serve both as DataTable column names and as printed headers. The column order
    ''' built in CreateResultDataTable must match the column list in GetStampaResultTables, because
    ''' column widths are taken by position.
    ''' </summary>
    Private Const _PRINT_TABLE_EVALUATION_NAME As String = "Evaluation"
    Private Const _PRINT_TABLE_NAME As String = "result"
    Private Const _PRINT_TABLE_COLOR_COL As String = "Color"
    Private Const _PRINT_TABLE_ID_COL As String = "Id"
    Private Const _PRINT_TABLE_POS_KA_COL As String = "Pos. ka"
    Private Const _PRINT_TABLE_POS_KD_COL As String = "Pos. kd"
    Private Const _PRINT_TABLE_KD_COL As String = "Pos. KD"
    Private Const _PRINT_TABLE_POS_LOG_KA_COL As String = "Pos. log ka"
    Private Const _PRINT_TABLE_POS_LOG_KD_COL As String = "Pos. log kd"
    Private Const _PRINT_TABLE_LOG_KD_COL As String = "Pos. log KD"
    Private Const _PRINT_TABLE_WEIGHT_COL As String = "Weight (%)"
    Private Const _PRINT_TABLE_WIDTH_KA_COL As String = "Width ka"
    Private Const _PRINT_TABLE_WIDTH_KD_COL As String = "Width kd"
    Private Const _PRINT_TABLE_WIDTH_LOG_KA_COL As String = "Width log ka"
    Private Const _PRINT_TABLE_WIDTH_LOG_KD_COL As String = "Width log kd"

    Private Const _PRINT_IMAGE_NAME As String = "resultImage"

    ''' <summary>
    ''' Prefix of the undo entry that SetAsFinalized adds, followed by the display name.
    ''' </summary>
    Private Const _UNDO_FINALIZED_ITEM As String = "Finalized "

    ' Change CreateKaKdVectors() when modifying this:
    Friend Const _KA_LOG_MIN As Integer = 2 ' lgKa minimum value (log dm^3 mol-1)
    ''' <summary>
    ''' CreateKaKdVectors keeps its own local copies of these bounds and step counts, so the grid it
    ''' builds follows those locals. With the current values ka spans 10^2 to 10^8 and kd spans
    ''' 10^-7 to 10^1.
    ''' </summary>
    Friend Const _KA_LOG_MAX As Double = 8 ' lgKa maximum value (log dm^3 mol-1)
    Private Const _KA_STEPS_PER_LOG As Integer = 4
    Friend Const _KD_LOG_MIN As Integer = -7 ' lgKmax minimum value (mol dm-3)
    Friend Const _KD_LOG_MAX As Double = 1 ' lgKmax maximum value (mol dm-3)
    Private Const _KD_STEPS_PER_LOG As Integer = 5

    ''' <summary>
    ''' Form that draws the map and owns the log-values checkbox. It isn't serialized, so
    ''' PrintImage, TabPage or MiniatureChartBitmap create it on demand, and the print-table methods
    ''' read its checkbox directly.
    ''' </summary>
    <NonSerialized()> Private _imapForm As ImapToolForm ' the ImapToolForm
    ''' <summary>
    ''' Set only by TabPage. SetAsFinalized calls through it, so the tab page must have been
    ''' requested before finalizing.
    ''' </summary>
    <NonSerialized()> Private _imapMainGUI As IMainGUI

    ''' <summary>
    ''' Peak-group palette, in the order GetColor hands colours out.
    ''' </summary>
    Private _colors As Color() = New Color() {Color.DarkGreen, Color.DarkBlue, Color.LightGray, Color.Purple, Color.Orange, Color.LightBlue, Color.Brown, Color.LightGreen, Color.Yellow, Color.Red}

    ''' <summary>
    ''' Ascending grid axes. Index i of _kaValues is the first index of _imapData and index j of
    ''' _kdValues is the second.
    ''' </summary>
    Private _kaValues As Double()
    Private _kdValues As Double()
    ''' <summary>
    ''' Map values indexed as (ka index, kd index). Group points store these same indices as Point.X
    ''' and Point.Y.
    ''' </summary>
    Private _imapData As Double(,)
    ''' <summary>
    ''' Offset subtracted from cell values in PeakGroupAnalysis. The array constructor starts it at
    ''' 0, so there it never rises above 0.
    ''' </summary>
    Private _minMapValue As Double
    Private _maxMapValue As Double
    ''' <summary>
    ''' Measured curves. CreatePeakGroupCurve simulates every group once against each of them, using
    ''' their x, y and c values.
    ''' </summary>
    Private _rawDataCurves As List(Of rmathif.CurveXYC)

    Private _peakGroups As List(Of PeakGroup)
    ''' <summary>
    ''' Simulated group curves, one per group and raw curve, each tagged with its group id as text.
    ''' They are kept apart from the base overlay's curves.
    ''' </summary>
    Private _peakCurves As List(Of Curve)

    ''' <summary>
    ''' Defaults to 100. GetAutoColorScale sets it to round(100 / map maximum), never below 1.
    ''' </summary>
    Private _colorScale As Integer

    Private _grayScale As Boolean = False
    Private _solidSelection As Boolean = False
    Private _logValues As Boolean = True
    Private _hidelowConcCurves As Boolean = False

    Private _imapWithoutPeakGroups As Bitmap ' bitmap of the map without peak group drawing. Adding of peak groups creates elipses overlapping other overlays comming before the interaction map. Therefor we need to keep the original bitmap minus peak groups

    ''' <summary>
    ''' Set by SetAsFinalized and restored by LoadXML. Nothing in this class clears it.
    ''' </summary>
    Private _finalized As Boolean

#End Region

#Region "One time todo subs"
    ''' <summary>
    ''' Stores the id as _fileName along with the display name; no other state is touched.
    ''' </summary>
    Public Sub Initiate(ByVal id As String, ByVal displayName As String) Implements IEvaluationTool.Initiate 'This function must be defined in any EvaluationTool
        _fileName = id
        _displayName = displayName
    End Sub
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Builds the default grid of 25 ka by 41 kd values and an all-zero map of that size, with
    ''' empty group and curve lists.
    ''' </summary>
    Public Sub New()
        CreateKaKdVectors()
        ' Map shape always follows the two axis lengths.
        ReDim _imapData(_kaValues.Length - 1, _kdValues.Length - 1)
        _rawDataCurves = New List(Of rmathif.CurveXYC)
        _peakGroups = New List(Of PeakGroup)
        _peakCurves = New List(Of Curve)
        _colorScale = 100
        _miniChartType = Run.MiniChartType.Bitmap
        _isDirty = False
    End Sub

    ''' <summary>
    ''' Sorts ka and kd in place, so the caller's arrays come back sorted. Only their first and last
    ''' entries are used: to check the range and to place the data on the default grid.
    ''' </summary>
    Public Sub New(ByVal ka As Double(), ByVal kd As Double(), ByVal data As Double(,))
        Me.New()
        Array.Sort(ka)
        Array.Sort(kd)

        ' Bounds are checked against the default grid built by Me.New, and data outside it is
        ' refused with an OverflowException.
        If ka(0) < _kaValues(0) Then
            Throw New OverflowException("ka to small")
        ElseIf ka(ka.Length - 1) > _kaValues(_kaValues.Length - 1) Then
            Throw New OverflowException("ka to large")
        ElseIf kd(0) < _kdValues(0) Then
            Throw New OverflowException("kd to small")
        ElseIf kd(kd.Length - 1) > _kdValues(_kdValues.Length - 1) Then
            Throw New OverflowException("kd to large")
        End If
        ' search new star indexes in kaValues and kdValues
        Dim kaStartIndex As Integer = Array.BinarySearch(_kaValues, ka(0))
        ' When there is no exact match, BinarySearch returns the bitwise complement of the next
        ' larger element's index, so Not gives the first grid value above ka(0). For example,
        ' ka(0) = 150 lies between 100 (index 0) and about 177.8 (index 1), so the search returns
        ' -2 and the start index becomes 1.
        If kaStartIndex < 0 Then
            kaStartIndex = Not kaStartIndex
        End If
        Dim kdStartIndex As Integer = Array.BinarySearch(_kdValues, kd(0))
        If kdStartIndex < 0 Then
            kdStartIndex = Not kdStartIndex
        End If

        ' The minimum starts at 0, so a map with only positive values keeps 0 as its offset. The
        ' maximum starts as low as possible so that any value replaces it.
        _minMapValue = 0
        _maxMapValue = Double.MinValue

        ' assign map values to imap
        For x = 0 To data.GetLength(0) - 1
            ' data(x, y) lands at (x + kaStartIndex, y + kdStartIndex), so the data must use the
            ' grid's own step. A block reaching past the grid end raises an
            ' IndexOutOfRangeException.
            For y = 0 To data.GetLength(1) - 1
                _imapData(x + kaStartIndex, y + kdStartIndex) = data(x, y)
                If data(x, y) > _maxMapValue Then
                    _maxMapValue = data(x, y)
                End If
                If data(x, y) < _minMapValue Then
                    _minMapValue = data(x, y)
                End If
            Next
        Next
        ' Runs after the loop because it needs the final maximum.
        _colorScale = GetAutoColorScale() ' Range: 1 to infinity
    End Sub

#End Region


#Region "Run Print Methods"
    Public ReadOnly Property AllowCurveRemove() As Boolean Implements IEvaluationTool.AllowCurveRemove
        Get
            Return False
        End Get
    End Property


    Public ReadOnly Property PrintImageXML() As System.Xml.XmlElement Implements IEvaluationTool.PrintImageXML
        Get
            ' Takes its size from the form's bitmap, so _imapForm must already exist, as it does
            ' after PrintImage or TabPage.
            Return PrintTools.CreateStampaPicturebox(_PRINT_IMAGE_NAME, 50, 550, _imapForm.GetImapBitmapWithGroups.Width, _imapForm.GetImapBitmapWithGroups.Height)
        End Get
    End Property

    Public Function PrintImage(ByRef imageName As String) As System.Drawing.Bitmap Implements IEvaluationTool.PrintImage
        imageName = _PRINT_IMAGE_NAME
        ' The form isn't serialized and may be missing after a load, so it is created here on
        ' demand. The image name reaches the caller through ByRef.
        If _imapForm Is Nothing Then
            _imapForm = New ImapToolForm(Me, Size.Empty, False)
        End If
        Return _imapForm.GetImapBitmapWithGroups
    End Function

    Public ReadOnly Property ShowInGUI() As Boolean Implements IEvaluationTool.ShowInGUI
        Get
            Return False
        End Get
    End Property

    ' just return the class name and EvaluationType. See comment on PrintTableRTF
    Public ReadOnly Property ClassName() As String Implements IEvaluationTool.ClassName
        Get
            Return CLASS_NAME
        End Get
    End Property

    Public ReadOnly Property CompanyLicenseCode() As String Implements IEvaluationTool.CompanyLicenseCode
        Get
            Return "LTV-H"
        End Get
    End Property

    Public ReadOnly Property DisableGeneralTabs() As Integer() Implements IEvaluationTool.DisableGeneralTabs
        Get
            Return New Integer() {1, 2, 3}
        End Get
    End Property

    Public ReadOnly Property EvaluationType() As String Implements IEvaluationTool.EvaluationType
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property Finalized() As Boolean Implements IEvaluationTool.Finalized
        Get
            Return _finalized
        End Get
    End Property

    Public ReadOnly Property HasResults() As Boolean Implements IEvaluationTool.HasResults
        Get
            ' Counts only the base overlay's curves; peak curves alone don't make the tool report
            ' results.
            Return _curves.Count > 0
        End Get
    End Property


    ' Retrieve a name for the tool
    Public ReadOnly Property Name() As String Implements IEvaluationTool.Name
        Get
            Return ITEM_NAME
        End Get
    End Property

    ' build the resulf table and return as RTF snippet
    Public ReadOnly Property PrintTablesRTF() As System.String Implements IEvaluationTool.PrintTablesRTF
        Get
            Return GetRTFResultTables()
        End Get
    End Property

    ' collection of tables: evaluation tool can pass back a variable number of tables. Each table will be place in a row in the run print table. Table is an XML element returnedd by PrintTools.CreateStampaTable
    Public ReadOnly Property PrintTablesStampaXML() As System.Collections.ArrayList Implements IEvaluationTool.PrintTablesStampaXML
        Get
            Return GetStampaResultTables()
        End Get
    End Property

    ' collection of values: Values are are passed back in a single table where the number of columns is equal to the number of our tables.  Value can be a text, number, RTF font reference, XML Stampa object (PrintTools.CreateStampaText etc.)
    Public ReadOnly Property PrintTablesValuesStampa() As System.Collections.ArrayList Implements IEvaluationTool.PrintTablesValuesStampa
        Get
            Return GetStampaResultValues()
        End Get
    End Property

    ' use ID of run to retrieve a copy of Run object from CurrentSession and use curve from the run in our columns
    Public ReadOnly Property RunID() As String Implements IEvaluationTool.RunID
        Get
            Return ID ' Overlay.ID
        End Get
    End Property

#End Region

#Region "Save and Load Analysis"
    ''' <summary>
    ''' Writes an Evaluation element carrying ClassName, Assembly and Version. Inside it go an
    ''' InteractionMap element with the display flags, grid axes, map values, peak groups and raw
    ''' curves, and then the base overlay under BaseOverlay. The dirty flag is cleared at the end.
    ''' </summary>
    Public Sub SaveToolXML(ByVal parentNode As System.Xml.XmlNode, ByVal progressForm As ProgressForm) Implements IEvaluationTool.SaveToolXML
        Dim evaluationNode As XmlElement = parentNode.OwnerDocument.CreateElement(_PRINT_TABLE_EVALUATION_NAME)
        parentNode.AppendChild(evaluationNode)
        evaluationNode.SetAttribute("ClassName", Me.ClassName)
        evaluationNode.SetAttribute("Assembly", System.Reflection.Assembly.GetAssembly(GetType(Kinetics)).FullName)
        evaluationNode.SetAttribute("Version", _FILE_VERSION)

        Dim imapNode As XmlElement = parentNode.OwnerDocument.CreateElement(_XML_INTERACTION_MAP)
        evaluationNode.AppendChild(imapNode)
        imapNode.SetAttribute(_XML_FINALIZED, _finalized.ToString)
        imapNode.SetAttribute(_XML_COLOR_SCALE, _colorScale.ToString)
        imapNode.SetAttribute(_XML_GRAY_SCALE, _grayScale.ToString)
        imapNode.SetAttribute(_XML_SOLID_SELECTION, _solidSelection.ToString)
        imapNode.SetAttribute(_XML_HIDE_LOW_CONC, _hidelowConcCurves.ToString)
        imapNode.SetAttribute(_XML_LOG_VALUES, _logValues.ToString)

        Dim node As XmlElement

        node = parentNode.OwnerDocument.CreateElement(_XML_KA_VALUES)
        imapNode.AppendChild(node)
        Dim str As New System.Text.StringBuilder
        For Each ka As Double In _kaValues
            ' Each value is preceded by a separator and Substring(1) strips the first one, giving
            ' "a;b;c". The invariant culture keeps the decimal point the same whatever the user's
            ' locale.
            str.Append(";")
            str.Append(ka.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        Next
        node.InnerText = str.ToString.Substring(1)

        node = parentNode.OwnerDocument.CreateElement(_XML_KD_VALUES)
        imapNode.AppendChild(node)
        str = New System.Text.StringBuilder
        For Each kd As Double In _kdValues
            str.Append(";")
            str.Append(kd.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        Next
        node.InnerText = str.ToString.Substring(1)

        node = parentNode.OwnerDocument.CreateElement(_XML_MAP_DATA)
        imapNode.AppendChild(node)
        node.SetAttribute(_XML_MAP_MIN, _minMapValue.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        node.SetAttribute(_XML_MAP_MAX, _maxMapValue.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        str = New System.Text.StringBuilder
        ' The map is flattened row by row with kd varying fastest, so cell (x, y) is item x *
        ' kdCount + y, and LoadXML reads it back with the same formula. With 25 by 41 cells, cell
        ' (2, 3) is item 85.
        For x As Integer = 0 To _imapData.GetLength(0) - 1
            For y As Integer = 0 To _imapData.GetLength(1) - 1
                str.Append(";")
                str.Append(_imapData(x, y).ToString(Globalization.NumberFormatInfo.InvariantInfo))
            Next
        Next
        node.InnerText = str.ToString.Substring(1)

        Dim peakGroupsNode As XmlElement
        peakGroupsNode = parentNode.OwnerDocument.CreateElement(_XML_PEAK_GROUPS)
        ' Each group writes its own child element, which LoadXML later selects as
        ' PeakGroups/PeakGroup.
        For n As Integer = 0 To _peakGroups.Count - 1
            Dim peak As PeakGroup = _peakGroups(n)
            peak.SaveXML(peakGroupsNode)
        Next
        imapNode.AppendChild(peakGroupsNode)

        Dim rawCurvesNode As XmlElement
        rawCurvesNode = parentNode.OwnerDocument.CreateElement(_XML_RAW_CURVES)
        imapNode.AppendChild(rawCurvesNode)
        ' LoadXML feeds these curves back to CreatePeakGroupCurve to rebuild the group curves.
        For Each rawCurve As rmathif.CurveXYC In _rawDataCurves
            Dim rawNode As XmlElement
            rawNode = parentNode.OwnerDocument.CreateElement(_XML_RAW_CURVE)
            Me.SaveCurveXYC(rawCurve, rawNode)
            rawCurvesNode.AppendChild(rawNode)
        Next

        Dim baseOverlayNode As XmlElement = parentNode.OwnerDocument.CreateElement("BaseOverlay")
        evaluationNode.AppendChild(baseOverlayNode)
        Me.SaveXML(baseOverlayNode, progressForm)

        _isDirty = False
    End Sub

    ''' <summary>
    ''' Writes the curve id as the name attribute and stores x, y and c as separate ";"-joined child
    ''' elements in the invariant culture.
    ''' </summary>
    Private Sub SaveCurveXYC(curve As rmathif.CurveXYC, ByRef node As XmlElement)
        node.SetAttribute(_XML_NAME, curve.id)
        Dim childNode As XmlElement

        childNode = node.OwnerDocument.CreateElement(_XML_CURVE_X)
        node.AppendChild(childNode)
        Dim str As New System.Text.StringBuilder
        For Each x As Double In curve.x
            str.Append(";")
            str.Append(x.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        Next
        childNode.InnerText = str.ToString.Substring(1)

        childNode = node.OwnerDocument.CreateElement(_XML_CURVE_Y)
        node.AppendChild(childNode)
        str = New System.Text.StringBuilder
        For Each y As Double In curve.y
            str.Append(";")
            str.Append(y.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        Next
        childNode.InnerText = str.ToString.Substring(1)

        childNode = node.OwnerDocument.CreateElement(_XML_CURVE_C)
        node.AppendChild(childNode)
        str = New System.Text.StringBuilder
        For Each c As Double In curve.c
            str.Append(";")
            str.Append(c.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        Next
        childNode.InnerText = str.ToString.Substring(1)
    End Sub

    ''' <summary>
    ''' Reverses SaveCurveXYC. A token that fails to parse becomes Double.MaxValue instead of
    ''' raising an error.
    ''' </summary>
    Private Function LoadCurveXYC(node As XmlNode) As rmathif.CurveXYC
        Dim result As New rmathif.CurveXYC
        result.id = node.Attributes(_XML_NAME).Value

        Dim childNode As XmlNode
        childNode = node.SelectSingleNode(_XML_CURVE_X)
        Dim nodeText As String = childNode.InnerText
        Dim values As String()
        values = nodeText.Split(New Char() {";"c})
        Dim x(values.Length - 1) As Double
        For n As Integer = 0 To values.Length - 1
            Dim value As Double
            If Double.TryParse(values(n), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, value) Then
                x(n) = value
            Else
                x(n) = Double.MaxValue
            End If
        Next

        childNode = node.SelectSingleNode(_XML_CURVE_Y)
        nodeText = childNode.InnerText
        values = nodeText.Split(New Char() {";"c})
        Dim y(values.Length - 1) As Double
        For n As Integer = 0 To values.Length - 1
            Dim value As Double
            If Double.TryParse(values(n), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, value) Then
                y(n) = value
            Else
                y(n) = Double.MaxValue
            End If
        Next

        childNode = node.SelectSingleNode(_XML_CURVE_C)
        nodeText = childNode.InnerText
        values = nodeText.Split(New Char() {";"c})
        Dim c(values.Length - 1) As Double
        For n As Integer = 0 To values.Length - 1
            Dim value As Double
            If Double.TryParse(values(n), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, value) Then
                c(n) = value
            Else
                c(n) = Double.MaxValue
            End If
        Next

        result.Add(x, y, c)
        Return result
    End Function

    ''' <summary>
    ''' Reads back everything SaveToolXML wrote. The grid axes come from the file and replace the
    ''' default grid built by the constructor, and the map array is resized to match them.
    ''' </summary>
    Public Sub LoadXML(ByVal evaluationNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm) Implements IEvaluationTool.LoadXML
        ' A non-numeric Version makes Integer.Parse throw, aborting the load.
        Dim version As Integer = Integer.Parse(evaluationNode.GetAttribute("Version"))

        Dim imapNode As XmlNode
        imapNode = evaluationNode.SelectSingleNode(_XML_INTERACTION_MAP)
        _finalized = Boolean.Parse(imapNode.Attributes(_XML_FINALIZED).Value)
        _colorScale = Integer.Parse(imapNode.Attributes(_XML_COLOR_SCALE).Value)
        _grayScale = Boolean.Parse(imapNode.Attributes(_XML_GRAY_SCALE).Value)
        ' Older files have no solidSelection attribute, so the field keeps its current value.
        If version >= 2 Then
            _solidSelection = Boolean.Parse(imapNode.Attributes(_XML_SOLID_SELECTION).Value)
        End If
        Dim attribute As XmlAttribute
        ' A missing optional attribute leaves its field at the current value instead of failing.
        attribute = imapNode.Attributes(_XML_HIDE_LOW_CONC)
        If Not attribute Is Nothing Then
            _hidelowConcCurves = Boolean.Parse(attribute.Value)
        End If
        attribute = imapNode.Attributes(_XML_LOG_VALUES)
        If Not attribute Is Nothing Then
            _logValues = Boolean.Parse(attribute.Value)
        End If

        Dim node As XmlNode
        node = imapNode.SelectSingleNode(_XML_KA_VALUES)
        Dim nodeText As String = node.InnerText
        Dim values As String()
        values = nodeText.Split(New Char() {";"c})
        ReDim _kaValues(values.Length - 1)
        For n As Integer = 0 To values.Length - 1
            ' Unlike LoadCurveXYC, a bad number here throws and aborts the load.
            _kaValues(n) = Double.Parse(values(n), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)
        Next

        node = imapNode.SelectSingleNode(_XML_KD_VALUES)
        nodeText = node.InnerText
        values = nodeText.Split(New Char() {";"c})
        ReDim _kdValues(values.Length - 1)
        For n As Integer = 0 To values.Length - 1
            _kdValues(n) = Double.Parse(values(n), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)
        Next

        node = imapNode.SelectSingleNode(_XML_MAP_DATA)
        _minMapValue = Double.Parse(node.Attributes(_XML_MAP_MIN).Value, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)
        _maxMapValue = Double.Parse(node.Attributes(_XML_MAP_MAX).Value, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)

        ' Resized only after both axes are read, because its shape comes from their lengths. Item
        ' x * kdCount + y is read into cell (x, y), matching SaveToolXML.
        ReDim _imapData(_kaValues.Length - 1, _kdValues.Length - 1)
        nodeText = node.InnerText
        values = nodeText.Split(New Char() {";"c})
        For x As Integer = 0 To _imapData.GetLength(0) - 1
            For y As Integer = 0 To _imapData.GetLength(1) - 1
                _imapData(x, y) = Double.Parse(values(x * _imapData.GetLength(1) + y), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)
            Next
        Next

        _peakGroups = New List(Of PeakGroup)
        ' Groups are rebuilt from their own XML. PeakGroupAnalysis isn't run here, so positions
        ' and weights are whatever the PeakGroup constructor restores.
        Dim nodes As XmlNodeList = imapNode.SelectNodes(_XML_PEAK_GROUPS & "/PeakGroup")
        For Each peakNode As XmlElement In nodes
            _peakGroups.Add(New PeakGroup(peakNode))
        Next

        _rawDataCurves = New List(Of rmathif.CurveXYC)
        nodes = imapNode.SelectNodes(_XML_RAW_CURVES & "/" & _XML_RAW_CURVE)
        For Each rawCurveNode As XmlElement In nodes
            _rawDataCurves.Add(Me.LoadCurveXYC(rawCurveNode))
        Next

        ' Takes the first descendant element named Overlay anywhere under the Evaluation element.
        Dim baseOverlayNode As XmlElement = CType(evaluationNode.GetElementsByTagName("Overlay").Item(0), XmlElement)
        Me.ParseOverlayXMLNode(baseOverlayNode, progressForm)

        ' Curves are rebuilt only after the base overlay is parsed, because CreatePeakGroupCurve
        ' reads RunID and XAxisUnit from the overlay.
        For Each peak As PeakGroup In _peakGroups
            Me.CreatePeakGroupCurve(peak)
        Next

        _isDirty = False
    End Sub

    Public ReadOnly Property SummaryResults() As System.Data.DataTable Implements IEvaluationTool.SummaryResults
        Get
            ' Always in linear units, with rows numbered from 1 and prefixed with the display
            ' name.
            Return Me.CreateSummaryDataTable(False)
        End Get
    End Property


#End Region

#Region "Graphic GUI"


    ''' <summary>
    ''' Keeps mainGUI for later calls such as SetAsFinalized and creates the form only once. It
    ''' re-attaches the form's main-GUI handlers on every request before returning the form's tab
    ''' page.
    ''' </summary>
    Public ReadOnly Property TabPage(ByVal mainGUI As IMainGUI, ByVal tabPageSize As Size) As System.Windows.Forms.TabPage Implements IEvaluationTool.TabPage
        Get
            _imapMainGUI = mainGUI
            If _imapForm Is Nothing Then
                _imapForm = New ImapToolForm(Me, tabPageSize, True)
            End If
            _imapForm.AddImanGUIHandlers()
            Return _imapForm._imapTabPage
        End Get
    End Property

    Public ReadOnly Property ToolDescription() As String Implements IEvaluationTool.ToolDescription
        Get
            Return "Evaluate an interaction map."
        End Get
    End Property



#End Region

    Public Sub Update() Implements IEvaluationTool.Update

        Dim startIndex As Integer = 1

        If _imapForm IsNot Nothing Then
            ' Refreshes the form's group list; without a form nothing happens.
            _imapForm.PopulateListView()
        End If
    End Sub

#Region "Properties"


    Public Overrides ReadOnly Property DataType() As String
        Get
            Return "IEvaluationTool"
        End Get
    End Property

    ''' <summary>
    ''' Peak curves are searched first, by exact name. The For Each writes each curve into the ByRef
    ''' myCurve, so on a match the caller receives that curve; otherwise the base overlay's search
    ''' decides.
    ''' </summary>
    Public Overrides Function FindCurve(ByVal name As String, ByRef myCurve As Curve) As Boolean
        If (_peakCurves IsNot Nothing OrElse _peakCurves.Count > 0) Then
            For Each myCurve In _peakCurves
                If myCurve.Name.Equals(name) Then
                    Return True
                End If
            Next
        End If
        Return MyBase.FindCurve(name, myCurve)
    End Function

    Public Overrides Function GetCurve(ByVal name As String) As Curve
        Dim result As Curve = Nothing
        ' FindCurve already covers both the peak curves and the base search. The base GetCurve
        ' runs only when that fails.
        If FindCurve(name, result) Then
            Return result
        End If
        Return MyBase.GetCurve(name)
    End Function

    Public Overrides ReadOnly Property Curves() As System.Collections.ArrayList
        Get
            ' Base curves come first, then peak curves; the overload below uses the opposite
            ' order.
            Dim result As New ArrayList
            result.AddRange(_curves)
            result.AddRange(_peakCurves)
            Return result
        End Get
    End Property

    Public Overloads ReadOnly Property Curves(ByVal onlyBase As Boolean) As System.Collections.ArrayList
        Get
            Dim result As New ArrayList
            ' When onlyBase is True, just the base overlay's curves are returned.
            If Not onlyBase Then
                result.AddRange(_peakCurves)
            End If
            result.AddRange(_curves)
            Return result
        End Get
    End Property

    Public Property RawDataCurves() As List(Of rmathif.CurveXYC)
        Get
            Return _rawDataCurves
        End Get
        Set(ByVal value As List(Of rmathif.CurveXYC))
            _rawDataCurves = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the GrayScale, SolidSelection and ColorScale setters, this setter and LogValues'
    ''' don't mark the tool dirty.
    ''' </summary>
    Public Property HideLowConcentrationeCurves() As Boolean
        Get
            Return _hidelowConcCurves
        End Get
        Set(ByVal value As Boolean)
            _hidelowConcCurves = value
        End Set
    End Property

    Public Property LogValues() As Boolean
        Get
            Return _logValues
        End Get
        Set(ByVal value As Boolean)
            _logValues = value
        End Set
    End Property

    Public Property GrayScale() As Boolean
        Get
            Return _grayScale
        End Get
        Set(ByVal value As Boolean)
            _grayScale = value
            _isDirty = True
        End Set
    End Property

    Public Property SolidSelection() As Boolean
        Get
            Return _solidSelection
        End Get
        Set(ByVal value As Boolean)
            _solidSelection = value
            _isDirty = True
        End Set
    End Property

    Public Property ColorScale() As Integer
        Get
            Return _colorScale
        End Get
        Set(ByVal value As Integer)
            _colorScale = value
            _isDirty = True
        End Set
    End Property

    Public Overrides ReadOnly Property MiniatureChartBitmap() As System.Drawing.Bitmap
        Get
            ' When no bitmap is stored, a form is built for this tool and the field is returned
            ' afterwards. The result is non-Nothing only if that construction stored a bitmap
            ' through Imap_BitmapWithoutPeakGroups.
            If _imapWithoutPeakGroups Is Nothing Then
                _imapForm = New ImapToolForm(Me, Size.Empty, False)
            End If
            Return _imapWithoutPeakGroups
        End Get
    End Property

    Public Property Imap_BitmapWithoutPeakGroups() As Bitmap
        Get
            Return _imapWithoutPeakGroups
        End Get
        Set(ByVal value As Bitmap)
            _imapWithoutPeakGroups = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live array, not a copy, so a caller writing into it changes the tool's grid.
    ''' </summary>
    Public ReadOnly Property kdValues() As Double()
        Get
            Return _kdValues
        End Get
    End Property

    Public ReadOnly Property kaValues() As Double()
        Get
            Return _kaValues
        End Get
    End Property

    Public ReadOnly Property MapData() As Double(,)
        Get
            Return _imapData
        End Get
    End Property

    Public ReadOnly Property MapMaxValue() As Double
        Get
            Return _maxMapValue
        End Get
    End Property

    Public ReadOnly Property IMAinGUI() As IMainGUI
        Get
            Return _imapMainGUI
        End Get
    End Property

    Public ReadOnly Property PeakGroups() As List(Of PeakGroup)
        Get
            Return _peakGroups
        End Get
    End Property

#End Region

    Public Function GetAutoColorScale() As Integer
        ' Scales the colour range to the map maximum. A maximum of 0.25 gives 400. A maximum of
        ' 200 gives round(0.5), which Math.Round rounds to the even value 0, so the floor of 1
        ' applies. A negative maximum also ends at 1.
        If _maxMapValue <= 0 Then
            Return 1
        End If
        Return Math.Max(1, CInt(Math.Round(1 / _maxMapValue * 100)))
    End Function

#Region "PeakGroups"

    ''' <summary>
    ''' Group ids run 0, 1, 2 and so on in list order, and this method keeps them dense. The removed
    ''' group's curves are dropped, and every higher group moves down by one, together with the
    ''' trailing id in its curve names and its Tag.
    ''' </summary>
    Public Sub RemovePeakGroup(ByVal id As Integer)
        Dim resultPeakGroup As PeakGroup = Nothing
        For Each peak As PeakGroup In _peakGroups
            If peak.Id = id Then
                resultPeakGroup = peak
                For Each peakCurve As Curve In GetPeakCurves(id.ToString)
                    _peakCurves.Remove(peakCurve)
                Next
            ElseIf peak.Id > id Then
                ' this peakGroup needs to be renamed
                For Each peakCurve As Curve In GetPeakCurves(peak.Id.ToString)
                    ' reduce id
                    peakCurve.Name = peakCurve.Name.Substring(0, peakCurve.Name.Length - peak.Id.ToString.Length) & (peak.Id - 1).ToString
                    ' Renaming drops the old trailing id and appends the new id, so "A: Peak
                    ' group 3" becomes "A: Peak group 2". With groups in ascending id order, the
                    ' removed group's curves are already gone by the time a higher group takes
                    ' over its number.
                    peakCurve.Tag = (peak.Id - 1).ToString
                Next
                peak.Id -= 1
            End If
        Next
        ' The list is changed only after the loop, because removing from a List inside a For Each
        ' over it throws an InvalidOperationException.
        If Not resultPeakGroup Is Nothing Then
            _peakGroups.Remove(resultPeakGroup)
        End If
        _isDirty = True
    End Sub

    Public Sub ClearPeakGroups()
        ' Marks dirty only if groups existed. Both lists are replaced, so references held
        ' elsewhere to the old lists keep their old contents.
        If _peakGroups.Count > 0 Then
            _isDirty = True
        End If
        _peakGroups = New List(Of PeakGroup)
        _peakCurves = New List(Of Curve)

    End Sub

    ''' <summary>
    ''' Prefix match across base and peak curves. Because peak curve names start with the raw curve
    ''' id, passing that id gathers every group curve simulated from it.
    ''' </summary>
    Public Function GetCurves(ByVal nameStartsWith As String) As List(Of Curve)
        Dim result As New List(Of Curve)
        For Each curv As Curve In _curves
            If curv.Name.StartsWith(nameStartsWith) Then
                result.Add(curv)
            End If
        Next
        For Each curv As Curve In _peakCurves
            If curv.Name.StartsWith(nameStartsWith) Then
                result.Add(curv)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Suffix match on "Peak group &lt;id&gt;", which is how peak curve names end.
    ''' </summary>
    Public Function GetPeakCurves(ByVal peakId As String) As List(Of Curve)
        Dim result As New List(Of Curve)
        For Each curv As Curve In _peakCurves
            If curv.Name.EndsWith(PEAK_GROUP_CURVE_PREFIX & " " & peakId) Then
                result.Add(curv)
            End If
        Next
        Return result
    End Function

    Public Sub SetAsFinalized()
        ' Needs _imapMainGUI, which TabPage sets. The undo entry is recorded before the flag
        ' changes, then the overview and miniature are refreshed.
        _imapMainGUI.AddUndo(_UNDO_FINALIZED_ITEM & _displayName)
        _finalized = True
        _imapMainGUI.PopulateOverviewGUI()
        _imapMainGUI.UpdateMiniature()
        _isDirty = True
    End Sub
    Public Function SetPeakGroupDefinition(ByVal definitions As List(Of PeakGroup)) As Boolean

        ' Nothing or an empty list returns False and leaves the current groups and curves
        ' untouched. Otherwise the given list itself becomes _peakGroups, and every group is
        ' reanalysed and gets fresh curves.
        If definitions Is Nothing Then
            Return False
        ElseIf definitions.Count = 0 Then
            Return False
        End If

        ' remove all old curves
        _peakCurves.Clear()

        ' create peakgroup curves
        _peakGroups = definitions
        For Each peak As PeakGroup In _peakGroups
            Me.PeakGroupAnalysis(peak)
            Me.CreatePeakGroupCurve(peak)
        Next

        _isDirty = True
        Return True
    End Function

    ''' <summary>
    ''' Click-to-group. The clicked cell is first moved uphill to a local maximum, which must not
    ''' already belong to a group. The flood fill then collects the cells that fall away from that
    ''' maximum within the tolerance, given as a percentage of the peak value.
    ''' </summary>
    Public Function CreatePeakGroup(ByVal kaIndex As Integer, ByVal kdIndex As Integer, ByVal tolerance As Integer) As Boolean
        Dim pointDictionary As New Dictionary(Of String, Point)
        ' maximize to peak
        Me.FindPeakPixel(kaIndex, kdIndex)

        ' check if peak is part of an other peakList
        If CheckForUsedPeak(kaIndex, kdIndex) Then
            Return False
        End If

        ' start recursively, essentially floodfill
        Me.CheckIMapPixel(kaIndex, kdIndex, _imapData(kaIndex, kdIndex), _imapData(kaIndex, kdIndex), tolerance, pointDictionary)
        ' A new id equals the current count, which matches RemovePeakGroup keeping ids dense.
        Dim group As New PeakGroup(_peakGroups.Count)
        For Each p As Point In pointDictionary.Values
            If p.X <> -1 Then
                group.Add(p)
            End If
        Next
        group.Color = Me.GetColor

        _peakGroups.Add(group)
        Me.PeakGroupAnalysis(group)
        Me.CreatePeakGroupCurve(group)

        _isDirty = True
        Return True
    End Function

    ''' <summary>
    ''' Adds a disc of the given radius as a new group, without checking whether it overlaps
    ''' existing groups.
    ''' </summary>
    Public Function CreatePeakGroupManual(ByVal kaIndex As Integer, ByVal kdIndex As Integer, ByVal radius As Integer) As Boolean

        Dim group As New PeakGroup(_peakGroups.Count)
        Me.CreateGroupCircle(kaIndex, kdIndex, radius, group)
        group.Color = Me.GetColor
        _peakGroups.Add(group)
        Me.PeakGroupAnalysis(group)
        Me.CreatePeakGroupCurve(group)

        _isDirty = True
        Return True
    End Function

    Public Function AddToPeakGroupManual(ByVal kaIndex As Integer, ByVal kdIndex As Integer, ByVal radius As Integer, ByVal groupId As Integer) As Boolean
        Dim peak As PeakGroup = Nothing
        Dim addition As PeakGroup = Nothing
        ' The disc becomes a temporary group with id -1. It is merged only if the target group
        ' exists and Adjacent accepts it; the target is then reanalysed and its curves rebuilt.
        ' Otherwise False is returned and nothing changes.
        addition = New PeakGroup(-1)
        Me.CreateGroupCircle(kaIndex, kdIndex, radius, addition)
        If Me.GetPeakGroup(groupId, peak) AndAlso peak.Adjacent(addition) Then
            peak.Add(addition)
            Me.PeakGroupAnalysis(peak)
            Me.UpdatePeakGroupCurves(peak)
            _isDirty = True
            Return True
        End If

        Return False
    End Function

    Public Function RemoveFromPeakGroupManual(ByVal kaIndex As Integer, ByVal kdIndex As Integer, ByVal radius As Integer, ByVal groupId As Integer) As Boolean
        Dim peak As PeakGroup = Nothing
        Dim removal As New PeakGroup(-1)
        Me.CreateGroupCircle(kaIndex, kdIndex, radius, removal)
        ' Acts only if the target group exists and Remove reports a change. A group left with no
        ' points is deleted outright, which renumbers the groups above it; otherwise the group is
        ' reanalysed and its curves rebuilt.
        If Me.GetPeakGroup(groupId, peak) AndAlso peak.Remove(removal) Then
            If peak.Points.Count = 0 Then
                RemovePeakGroup(peak.Id)
                Return True
            End If
            Me.PeakGroupAnalysis(peak)
            Me.UpdatePeakGroupCurves(peak)
            Return True
        End If

        Return False
    End Function

    Public Function CreateCursorPattern(ByVal radius As Integer) As List(Of Point)
        Dim group As New PeakGroup(1)
        ' The disc is centred at (radius + 1, radius + 1) so its cells start at index 1 rather
        ' than below zero. CreateGroupCircle still clips it to the grid, so with 25 ka values a
        ' pattern wider than radius 11 loses its far side.
        Me.CreateGroupCircle(radius + 1, radius + 1, radius, group)
        Return group.Points
    End Function

    ''' <summary>
    ''' Adds every grid cell within Euclidean distance radius of the centre, scanning the bounding
    ''' square and skipping cells off the grid. Radius 0 gives one cell, radius 1 gives 5 (the
    ''' diagonals are at squared distance 2) and radius 2 gives 13.
    ''' </summary>
    Private Sub CreateGroupCircle(ByVal kaIndex As Integer, ByVal kdIndex As Integer, ByVal radius As Integer, ByRef group As PeakGroup)
        Dim distance As Double
        Dim kdend As Integer
        Dim kdstart As Integer = kdIndex - radius
        Dim kaend As Integer
        Dim kastart As Integer = kaIndex - radius
        kdend = kdstart + radius * 2
        kaend = kastart + radius * 2
        Dim rad2 As Double = radius * radius
        For kd As Integer = kdstart To kdend
            For ka As Integer = kastart To kaend
                If ka >= 0 AndAlso ka <= _kaValues.Length - 1 AndAlso kd >= 0 AndAlso kd <= _kdValues.Length - 1 Then
                    distance = (kaIndex - ka) ^ 2 + (kdIndex - kd) ^ 2
                    If distance <= rad2 Then
                        group.Add(New Point(ka, kd))
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Builds a logarithmic grid in which each decade is split into equal log steps, four per
    ''' decade for ka and five for kd. One closing value follows the last full decade.
    ''' </summary>
    Private Sub CreateKaKdVectors()
        Const kaMin As Integer = 2 ' Min allowed lgKa value (log dm^3 mol-1)
        Const kaMax As Double = 8 ' Max allowed lgKa value (log dm^3 mol-1)
        Const kaMultiplier As Integer = 4
        Const kdMin As Integer = -7 ' Min allowed lgKd value (mol dm-3)
        Const kdMax As Double = 1 ' Max allowed lgKd value (mol dm-3)
        Const kdMultiplier As Integer = 5
        Dim i As Integer
        Dim j As Integer

        ' a: define ka values
        Dim kaBase(kaMultiplier - 1) As Double
        kaBase(0) = 1
        For i = 1 To kaBase.Length - 1
            ' The exponent simplifies to i / kaMultiplier, giving bases of 1, about 1.778, 3.162
            ' and 5.623.
            kaBase(i) = 10 ^ (1 / (1 / (1 / kaMultiplier * i)))
        Next
        Dim kaMaxIndex As Integer 'Number of different values for ka-Konstante (taking step ka-Konstante times 4 between value)

        ' (8 - 2) * 4 = 24 steps, so 25 values.
        kaMaxIndex = (kaMax - kaMin) * kaMultiplier

        ReDim _kaValues(kaMaxIndex)
        For i = 0 To CInt(kaMaxIndex / kaMultiplier) - 1
            For j = 0 To kaMultiplier - 1
                ' The value at (i, j) is 10^(2 + i + j/4); for example, i = 1 and j = 2 give about
                ' 3162.
                _kaValues(i * kaMultiplier + j) = 10 ^ (kaMin + i) * kaBase(j)
            Next
        Next
        ' After the For loop, i is one past its last value, 6, so the closing entry is 10^8.
        _kaValues(kaMaxIndex) = 10 ^ (kaMin + i)

        ' b: define kd values
        Dim kdBase(kdMultiplier - 1) As Double
        kdBase(0) = 1
        For i = 1 To kdBase.Length - 1
            kdBase(i) = 10 ^ (1 / (1 / (1 / kdMultiplier * i)))
        Next
        Dim kdMaxIndex As Integer 'Number of different values for kd-Konstante (taking step ka-Konstante times 5 between value)

        ' (1 - (-7)) * 5 = 40 steps, giving 41 values starting at 10^-7. The closing entry again
        ' comes from i after the loop: 10^(-7 + 8) = 10.
        kdMaxIndex = (kdMax - (kdMin)) * kdMultiplier

        ReDim _kdValues(kdMaxIndex)
        For i = 0 To CInt(kdMaxIndex / kdMultiplier) - 1
            For j = 0 To kdMultiplier - 1
                _kdValues(i * kdMultiplier + j) = 10 ^ (kdMin + i) * kdBase(j)
            Next
        Next
        _kdValues(kdMaxIndex) = 10 ^ (kdMin + i)

    End Sub

    ''' <summary>
    ''' Computes a group's position as the value-weighted mean of log10 ka and log10 kd over its
    ''' cells, and its weight as its percentage share of the whole map. Its width along each axis
    ''' comes from EstimatePeakWidth. All results are stored on the group in log units.
    ''' </summary>
    Private Sub PeakGroupAnalysis(ByRef group As PeakGroup)
        Dim posKa As Double = 0
        Dim posKd As Double
        Dim sumB As Double = 0
        Dim sumB_Map As Double = 0
        Dim validContur As Boolean = True
        Dim i, j, n As Integer

        Dim points() As Point = group.Points.ToArray
        'ka and kd
        sumB = 0
        For n = 0 To points.Length - 1
            ' The group sum and the map sum are both taken relative to _minMapValue, and their
            ' ratio becomes the weight. The whole map is summed on every call.
            sumB += Me._imapData(points(n).X, points(n).Y) - _minMapValue
        Next
        sumB_Map = 0
        For i = 0 To _imapData.GetLongLength(0) - 1
            For j = 0 To _imapData.GetLongLength(1) - 1
                sumB_Map += _imapData(i, j) - Me._minMapValue
            Next
        Next
        posKa = 0
        posKd = 0

        Dim fracB As Double
        ' Example with _minMapValue 0: cells of value 3 at log ka 4 and value 1 at log ka 5 get
        ' weights 0.75 and 0.25, so posKa is 4.25. When sumB is 0, every cell weighs 1/count
        ' instead.
        For n = 0 To points.Length - 1
            If sumB <> 0 Then
                fracB = (Me._imapData(points(n).X, points(n).Y) - _minMapValue) / sumB
            Else
                fracB = 1 / points.Length
            End If
            posKa += Math.Log10(_kaValues(points(n).X)) * fracB
            posKd += Math.Log10(_kdValues(points(n).Y)) * fracB
        Next
        ' A group with a zero sum gets its plain mean position, zero weight and zero widths.
        If sumB = 0 Then
            group.PosKa = posKa
            group.PosKd = posKd
            group.Weight = 0
            group.MinKa = posKa
            group.MaxKa = posKa
            group.MinKd = posKd
            group.MaxKd = posKd
            Return
        End If


        ' width
        Dim points_ka() As Double
        Dim kaBMax As Double
        Dim kaBMin As Double
        Dim points_kd() As Double
        Dim kdBMax As Double
        Dim kdBMin As Double

        ' First profile, along kd. For every kd row that contains a group cell it takes the map
        ' value in the ka column of the group's first point; other rows get 0. The x values are
        ' log10 kd, so the resulting width is in log units.
        ReDim points_kd(_kdValues.Length - 1)
        ReDim points_ka(_kdValues.Length - 1)
        ' ka

        For i = 0 To points_ka.Length - 1
            validContur = False
            For n = 0 To points.Length - 1
                If i = points(n).Y Then
                    validContur = True
                    Exit For
                End If
            Next

            points_kd(i) = Math.Log10(_kdValues(i))
            If validContur Then
                ' Every row reads points(0).X, the first cell's ka column.
                points_ka(i) = Me._imapData(points(0).X, i)
            Else
                points_ka(i) = 0
            End If

        Next
        EstimatePeakWidth(points_kd, points_ka, kdBMin, kdBMax)

        ' kd

        ReDim points_kd(_kaValues.Length - 1)
        ' Second profile, along ka, read from the kd row of the group's first point for those ka
        ' columns that hold a group cell. The same two arrays are reused with their roles swapped.
        ReDim points_ka(_kaValues.Length - 1)
        For i = 0 To points_ka.Length - 1
            validContur = False
            For n = 0 To points.Length - 1
                If i = points(n).X Then
                    validContur = True
                    Exit For
                End If
            Next

            points_kd(i) = Math.Log10(_kaValues(i))
            If validContur Then
                points_ka(i) = Me._imapData(i, points(0).Y)
            Else
                points_ka(i) = 0
            End If
        Next
        EstimatePeakWidth(points_kd, points_ka, kaBMin, kaBMax)

        group.PosKa = posKa
        group.PosKd = posKd
        ' Example: a group sum of 30 on a map sum of 120 gives a weight of 25.
        group.Weight = sumB / sumB_Map * 100
        group.MinKa = kaBMin
        group.MaxKa = kaBMax
        group.MinKd = kdBMin
        group.MaxKd = kdBMax

        Dim resText As String = ""
        resText = resText & vbCrLf & "Group " & group.Color.ToString & ": Pos (" & posKa.ToString("0.00") & "," & posKd.ToString("0.00") & ")"
        resText = resText & " PXcontr " & (sumB / sumB_Map * 100).ToString("0.00") & "%"
        resText = resText & vbCrLf
        resText = resText & " Width ka " & kaBMin.ToString("0.00") & " - " & kaBMax.ToString("0.00")
        resText = resText & " kd " & kdBMin.ToString("0.00") & " - " & kdBMax.ToString("0.00")

    End Sub

    ''' <summary>
    ''' Estimates the range that holds 70% of a profile. The profile is refined linearly to ten
    ''' sub-steps per interval, and a window starts at the highest refined point. It widens one
    ''' point at a time toward the larger neighbour, then the x values at the window edges are
    ''' returned.
    ''' </summary>
    Private Sub EstimatePeakWidth(ByVal x As Double(), ByVal y As Double(), ByRef low As Double, ByRef high As Double)
        Dim start As Integer
        Dim last As Integer
        Dim sum As Double

        'recalculate array (centerogram) with factor 10
        Dim interX(((x.Length - 1) * 10)) As Double
        Dim interY(((x.Length - 1) * 10)) As Double
        ' Produces (n - 1) * 10 + 1 points. Sub-step s of interval i lies s/10 of the way from
        ' point i to point i + 1, and the last point is copied after the loop.
        For i As Integer = 0 To x.Length - 2
            For step_get As Integer = 0 To 9
                interX((i * 10) + step_get) = ((10 - step_get) / 10) * x(i) + (step_get / 10) * x(i + 1)
                interY((i * 10) + step_get) = ((10 - step_get) / 10) * y(i) + (step_get / 10) * y(i + 1)
            Next
        Next
        interX(interX.Length - 1) = x(x.Length - 1)
        interY(interY.Length - 1) = y(y.Length - 1)

        'Error Finding baseline gemeration
        Dim maxY As Double = Double.MinValue
        sum = 0
        ' The strict > keeps the first maximum when several values are equal.
        For i As Integer = 0 To interY.Length - 1
            sum += interY(i)
            If interY(i) > maxY Then
                maxY = interY(i)
                last = i
            End If
        Next
        start = last
        ' The window [start, last] begins as the peak alone, and currSum always holds the window's
        ' sum.
        Dim currSum As Double = interY(last)
        Dim startY As Double
        Dim lastY As Double
        ' Example: x = 0, 1, 2 and y = 1, 3, 1 refine to a sum of 41, so the target is 28.7.
        ' Growing from the peak value 3 at x = 1, going right then left on each tie, the window
        ' stops at a sum of 28.8 with edges at refined points 5 and 16, so low = 0.5 and high =
        ' 1.6.
        While currSum < 0.7 * sum
            If start = 0 Then
                startY = Double.MinValue
            Else
                startY = interY(start - 1)
            End If
            ' At either end of the array the missing side counts as Double.MinValue, so the window
            ' can only grow the other way.
            If last = interY.Length - 1 Then
                lastY = Double.MinValue
            Else
                lastY = interY(last + 1)
            End If
            If startY = Double.MinValue And lastY = Double.MinValue Then
                Exit While
            End If
            ' Ties go to the right-hand side.
            If startY > lastY Then
                start -= 1
                currSum += interY(start)
            Else
                last += 1
                currSum += interY(last)
            End If
        End While

        low = interX(start)
        high = interX(last)

    End Sub

    ''' <summary>
    ''' On a match the ByRef peak holds the found group; otherwise it is set to Nothing.
    ''' </summary>
    Private Function GetPeakGroup(ByVal id As Integer, ByRef peak As PeakGroup) As Boolean
        For Each peak In _peakGroups
            If peak.Id = id Then
                Return True
            End If
        Next
        peak = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Counts how often each palette colour is in use and returns the first colour used less often
    ''' than the one before it. If the counts never drop, the first colour is returned. For example,
    ''' counts of 1, 1, 0 give LightGray, and all-equal counts start a new round with DarkGreen.
    ''' </summary>
    Private Function GetColor() As Color
        Dim colorCount(_colors.Length - 1) As Integer

        For Each g As PeakGroup In _peakGroups
            colorCount(Array.IndexOf(_colors, g.Color)) += 1
        Next

        For n As Integer = 1 To colorCount.Length - 1
            If colorCount(n) < colorCount(n - 1) Then
                Return _colors(n)
            End If
        Next
        Return _colors(0)
    End Function

    ''' <summary>
    ''' Builds the group's curves, one per raw curve. For each cell it simulates a curve on a copy
    ''' of the raw curve, using that cell's ka, kd and map value, and sums the results into a single
    ''' curve. That curve is named after the raw curve and group, tagged with the group id and drawn
    ''' in the group colour.
    ''' </summary>
    Private Sub CreatePeakGroupCurve(ByVal group As PeakGroup)
        Dim newCurv As Curve
        Dim curve As rmathif.CurveXYC
        Dim chunkCurves As ArrayList
        Dim point As Point
        Dim first As Boolean
        Dim crvCalc As rmathif.CurveXYC
        Dim resultCalculatedCurve As rmathif.CurveXYC
        ' create a curve for every rawData curve, sum them up in resulting curve
        Dim result As New Curve(Me.RunID)
        For Each curve In _rawDataCurves
            chunkCurves = New ArrayList
            For Each point In group.Points
                resultCalculatedCurve = New rmathif.CurveXYC
                resultCalculatedCurve.CopyFrom(curve)
                crvCalc = Me.CreateOnePrimitiveCrv(Me._kaValues(point.X), Me._kdValues(point.Y), Me._imapData(point.X, point.Y), resultCalculatedCurve)
                chunkCurves.Add(crvCalc)
            Next
            first = True
            For Each crvCalc In chunkCurves
                newCurv = New Curve(RunID)
                newCurv.AppendDataRange(crvCalc.x, crvCalc.y)
                If first Then
                    first = False
                    ' The first chunk starts the sum. Each later chunk is combined with Curve.Add,
                    ' and its return value is kept as the running total.
                    result = newCurv
                Else
                    result = result.Add("", newCurv)
                End If
            Next

            ' For example, raw curve "A" and group 2 give the name "A: Peak group 2".
            result.Name = String.Format("{0}: {1} {2}", curve.id, PEAK_GROUP_CURVE_PREFIX, group.Id.ToString)
            result.ZedGraphColor = group.Color
            ' The positions in the description are log values, as PeakGroupAnalysis stores them.
            result.Description = String.Format("ka={0}, kd={1}, weigth={2}%", group.PosKa.ToString(Global._preferences.NumberFormatScientific), group.PosKd.ToString(Global._preferences.NumberFormatScientific), group.Weight.ToString(Global._preferences.NumberFormat))
            result.Tag = group.Id.ToString
            ' Multiplies x by the seconds scale value divided by the current unit's scale value,
            ' converting x from seconds to the overlay's x unit.
            result.ScaleX(Run.GetXUnitScaleValue(Run.XAxisUnits.Seconds) / Run.GetXUnitScaleValue(XAxisUnit))

            _peakCurves.Add(result)
        Next
    End Sub

    ''' <summary>
    ''' Finds the group's curves by Tag and collects them first, because a List can't change during
    ''' its own For Each. It then removes them and rebuilds the curves from the group's current
    ''' points.
    ''' </summary>
    Private Sub UpdatePeakGroupCurves(ByVal peak As PeakGroup)
        Dim peakCurves As New List(Of Curve)
        For Each curve As Curve In _peakCurves
            If curve.Tag.Equals(peak.Id.ToString) Then
                peakCurves.Add(curve)
            End If
        Next
        For Each peakCurv As Curve In peakCurves
            _peakCurves.Remove(peakCurv)
        Next
        CreatePeakGroupCurve(peak)
    End Sub

    ''' <summary>
    ''' Simulates one binding curve. It loads the input curve's x, y and c into a new solver and
    ''' solves once with ka, kd and Bmax as the three parameters. It returns a copy of the input
    ''' whose y holds the simulated values.
    ''' </summary>
    Private Function CreateOnePrimitiveCrv(ByVal ka As Double, ByVal kd As Double, ByVal Bmax As Double, ByVal inputCrv As rmathif.CurveXYC) As rmathif.CurveXYC
        ' initialize variables for ode solver
        Const NoY0 As Integer = 4 'number of initial values or number of yi
        Dim y0(NoY0 - 1) As Double
        Dim p(2) As Double
        Const NoRc As Integer = 3  'Number of rate constants
        Dim idxRc(NoRc - 1) As Integer
        Dim idxRcEn(NoRc - 1) As Boolean
        Dim initY(NoY0 - 1) As Double
        Dim t1 As DateTime
        Dim solver As rmathmc.odeSolver
        Dim n As Integer
        Dim curveY As Double()
        Dim resultCurv As rmathif.CurveXYC


        t1 = Now

        n = 0
        idxRc(0) = 0 ' ka
        idxRc(1) = 1 ' kd
        idxRc(2) = 2 ' Bmax
        'initiate initial value for every trial start
        initY(0) = 1
        initY(1) = 1
        initY(2) = 1
        initY(3) = 1
        y0(0) = 1
        y0(1) = 1
        y0(2) = 1
        y0(3) = 0
        solver = New rmathmc.odeSolver(14348904, 1073741820, 21523356)   'Create new object
        solver.addCrv()
        solver.addToLastCrv(inputCrv.x, inputCrv.y, inputCrv.c, inputCrv.c.Length)
        solver.setForLastCrv(0, 1, 2, 3) ' set free components
        solver.setInitParam(y0, initY, y0.Length, idxRc, idxRcEn, idxRc.Length)
        solver.setIntegrationProperties(4, 0.0000001, 3, 0.0000001)

        p(0) = ka
        p(1) = kd
        p(2) = Bmax
        ' A single solve, with p ordered as idxRc lists it: ka, kd, Bmax.
        solver.odeSolveOnce(p)
        ' Sized to the input's x count before getCrvY fills it.
        ReDim curveY(inputCrv.x.Length - 1)

        solver.getCrvY(curveY, 0)

        resultCurv = New rmathif.CurveXYC
        resultCurv.CopyFrom(inputCrv)
        resultCurv.y = curveY

        Return resultCurv

    End Function

    Private Function CheckForUsedPeak(ByVal kaIndex As Integer, ByVal kdIndex As Integer) As Boolean
        ' Linear scan over all groups.
        For Each peak As PeakGroup In _peakGroups
            If peak.Contains(kaIndex, kdIndex) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Hill climb: each pass moves to the strictly highest of the 3x3 neighbours inside the grid.
    ''' It stops when no neighbour is higher, so on a plateau it stays put. Because the value rises
    ''' on every pass, it always ends. The ByRef indices return the peak.
    ''' </summary>
    Private Sub FindPeakPixel(ByRef kaIndex As Integer, ByRef kdIndex As Integer)
        ' finds highest map value of the 9 neighbored pixels
        ' sets their values to the pixel with the current highest value
        ' repeats until the current pixel has the highest value of all 9 neitghbor pixels

        Dim xRunIndex As Integer
        Dim yRunIndex As Integer
        Dim yMax As Double
        Dim xMaxIndex As Integer
        Dim yMaxIndex As Integer

        yMax = _imapData(kaIndex, kdIndex)
        xMaxIndex = kaIndex
        yMaxIndex = kdIndex
        Do
            kaIndex = xMaxIndex
            kdIndex = yMaxIndex
            For xRunIndex = kaIndex - 1 To kaIndex + 1
                For yRunIndex = kdIndex - 1 To kdIndex + 1
                    If xRunIndex >= 0 AndAlso xRunIndex <= _kaValues.Length - 1 AndAlso yRunIndex >= 0 AndAlso yRunIndex <= _kdValues.Length - 1 AndAlso _imapData(xRunIndex, yRunIndex) > yMax Then
                        xMaxIndex = xRunIndex
                        yMaxIndex = yRunIndex
                        yMax = _imapData(xRunIndex, yRunIndex)
                    End If
                Next
            Next
        Loop While kaIndex <> xMaxIndex OrElse kdIndex <> yMaxIndex
    End Sub

    ' increased arguments: parent max and last
    Private Sub CheckIMapPixel(ByVal kaIndex As Integer, ByVal kdIndex As Integer, ByVal parentValue As Double, ByVal lastValue As Double, ByVal tolerance As Integer, ByRef group As Dictionary(Of String, Point))
        ' Flood fill: a cell joins when it isn't below the peak value minus tolerance percent and
        ' isn't above the cell the fill came from, so the group only descends from the peak. For
        ' example, a peak of 10 with tolerance 80 accepts values from 2 up to the previous cell's
        ' value.
        Dim value, tol_abs As Double
        Dim xRunIndex, yRunIndex As Integer

        If kaIndex < 0 OrElse kaIndex > _kaValues.Length - 1 Then
            ' Stop check here, since ka values higher than max and low than min is not of interest
            Exit Sub
        ElseIf kdIndex < 0 OrElse kdIndex > _kdValues.Length - 1 Then
            ' Stop check here, since kd values higher than max and low than min is not of interest
            Exit Sub
        ElseIf group.ContainsKey(kaIndex.ToString & "," & kdIndex.ToString) Then
            ' Cells are keyed "ka,kd" so none is added twice. A rejected cell isn't recorded, so
            ' it can still join when reached from another neighbour.
            Exit Sub
        End If

        value = _imapData(kaIndex, kdIndex)
        tol_abs = (parentValue * tolerance) / 100

        ' compare values
        If value >= parentValue - tol_abs AndAlso value <= lastValue Then
            group.Add(kaIndex.ToString & "," & kdIndex.ToString, New Point(kaIndex, kdIndex))

            For xRunIndex = -1 To 1
                For yRunIndex = -1 To 1
                    ' check all neighbors to pixel
                    If kaIndex + xRunIndex <> kaIndex OrElse kdIndex + yRunIndex <> kdIndex Then ' don't recheck current pixel (endless loop)
                        ' Recursion depth can reach the size of the group, at most the number of
                        ' map cells.
                        CheckIMapPixel(kaIndex + xRunIndex, kdIndex + yRunIndex, parentValue, value, tolerance, group)
                    End If
                Next
            Next
        Else
            ' Pixel outside range, abort recursion here
            Exit Sub
        End If
    End Sub

    'generate Stampa XML sub elements from ArrayList
    Private Function GetStampaResultTables() As ArrayList
        ' Builds the column list for the printed result table. Widths come from the DataTable by
        ' position, and the form's log checkbox picks log or linear headers, so _imapForm must
        ' exist.
        Dim result As New ArrayList
        Dim cols(7) As PrintTools.TableColumn
        Dim logValues As Boolean
        Dim resultTable As DataTable

        logValues = _imapForm._logValuesCheckBox.Checked

        resultTable = CreateResultDataTable(logValues)

        Dim tableWidth As Integer
        Dim tableColumnWidths As Integer()
        Dim tableRow As XmlElement

        tableColumnWidths = PrintTools.CalculatePrintColumnWidths(resultTable)
        For Each width As Integer In tableColumnWidths
            tableWidth += width
        Next

        cols(0).name = _PRINT_TABLE_COLOR_COL
        cols(0).label = _PRINT_TABLE_COLOR_COL
        cols(0).width = tableColumnWidths(0)
        cols(0).align = "Left"

        cols(1).name = _PRINT_TABLE_ID_COL
        cols(1).label = _PRINT_TABLE_ID_COL
        cols(1).width = tableColumnWidths(1)
        cols(1).align = "Right"

        If logValues Then
            cols(2).name = _PRINT_TABLE_POS_LOG_KA_COL
            cols(2).label = _PRINT_TABLE_POS_LOG_KA_COL
        Else
            cols(2).name = _PRINT_TABLE_POS_KA_COL
            cols(2).label = _PRINT_TABLE_POS_KA_COL
        End If
        cols(2).width = tableColumnWidths(2)
        cols(2).align = "Right"

        If logValues Then
            cols(3).name = _PRINT_TABLE_POS_LOG_KD_COL
            cols(3).label = _PRINT_TABLE_POS_LOG_KD_COL
        Else
            cols(3).name = _PRINT_TABLE_POS_KD_COL
            cols(3).label = _PRINT_TABLE_POS_KD_COL
        End If
        cols(3).width = tableColumnWidths(3)
        cols(3).align = "Right"

        If logValues Then
            cols(4).name = _PRINT_TABLE_LOG_KD_COL
            ' The KD column prints a shorter label than its column name.
            cols(4).label = "log KD"
        Else
            cols(4).name = _PRINT_TABLE_KD_COL
            cols(4).label = "KD"
        End If
        cols(4).width = tableColumnWidths(4)
        cols(4).align = "Right"


        cols(5).name = _PRINT_TABLE_WEIGHT_COL
        cols(5).label = _PRINT_TABLE_WEIGHT_COL
        cols(5).width = tableColumnWidths(5)
        cols(5).align = "Right"

        If logValues Then
            cols(6).name = _PRINT_TABLE_WIDTH_LOG_KA_COL
            cols(6).label = _PRINT_TABLE_WIDTH_LOG_KA_COL
        Else
            cols(6).name = _PRINT_TABLE_WIDTH_KA_COL
            cols(6).label = _PRINT_TABLE_WIDTH_KA_COL
        End If
        cols(6).width = tableColumnWidths(6)
        cols(6).align = "Right"

        If logValues Then
            cols(7).name = _PRINT_TABLE_WIDTH_LOG_KD_COL
            cols(7).label = _PRINT_TABLE_WIDTH_LOG_KD_COL
        Else
            cols(7).name = _PRINT_TABLE_WIDTH_KD_COL
            cols(7).label = _PRINT_TABLE_WIDTH_KD_COL
        End If
        cols(7).width = tableColumnWidths(7)
        cols(7).align = "Right"

        tableRow = PrintTools.CreateStampaTable(_PRINT_TABLE_NAME, 50, 550, 727, 25, _PRINT_TABLE_NAME, "", cols, Color.Black)
        result.Add(tableRow)

        Return result
    End Function

    Private Function GetStampaResultValues() As ArrayList

        ' Supplies the same DataTable as the rows for the table defined in GetStampaResultTables.
        Dim result As New ArrayList
        Dim resultTable As DataTable
        Dim logValues As Boolean

        logValues = _imapForm._logValuesCheckBox.Checked
        resultTable = CreateResultDataTable(logValues)
        result.Add(resultTable)
        Return result
    End Function

    Private Function GetRTFResultTables() As String
        ' RTF version of the same result table, also following the form's log checkbox.
        Dim resultTable As DataTable
        Dim logValues As Boolean

        logValues = _imapForm._logValuesCheckBox.Checked

        resultTable = CreateResultDataTable(logValues)
        Return PrintTools.BuildTableRTF(resultTable, True, False)
    End Function

    ''' <summary>
    ''' Log mode prints the stored log values as they are. Linear mode raises 10 to each value, so a
    ''' position of 5.3 prints as about 1.995e5, and width ranges are converted end by end. The Id
    ''' column shows each group's own id.
    ''' </summary>
    Private Function CreateResultDataTable(ByVal logValues As Boolean) As DataTable
        Dim resultTable As New DataTable(_PRINT_TABLE_NAME)
        Dim id As Integer = 1
        If logValues Then

            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_COLOR_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_ID_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_POS_LOG_KA_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_POS_LOG_KD_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_LOG_KD_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WEIGHT_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WIDTH_LOG_KA_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WIDTH_LOG_KD_COL))
            For Each peak As PeakGroup In _peakGroups

                resultTable.Rows.Add(New Object() {peak.Color.Name, peak.Id.ToString, peak.PosKa.ToString(_preferences.NumberFormat), peak.PosKd.ToString(_preferences.NumberFormat), peak.KD.ToString(_preferences.NumberFormat), peak.Weight.ToString(_preferences.NumberFormat), String.Format("{0} - {1}", peak.MinKa.ToString(_preferences.NumberFormat), peak.MaxKa.ToString(_preferences.NumberFormat)), String.Format("{0} - {1}", peak.MinKd.ToString(_preferences.NumberFormat), peak.MaxKd.ToString(_preferences.NumberFormat))})
                id += 1
            Next
        Else
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_COLOR_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_ID_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_POS_KA_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_POS_KD_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_KD_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WEIGHT_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WIDTH_KA_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WIDTH_KD_COL))

            For Each peak As PeakGroup In _peakGroups

                resultTable.Rows.Add(New Object() {peak.Color.Name, peak.Id.ToString, Math.Pow(10, peak.PosKa).ToString(_preferences.NumberFormatScientific), Math.Pow(10, peak.PosKd).ToString(_preferences.NumberFormatScientific), Math.Pow(10, peak.KD).ToString(_preferences.NumberFormatScientific), peak.Weight.ToString(_preferences.NumberFormat), String.Format("{0} - {1}", Math.Pow(10, peak.MinKa).ToString(_preferences.NumberFormatScientific), Math.Pow(10, peak.MaxKa).ToString(_preferences.NumberFormatScientific)), String.Format("{0} - {1}", Math.Pow(10, peak.MinKd).ToString(_preferences.NumberFormatScientific), Math.Pow(10, peak.MaxKd).ToString(_preferences.NumberFormatScientific))})
                id += 1
            Next
        End If

        Return resultTable
    End Function

    Private Function CreateSummaryDataTable(ByVal logValues As Boolean) As DataTable

        ' Uses the same columns with the display name added first. Rows are numbered from 1 by
        ' position rather than by group id.
        Dim resultTable As New DataTable(_PRINT_TABLE_NAME)
        Dim id As Integer = 1
        If logValues Then
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_EVALUATION_NAME))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_COLOR_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_ID_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_POS_LOG_KA_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_POS_LOG_KD_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_LOG_KD_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WEIGHT_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WIDTH_LOG_KA_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WIDTH_LOG_KD_COL))
            For Each peak As PeakGroup In _peakGroups

                resultTable.Rows.Add(New Object() {Me.DisplayName, peak.Color.Name, id.ToString(), peak.PosKa.ToString(_preferences.NumberFormat), peak.PosKd.ToString(_preferences.NumberFormat), peak.KD.ToString(_preferences.NumberFormat), peak.Weight.ToString(_preferences.NumberFormat), String.Format("{0} - {1}", peak.MinKa.ToString(_preferences.NumberFormat), peak.MaxKa.ToString(_preferences.NumberFormat)), String.Format("{0} - {1}", peak.MinKd.ToString(_preferences.NumberFormat), peak.MaxKd.ToString(_preferences.NumberFormat))})
                id += 1
            Next
        Else
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_EVALUATION_NAME))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_COLOR_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_ID_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_POS_KA_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_POS_KD_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_KD_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WEIGHT_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WIDTH_KA_COL))
            resultTable.Columns.Add(New DataColumn(_PRINT_TABLE_WIDTH_KD_COL))

            For Each peak As PeakGroup In _peakGroups

                resultTable.Rows.Add(New Object() {Me.DisplayName, peak.Color.Name, id.ToString(), Math.Pow(10, peak.PosKa).ToString(_preferences.NumberFormatScientific), Math.Pow(10, peak.PosKd).ToString(_preferences.NumberFormatScientific), Math.Pow(10, peak.KD).ToString(_preferences.NumberFormatScientific), peak.Weight.ToString(_preferences.NumberFormat), String.Format("{0} - {1}", Math.Pow(10, peak.MinKa).ToString(_preferences.NumberFormatScientific), Math.Pow(10, peak.MaxKa).ToString(_preferences.NumberFormatScientific)), String.Format("{0} - {1}", Math.Pow(10, peak.MinKd).ToString(_preferences.NumberFormatScientific), Math.Pow(10, peak.MaxKd).ToString(_preferences.NumberFormatScientific))})
                id += 1
            Next
        End If

        Return resultTable
    End Function

#End Region

End Class
