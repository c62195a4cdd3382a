Imports ZedGraph
Imports System.Xml

''' <summary>
''' Represents a curve.
''' </summary>
<Serializable()> Public Class Curve : Implements ICloneable, IDisposable

  ''' <summary>
  ''' Has the same value as the Version attribute SaveXML writes; the XML constructor switches on
  ''' that attribute and treats "1" and "2" as older layouts.
  ''' </summary>
  Private Const _FILE_VERSION As String = "3"

  ''' <summary>
  ''' Equals the most negative finite Double; XMax returns it for a curve with no points, so a check
  ''' such as "x &gt; XMax" succeeds for every real x.
  ''' </summary>
  Public Const VALUE_MISSING As Double = -1.7976931348623157E+308
  ''' <summary>
  ''' Equals the largest finite Double and marks a gap: a y of this value means no measurement, and
  ''' while loading, an x of this value marks text that failed to parse. Because it is the largest
  ''' Double it sorts after every real value, which YMin and YMax rely on.
  ''' </summary>
  Public Const CURVE_VALUE_MISSING As Double = 1.7976931348623157E+308

  ''' <summary>
  ''' Set to True by the mutating members and cleared only through the IsDirty setter; not
  ''' serialized, so a deserialized curve starts clean.
  ''' </summary>
  <NonSerialized()> Private _isDirty As Boolean
  Private _name As String = ""
  Private _description As String = ""
  Private _sourceRunID As String = ""
  Private _target As String = ""
  Private _ligand As String = ""
  Private _ligandConcentration As Double = 0
  Private _tag As String = ""

  ''' <summary>
  ''' Parallel lists: index i of _xValues and _yValues form one point, so every insert or removal is
  ''' done on both. The x list must be ascending because BinarySearch is used throughout to locate
  ''' points.
  ''' </summary>
  Private _xValues As New List(Of Double)
  Private _yValues As New List(Of Double)

  ''' <summary>
  ''' Offsets are never folded into the stored values; XArray and YArray add them on read, so they
  ''' move the drawn line without altering the raw data used by Reduce, GetYfromX and similar
  ''' members.
  ''' </summary>
  Private _xOffset As Double = 0
  Private _yOffset As Double = 0

  ''' <summary>
  ''' Untyped lists of CurveEvent and CurveInterval objects; AddCurveEvent, AddCurveInterval and
  ''' CloneEx point each element's Curve back at the owning instance.
  ''' </summary>
  Private _curveEvents As New ArrayList()
  Private _curveIntervals As New ArrayList()
  ''' <summary>
  ''' Raised by UpdateCurveEventsAndIntervals when it drops an event or interval whose Update
  ''' failed; exposed as RemovedCurveEventOrInterval, and nothing in this class clears it.
  ''' </summary>
  Private _removedCurveInterval As Boolean
  ''' <summary>
  ''' Cached chart line built on demand by CreateChartCurve; members that replace the point lists
  ''' set it to Nothing so the next ZedGraphCurve read recreates it. Not serialized.
  ''' </summary>
  <NonSerialized()> Private _chartCurve As LineItem

  Private _visible As Boolean
  Private _color As Color = Color.Black
  Private _lineWidth As Integer = 1
  Private _lineType As Drawing2D.DashStyle = Drawing2D.DashStyle.Solid
  Private _lineVisible As Boolean = True
  Private _symbol As SymbolType = SymbolType.Circle
  Private _symbolSize As Integer = 8
  Private _symbolVisible As Boolean = False
  Private _symbolFill As Boolean = False

  ''' <summary>
  ''' _selected and _highlihted each widen the drawn line in UpdateAppearance; only _selected
  ''' survives serialization and CloneEx.
  ''' </summary>
  Private _selected As Boolean
  <NonSerialized()> Private _highlihted As Boolean

#Region " Constructor(s) / Destructor "

  ''' <summary>Creates a new instance of a curve.</summary>
  Public Sub New()
    ' Only this constructor sets _visible, and every other constructor chains to it, so new curves
    ' start visible.
    _visible = True
  End Sub

  Public Sub New(ByVal runID As String)
    Me.New()
    _sourceRunID = runID
  End Sub

  ''' <summary>Creates a new instance of a curve.</summary>
  Public Sub New(ByVal name As String, ByVal description As String, ByVal runID As String)
    ' Unlike the overload taking a color, this one takes color and symbol from ColorSymbolRotator.
    Me.New(runID)
    _name = name
    _description = description

    _color = ColorSymbolRotator.StaticNextColor
    _symbol = ColorSymbolRotator.StaticNextSymbol

    _xValues = New List(Of Double)
    _yValues = New List(Of Double)
  End Sub

  ''' <summary>
  ''' Creates a new Curve instance
  ''' </summary>
  ''' <param name="name">The name of the curve.</param>
  ''' <param name="description">The description of the curve.</param>
  ''' <param name="runID">The related runID</param>
  ''' <param name="color">Curve color</param>
  Public Sub New(ByVal name As String, ByVal description As String, ByVal runID As String, ByVal color As Color)
    Me.New(runID)
    _name = name
    _description = description
    _color = color

    _xValues = New List(Of Double)
    _yValues = New List(Of Double)
  End Sub

  ''' <summary>
  ''' Creates a new Curve instance
  ''' </summary>
  ''' <param name="name">The name of the curve.</param>
  ''' <param name="description">The description of the curve</param>
  ''' <param name="runID">The related runID</param>
  ''' <param name="color">The color of the curve</param>
  ''' <param name="xValues">List with x-coordinates</param>
  ''' <param name="yValues">List with y-coordinates</param>
  ''' <exception cref="CurveException"></exception>
  Public Sub New(ByVal name As String, ByVal description As String, ByVal runID As String, ByVal color As Color, ByVal xValues As List(Of Double), ByVal yValues As List(Of Double))
    Me.New(name, description, runID, color)
    ' Checked before copying so mismatched lists never reach the point storage.
    If xValues.Count <> yValues.Count Then
      Throw New CurveException(CurveException.CurveExceptionType.XYListUnequalLenths)
    End If
    ' Copies the caller's lists, so later changes to them do not affect this curve;
    ' VerifyCurveData then strips leading gaps and resolves x values that failed to parse.
    _xValues = New List(Of Double)(xValues)
    _yValues = New List(Of Double)(yValues)

    VerifyCurveData()
  End Sub

  ''' <summary>
  ''' Creates a new curve instance from an XML file.
  ''' </summary>
  ''' <param name="curveNode">The root XML element.</param>
  ''' <exception cref="CurveException"></exception>
  Public Sub New(ByVal curveNode As XmlElement)
    Me.New()
    ' The version decides two things below: whether LineVisible is read, and whether points come
    ' from Point elements or from a text block.
    Dim version As String = curveNode.GetAttribute("Version")

    Try
      _name = curveNode.GetAttribute("Name")
      _sourceRunID = curveNode.GetAttribute("SourceRun")
      _target = curveNode.GetAttribute("Target")
      _ligand = curveNode.GetAttribute("Ligand")
      ' Numbers are parsed with the invariant culture to match SaveXML, so a file reads the same
      ' on any machine; a value that fails to parse throws, and the Catch below turns that into a
      ' CurveException.
      _ligandConcentration = Double.Parse(curveNode.GetAttribute("LigandConcentration"), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
      _tag = curveNode.GetAttribute("tag")

      _xOffset = Double.Parse(curveNode.GetAttribute("XOffset"), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
      _yOffset = Double.Parse(curveNode.GetAttribute("YOffset"), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)

      ' Version 1 files carry no LineVisible attribute, so the line is shown for them.
      Select Case version
        Case "1"
          _lineVisible = True
        Case Else
          Dim lineVisibleString As String = curveNode.GetAttribute("LineVisible")
          _lineVisible = Boolean.Parse(lineVisibleString)
      End Select

      Dim value As Double
      Select Case version
        Case "1", "2"
          ' Versions 1 and 2 store each point as a Point element with X and Y attributes; an
          ' unparseable coordinate becomes CURVE_VALUE_MISSING instead of failing the load, and
          ' VerifyCurveData later repairs or drops it.
          Dim points As XmlNodeList = curveNode("Points").GetElementsByTagName("Point")
          For Each pointElement As XmlElement In points
            If Double.TryParse(pointElement.GetAttribute("X"), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo, value) Then
              _xValues.Add(value)
            Else
              _xValues.Add(CURVE_VALUE_MISSING)
            End If
            If Double.TryParse(pointElement.GetAttribute("Y"), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo, value) Then
              _yValues.Add(value)
            Else
              _yValues.Add(CURVE_VALUE_MISSING)
            End If
          Next
        Case Else
          ' Version 3 and later store all points as one text block, parsed by ParsePointsList.
          ParsePointsList(CType(curveNode("Points").InnerText, String))
      End Select

      Dim colorString As String = curveNode.GetAttribute("Color")
      ' SaveXML writes the color as an ARGB integer; a non-numeric value is read as a KnownColor
      ' name instead.
      If IsNumeric(colorString) Then
        _color = Color.FromArgb(Int32.Parse(colorString))
      Else
        _color = Color.FromKnownColor(CType([Enum].Parse(GetType(KnownColor), colorString), KnownColor))
      End If
      _lineWidth = Int32.Parse(curveNode.GetAttribute("LineWidth"))
      _lineType = CType([Enum].Parse(GetType(Drawing2D.DashStyle), curveNode.GetAttribute("LineType")), Drawing2D.DashStyle)
      _visible = Boolean.Parse(curveNode.GetAttribute("Visible"))
      _symbol = CType([Enum].Parse(GetType(SymbolType), curveNode.GetAttribute("Symbol")), SymbolType)
      _symbolSize = Int32.Parse(curveNode.GetAttribute("SymbolSize"))
      _symbolVisible = Boolean.Parse(curveNode.GetAttribute("SymbolVisible"))
      _symbolFill = Boolean.Parse(curveNode.GetAttribute("SymbolFill"))

      ' Description is read unconditionally, CurveEvents only when present, and CurveIntervals
      ' unconditionally again.
      _description = curveNode("Description").InnerText
      Dim eventsElement As XmlElement = curveNode("CurveEvents")
      If Not eventsElement Is Nothing Then
        Dim events As XmlNodeList = eventsElement.GetElementsByTagName("CurveEvent")
        For Each eventElement As XmlElement In events
          Dim curveEvent As New CurveEvent(eventElement, Me)
          _curveEvents.Add(curveEvent)
        Next
      End If

      Dim curveIntervals As XmlNodeList = curveNode("CurveIntervals").GetElementsByTagName("CurveInterval")
      For Each intervalElement As XmlElement In curveIntervals
        Dim curveInterval As New CurveInterval(intervalElement, Me)
        ' Only add curve interval if curve reference is valid
        ' (curve of curve interval is the current curve)
        If Not curveInterval.Curve Is Nothing AndAlso curveInterval.Curve.Name.Equals(_name) Then
          _curveIntervals.Add(curveInterval)
        End If
      Next
      ' Runs after events and intervals are loaded because it ends by calling
      ' UpdateCurveEventsAndIntervals, which may drop those that no longer fit the cleaned points.
      VerifyCurveData()

    Catch ex As Exception
      ' Every failure while reading, including parse and enum errors, surfaces as one
      ' FailedToParseXML CurveException carrying the name read so far and the original exception.
      Throw New CurveException(CurveException.CurveExceptionType.FailedToParseXML, _name, ex)
    End Try
  End Sub

#End Region

#Region " Properties "

#Region " Public Properties "

  Public Property Tag() As String
    Get
      Return _tag
    End Get
    Set(ByVal Value As String)
      _tag = Value
    End Set
  End Property

  Public ReadOnly Property YMin() As Double
    Get
      ' Sorts a copy so the stored order that BinarySearch depends on is untouched.
      ' CURVE_VALUE_MISSING is the largest Double and sorts last, so gaps do not affect the
      ' minimum unless every point is a gap.
      Dim sortedYvalues As New List(Of Double)(_yValues)
      sortedYvalues.Sort()
      Return sortedYvalues.Item(0)
    End Get
  End Property

  Public ReadOnly Property YMax() As Double
    Get
      ' Same sorted copy as YMin; the loop steps back from the end over gap markers, which all
      ' sort to the top. Example: sorted [1, 3, MISSING, MISSING] ends with i = 3 and returns 3.
      Dim sortedYvalues As New List(Of Double)(_yValues)
      sortedYvalues.Sort()
      Dim i As Integer = 1
      While sortedYvalues.Item(sortedYvalues.Count - i) = CURVE_VALUE_MISSING
        i += 1
      End While
      Return sortedYvalues.Item(sortedYvalues.Count - i)
    End Get
  End Property

  Public ReadOnly Property YMean() As Double
    Get
      ' Averages only non-gap values: y = [2, MISSING, 4] gives 3. With no real values the
      ' division is 0/0, which yields NaN for Double.
      Dim sum As Double = 0
      Dim numberOfPoints As Integer = 0
      For Each yValue As Double In _yValues
        If yValue <> Curve.CURVE_VALUE_MISSING Then
          sum = sum + yValue
          numberOfPoints += 1
        End If
      Next
      Return sum / numberOfPoints
    End Get
  End Property

  Public Property RemovedCurveEventOrInterval() As Boolean
    Get
      ' Reads the flag set by UpdateCurveEventsAndIntervals; callers reset it through the setter.
      Return _removedCurveInterval
    End Get
    Set(ByVal Value As Boolean)
      _removedCurveInterval = Value
    End Set
  End Property

  Public ReadOnly Property XMax() As Double
    Get
      ' Returns the last stored x, which is the maximum only because the x list is ascending; the
      ' offset is not applied.
      If _xValues.Count > 0 Then
        Return _xValues.Item(_xValues.Count - 1)
      End If

      Return Curve.VALUE_MISSING
    End Get
  End Property

  Public ReadOnly Property XMin() As Double
    Get
      ' On an empty curve XMin is the largest Double and XMax the most negative, so range checks
      ' such as "x < XMin OrElse x > XMax" in Split and GetIndexFromXvalue reject every x.
      If _xValues.Count > 0 Then
        Return _xValues.Item(0)
      End If

      Return Curve.CURVE_VALUE_MISSING
    End Get
  End Property

  Public Property LigandConcentration() As Double
    Get
      Return _ligandConcentration
    End Get
    Set(ByVal Value As Double)
      _ligandConcentration = Value
    End Set
  End Property

  Public Property Target() As String
    Get
      Return _target
    End Get
    Set(ByVal Value As String)
      _target = Value
    End Set
  End Property

  Public Property Ligand() As String
    Get
      Return _ligand
    End Get
    Set(ByVal Value As String)
      _ligand = Value
    End Set
  End Property

  Public Property IsDirty() As Boolean
    Get
      ' Marks unsaved changes; mutating members set it, and the owner clears it through this
      ' setter.
      Return _isDirty
    End Get
    Set(ByVal Value As Boolean)
      _isDirty = Value
    End Set
  End Property

  Default Public ReadOnly Property GetCurveInterval(ByVal name As String) As CurveInterval
    Get
      ' Default property, so curve("name") looks up an interval by exact, case-sensitive name and
      ' yields Nothing when none matches.
      Dim result As CurveInterval = Nothing
      If FindCurveInterval(name, result) Then
        Return result
      End If
      Return Nothing
    End Get
  End Property

  Public ReadOnly Property CurveIntervals() As ArrayList
    Get
      ' ArrayList.Clone is shallow: callers get their own list to iterate while the curve adds or
      ' removes entries, but the interval and event objects themselves are shared.
      Return CType(_curveIntervals.Clone(), ArrayList)
    End Get
  End Property

  Public ReadOnly Property CurveEvents() As ArrayList
    Get
      Return CType(_curveEvents.Clone(), ArrayList)
    End Get
  End Property

  Public Property RunID() As String
    Get
      Return _sourceRunID
    End Get
    Set(ByVal Value As String)
      _sourceRunID = Value
    End Set
  End Property

  <System.Xml.Serialization.XmlIgnore()> ReadOnly Property ZedGraphCurve() As LineItem
    Get
      ' Builds the chart line on first use, then reapplies selection and highlight widths on every
      ' read, so the caller always receives the current emphasis.
      If _chartCurve Is Nothing Then
        _chartCurve = CreateChartCurve()
      End If
      UpdateAppearance()
      Return _chartCurve
    End Get
  End Property

  Public Property ZedGraphSelected() As Boolean
    Get
      Return _selected
    End Get
    Set(ByVal Value As Boolean)
      ' Changing selection or highlight reapplies line and symbol widths at once through
      ' UpdateAppearance.
      _selected = Value
      UpdateAppearance()
    End Set
  End Property

  Public Property ZedGraphHighlighted() As Boolean
    Get
      Return _highlihted
    End Get
    Set(ByVal Value As Boolean)
      _highlihted = Value
      UpdateAppearance()
    End Set
  End Property

  Public Property ZedGraphSymbol() As SymbolType
    Get
      Return _symbol
    End Get
    Set(ByVal Value As SymbolType)
      ' Each style setter stores the field and, only if the chart line already exists, mirrors the
      ' value onto it; otherwise CreateChartCurve picks the field up when the line is first built.
      _symbol = Value
      If Not _chartCurve Is Nothing Then
        _chartCurve.Symbol.Type = Value
      End If
      _isDirty = True
    End Set
  End Property

  Public Property ZedGraphSymbolSize() As Integer
    Get
      Return _symbolSize
    End Get
    Set(ByVal Value As Integer)
      _symbolSize = Value
      If Not _chartCurve Is Nothing Then
        _chartCurve.Symbol.Size = Value
      End If
      _isDirty = True
    End Set
  End Property

  Public Property ZedGraphSymbolVisible() As Boolean
    Get
      Return _symbolVisible
    End Get
    Set(ByVal Value As Boolean)
      _symbolVisible = Value
      If Not _chartCurve Is Nothing Then
        _chartCurve.Symbol.IsVisible = value
      End If
      _isDirty = True
    End Set
  End Property

  Public Property ZedGraphSymbolFilled() As Boolean
    Get
      Return _symbolFill
    End Get
    Set(ByVal Value As Boolean)
      _symbolFill = Value
      If Not _chartCurve Is Nothing Then
        If Value Then
          _chartCurve.Symbol.Fill.Type = FillType.Solid
        Else
          _chartCurve.Symbol.Fill.Type = FillType.None
        End If
      End If
      _isDirty = True
    End Set
  End Property

  Public Property ZedGraphLineWidth() As Integer
    Get
      Return _lineWidth
    End Get
    Set(ByVal Value As Integer)
      ' Besides mirroring the width, this reapplies the selection emphasis, which is computed from
      ' _lineWidth, and updates every interval.
      _lineWidth = Value
      If Not _chartCurve Is Nothing Then
        _chartCurve.Line.Width = CSng(Value)
      End If
      _isDirty = True

      UpdateAppearance()
      For Each curveInterval As CurveInterval In _curveIntervals
        curveInterval.Update()
      Next
    End Set
  End Property

  Public Property ZedGraphLineType() As Drawing2D.DashStyle
    Get
      Return _lineType
    End Get
    Set(ByVal Value As Drawing2D.DashStyle)
      _lineType = Value
      If Not _chartCurve Is Nothing Then
        _chartCurve.Line.Style = Value
      End If
      _isDirty = True
    End Set
  End Property

  Public Property ZedGraphColor() As Color
    Get
      Return _color
    End Get
    Set(ByVal Value As Color)
      _color = Value
      If Not _chartCurve Is Nothing Then
        _chartCurve.Color = value
      End If
      _isDirty = True
    End Set
  End Property

  Public Property Visible() As Boolean
    Get
      Return _visible
    End Get
    Set(ByVal Value As Boolean)
      _visible = Value
      If Not _chartCurve Is Nothing Then
        _chartCurve.IsVisible = value ' Visible handles data symbols
        _chartCurve.Label.IsVisible = value ' Visible handles curve name visibility
      End If

      'when a curve becomes visible/invisible, make the intervals visible
      SetIntervalVisibility(value)

      _isDirty = True
    End Set
  End Property


  Public Property ZedGraphLineVisible() As Boolean
    Get
      Return _lineVisible
    End Get
    Set(ByVal Value As Boolean)
      _lineVisible = Value
      If Not _chartCurve Is Nothing Then
        _chartCurve.Line.IsVisible = Value
      End If
      _isDirty = True
    End Set
  End Property

  Public ReadOnly Property NumberOfPoints() As Integer
    Get
      Return _xValues.Count
    End Get
  End Property

  Public Property Name() As String
    Get
      Return _name
    End Get
    Set(ByVal Value As String)
      ' Keeps the legend text in step with the curve name.
      _name = Value
      If Not _chartCurve Is Nothing Then
        _chartCurve.Label.Text = value
      End If
      _isDirty = True
    End Set
  End Property

  Public Property Description() As String
    Get
      Return _description
    End Get
    Set(ByVal Value As String)
      _description = Value
      _isDirty = True
    End Set
  End Property

  Public Property OffsetX() As Double
    Get
      Return _xOffset
    End Get
    Set(ByVal Value As Double)
      ' The offset only changes what XArray and YArray return; the chart points are rebuilt from
      ' those arrays and events and intervals are revalidated, which may remove any whose Update
      ' now fails.
      _xOffset = Value
      _isDirty = True
      UpdateChartCurveValues()
      UpdateCurveEventsAndIntervals()
    End Set
  End Property

  Public Property OffsetY() As Double
    Get
      Return _yOffset
    End Get
    Set(ByVal value As Double)
      ' Same as OffsetX for the y direction; gap markers are left untouched by YArray.
      _yOffset = value
      _isDirty = True
      UpdateChartCurveValues()
      UpdateCurveEventsAndIntervals()
    End Set
  End Property

#End Region

#End Region

#Region " Public Methods "

  ''' <summary>
  ''' After Dispose the point lists are Nothing, so any member that reads them afterwards fails; the
  ''' chart line cache is dropped and every event and interval is disposed in turn.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    _xValues = Nothing
    _yValues = Nothing
    _chartCurve = Nothing
    For Each curveEvent As CurveEvent In _curveEvents
      curveEvent.Dispose()
    Next
    For Each curveInterval As CurveInterval In _curveIntervals
      curveInterval.Dispose()
    Next
  End Sub

  ''' <summary>
  ''' Differentiates this curve and returns the result
  ''' </summary>
  ''' <returns>Differentiated curve</returns>
  ''' <exception cref="CurveException"></exception>
  Public Function Differentiate() As Curve
    ' The central slope needs a neighbour on each side, so fewer than three points cannot yield
    ' any value.
    If _xValues.Count < 3 Then
      ' not enough data points to differentiate
      Throw New CurveException(CurveException.CurveExceptionType.NotEnoughDataPoints)
    End If
    ' Cloning keeps style, metadata, events and intervals; only the point lists are replaced.
    Dim diffCurve As Curve = CloneEx()
    diffCurve.Name = "Differentiated " + diffCurve.Name
    diffCurve._xValues = New List(Of Double)
    diffCurve._yValues = New List(Of Double)

    'differentiate
    Dim i As Integer
    Dim prevMissing As Boolean = True
    Dim currentX As Double
    Dim currentValue As Double
    ' These arrays include the offsets; a y offset cancels out in the differences.
    Dim xArr() As Double = XArray
    Dim yArr() As Double = YArray
    ' Each interior point gets the mean of its left and right slopes. Example: x = [0, 1, 2], y =
    ' [0, 1, 4] gives ((1 - 0)/1 + (4 - 1)/1) / 2 = 2 at x = 1; the two end points get no value.
    For i = 1 To _xValues.Count - 2
      If yArr(i - 1) <> CURVE_VALUE_MISSING AndAlso _
      yArr(i) <> CURVE_VALUE_MISSING AndAlso _
      yArr(i + 1) <> CURVE_VALUE_MISSING Then
        currentX = xArr(i)
        currentValue = (((yArr(i) - yArr(i - 1)) / (xArr(i) - xArr(i - 1))) + ((yArr(i + 1) - yArr(i)) / (xArr(i + 1) - xArr(i)))) / 2
        diffCurve.AppendDataPoint(currentX, currentValue)
        prevMissing = False
      Else
        ' A run of points whose three-point window touches a gap collapses to a single gap marker
        ' at the first such x; prevMissing starts True so gaps at the start produce no marker.
        If Not prevMissing Then
          diffCurve.AppendDataPoint(xArr(i), CURVE_VALUE_MISSING)
          prevMissing = True
        End If
      End If
    Next

    'check if any value left in differentiated curve
    If diffCurve.NumberOfPoints = 0 Then
      Throw New CurveException(CurveException.CurveExceptionType.NotEnoughDataPoints)
    End If

    'remove all points on the end because they are no correctly differentiated
    While diffCurve._yValues.Item(diffCurve._xValues.Count - 1) = CURVE_VALUE_MISSING
      diffCurve._yValues.RemoveAt(diffCurve._xValues.Count - 1)
      diffCurve._xValues.RemoveAt(diffCurve._xValues.Count - 1)
    End While
    Return diffCurve
  End Function

  ''' <summary>Reduces the amount of data
  ''' points of the curve by combining n points to 1 point. n= reduction factor</summary>
  ''' <param name="factor">Reduction factor.</param>
  ''' <remarks>Raises an exception when factor < or = 0
  ''' Raises an exception when factor > available datapoints</remarks>
  ''' <exception cref="CurveException"></exception>
  Public Sub ReduceFrequency(ByVal factor As Integer)
    Dim count As Integer ' counter how many points added to current point
    Dim newXValues As New List(Of Double)
    Dim newYValues As New List(Of Double)
    ' A factor of 1 leaves the curve unchanged, so it returns before touching points, events or
    ' the chart.
    If factor <= 0 Then
      Throw New CurveException(CurveException.CurveExceptionType.InvalidReductionFactor)
    End If
    If factor = 1 Then
      Return
    End If

    count = 0
    Dim currentXValue As Double
    Dim currentYValue As Double
    Dim i As Integer
    ' Sums x and y over runs of up to factor real points and emits their means. Example with
    ' factor 2 and x = [0, 1, 2, 3, 4] without gaps: 0 and 1 become 0.5, 2 and 3 become 2.5, and
    ' the leftover 4 is emitted alone after the loop, giving [0.5, 2.5, 4].
    For i = 0 To _xValues.Count - 1
      ' A full group is flushed at the start of the next iteration, before the current point is
      ' examined.
      If count = factor Then
        newXValues.Add(currentXValue / factor)
        newYValues.Add(currentYValue / factor)
        currentXValue = 0
        currentYValue = 0
        count = 0
      End If
      ' A gap ends the current group early: the partial group is emitted with its own count, then
      ' a gap marker is placed midway between the gap's x and the next x so the gap survives the
      ' reduction.
      If _yValues(i) = CURVE_VALUE_MISSING Then
        If count > 0 Then
          newXValues.Add(currentXValue / count)
          newYValues.Add(currentYValue / count)
        End If
        If i + 1 <= _xValues.Count - 1 Then
          ' no additional point needed when last point on curve is missing
          newXValues.Add((_xValues(i) + _xValues(i + 1)) / 2)
          newYValues.Add(CURVE_VALUE_MISSING)
        End If
        currentXValue = 0
        currentYValue = 0
        count = 0
      Else
        currentXValue += _xValues(i)
        currentYValue += _yValues(i)
        count = count + 1
      End If
    Next

    ' Emits the group still open after the loop, whether partial or full.
    If count > 0 Then
      newXValues.Add(currentXValue / count)
      newYValues.Add(currentYValue / count)
    End If
    _xValues = newXValues
    _yValues = newYValues
    ' The point lists were replaced, so the cached chart line is dropped and rebuilt on next use.
    _chartCurve = Nothing

    'update curve events
    Dim j As Integer
    For Each curveEvent As CurveEvent In _curveEvents
      ' Snaps each event onto a surviving point: the first x at or above the old event time, moved
      ' further right past gap markers. Event times beyond the last point are left as they are.
      j = _xValues.BinarySearch(curveEvent.EventTime)
      'correct index, because binary search doesn't find first index when there are more equal elements
      If j < 0 Then
        j = Not (j)
      End If
      'event point stays the same
      If j <= _xValues.Count - 1 Then
        While _yValues(j) = CURVE_VALUE_MISSING
          j += 1
        End While
        curveEvent.EventTime = _xValues(j)
      End If
    Next

    'update curve intervals and curve events based on new data points
    UpdateCurveEventsAndIntervals()
  End Sub

  ''' <summary>Splits current curve into 2 curves</summary>
  ''' <param name="xValue">The splitting x-Value.</param>
  ''' <param name="firstCurvePart">The original curve will
  ''' be split into 2 parts. First part will be put in firstCurvePart, second part
  ''' will be put in the original curve</param>
  ''' <returns>Returns true when the split could be made, otherwise false.</returns>
  Public Function Split(ByVal xValue As Double, ByRef firstCurvePart As Curve) As Boolean
    ' Names the first part "Split " plus the current name and keeps the split point in both parts.
    Dim name As String = "Split " + _name
    Return Split(xValue, firstCurvePart, name, True)
  End Function

  ''' <summary>
  ''' Splits current curve into 2 curves
  ''' </summary>
  ''' <param name="xValue">The splitting x-Value.</param>
  ''' <param name="firstCurvePart">The original curve will
  ''' be split into 2 parts. First part will be put in firstCurvePart, second part
  ''' will be put in the original curve</param>
  ''' <param name="splitName">The name of the new curve</param>
  ''' <param name="keepSplitPoint">False= no value left in the 2 children curves</param>
  ''' <returns>Returns true when the split could be made, otherwise false.</returns>
  Public Function Split(ByVal xValue As Double, ByRef firstCurvePart As Curve, ByVal splitName As String, ByVal keepSplitPoint As Boolean) As Boolean
    ' Needs at least two points and an x inside [XMin, XMax]; on failure firstCurvePart is Nothing
    ' and the curve is unchanged.
    If _xValues.Count < 2 Then
      firstCurvePart = Nothing
      Return False
    End If
    If xValue < XMin OrElse xValue > XMax Then
      firstCurvePart = Nothing
      Return False
    End If

    ' Copies the points from XMin up to xValue into the new curve; Copy returns Nothing when
    ' either end falls outside the curve.
    Dim splittedCurve As Curve = Copy(splitName, XMin, xValue - XMin)
    If Not splittedCurve Is Nothing AndAlso splittedCurve.NumberOfPoints > 0 Then
      splittedCurve.Description = "Splitted from " + _name
      If keepSplitPoint Then
        ' This Reduce keeps only the points from the one at or below xValue through the end, so an
        ' existing point at xValue ends up in both curves; with keepSplitPoint False,
        ' removeFirstValue moves the start one point right and drops it here.
        Reduce(xValue, XMax)
      Else
        Reduce(xValue, XMax, True, False)
      End If
    Else
      firstCurvePart = Nothing
      Return False
    End If
    firstCurvePart = splittedCurve
    Return True
  End Function

  ''' <summary>
  ''' Splits current curve into 2 curves. Returns the last
  ''' part of the curve
  ''' </summary>
  ''' <param name="xValue">The splitting x-Value.</param>
  ''' <param name="lastCurvePart">Last part of the curve</param>
  ''' <param name="splitName">The splittingname.</param>
  ''' <param name="keepSplitPoint">False= no value left in the 2 children curves</param>
  ''' <returns>Returns true when the split could be made, otherwise false.</returns>
  Public Function SplitReverse(ByVal xValue As Double, ByRef lastCurvePart As Curve, ByVal splitName As String, ByVal keepSplitPoint As Boolean) As Boolean
    If _xValues.Count < 2 Then
      lastCurvePart = Nothing
      Return False
    End If
    If xValue < XMin OrElse xValue > XMax Then
      lastCurvePart = Nothing
      Return False
    End If

    ' Copies from xValue to XMax into the new curve; this curve is then cut back to XMin through
    ' the point at or above xValue, and removeLastValue drops that last point when keepSplitPoint
    ' is False.
    Dim splittedCurve As Curve = Copy(splitName, xValue)
    If Not splittedCurve Is Nothing AndAlso splittedCurve.NumberOfPoints > 0 Then
      splittedCurve.Description = "Splitted from " + _name
      If keepSplitPoint Then
        Reduce(XMin, xValue)

      Else
        Reduce(XMin, xValue, False, True)
      End If
    Else
      lastCurvePart = Nothing
      Return False
    End If

    lastCurvePart = splittedCurve
    Return True
  End Function


  ''' <summary>
  ''' Joins another curve onto the start or end of this one; the argument curve is changed too,
  ''' since a shared join point may be removed from its lists.
  ''' </summary>
  Public Sub Concat(ByVal curve As Curve)
    'Check overlap
    Dim newIntervalSortedList As New SortedList(Of String, CurveInterval)()

    'modify concat when last datapoint of 1 curve = first datapoint of other curve
    If _xValues.Item(NumberOfPoints - 1) = curve._xValues.Item(0) AndAlso _
    _yValues.Item(NumberOfPoints - 1) = curve._yValues.Item(0) Then
      ' When the curves meet at an identical point, the duplicate is dropped from this curve if it
      ' has more points, otherwise from the argument curve.
      If NumberOfPoints > curve.NumberOfPoints Then
        ' delete last datapoint of current curve
        _yValues.RemoveAt(NumberOfPoints - 1)
        _xValues.RemoveAt(NumberOfPoints - 1)
      Else
        ' delete first datapoint of other curve
        curve._yValues.RemoveAt(0)
        curve._xValues.RemoveAt(0)
      End If
    ElseIf _xValues.Item(0) = curve._xValues.Item(curve.NumberOfPoints - 1) AndAlso _
    _yValues.Item(0) = curve._yValues.Item(curve.NumberOfPoints - 1) Then
      ' Same rule for the case where the argument curve ends exactly where this curve begins.
      If NumberOfPoints > curve.NumberOfPoints Then
        ' delete first datapoint of current curve
        _yValues.RemoveAt(0)
        _xValues.RemoveAt(0)
      Else
        ' delete last datapoint of other curve 
        curve._yValues.RemoveAt(curve.NumberOfPoints - 1)
        curve._xValues.RemoveAt(curve.NumberOfPoints - 1)
      End If
    End If

    ' Throws unless the argument lies entirely before or entirely after this curve. Example: this
    ' spans 0..5 and the argument 3..8, so neither side holds and CurveOverlap is thrown; 0..5 and
    ' 6..8 pass.
    If ((curve.XMin < XMin AndAlso curve.XMax < XMin) OrElse (curve.XMin > XMax AndAlso curve.XMax > XMax)) = False Then
      Throw New CurveException(CurveException.CurveExceptionType.CurveOverlap)
    End If

    'Concat new datapoints to the existing list
    If curve.XMin > XMax Then
      ' Appending after the last point or inserting before the first keeps the x list ascending.
      _xValues.AddRange(curve.XArray)
      _yValues.AddRange(curve.YArray)
    Else
      _xValues.InsertRange(0, curve.XArray)
      _yValues.InsertRange(0, curve.YArray)
    End If

    'Concat intervals from a to this curve
    For Each curveInterval As CurveInterval In curve.CurveIntervals
      '#Bugfix # 1353
      Dim newCurveInterval As CurveInterval = CType(curveInterval.Clone(), CurveInterval)
      ' Clones are recorded under their original name before AddCurveInterval may rename them with
      ' a "(n)" suffix; the loop below uses these names to rewire base links.
      newIntervalSortedList.Add(newCurveInterval.Name, newCurveInterval)
      Me.AddCurveInterval(newCurveInterval, True)
    Next

    'Patch for making base curveintervals point to this one and not the one from 'curve'
    For Each curveInterval As CurveInterval In newIntervalSortedList.Values
      ' A cloned interval still refers to its base in the argument curve; the base is looked up by
      ' name among the clones so the link points into this curve instead.
      If curveInterval.HasBaseInterval Then
        Dim baseInterval As CurveInterval = newIntervalSortedList(curveInterval.BaseInterval.Name)
        If baseInterval Is Nothing Then
          curveInterval.RemoveBaseInterval()
        Else
          curveInterval.UpdateBaseCurveInterval(baseInterval)
        End If
      End If
    Next

    'Concat events from b to this curve
    For Each curveEvent As CurveEvent In curve.CurveEvents
      'Bugfix # 1353
      Dim newCurveEvent As CurveEvent = CType(curveEvent.Clone(), CurveEvent)
      ' makeUnique True means a clashing name gets a "(n)" suffix instead of the event being
      ' rejected.
      Me.AddCurveEvent(newCurveEvent, True)
    Next

    ' Points changed, so the chart line is rebuilt on next use.
    _chartCurve = Nothing
    _isDirty = True
  End Sub


#Region " Xml Serialization & persistence "

  ''' <summary>
  ''' Appends one Curve element under parentNode in the version 3 layout that the XML constructor
  ''' reads back.
  ''' </summary>
  Public Sub SaveXML(ByVal parentNode As XmlNode)
    Try
      Dim curveElement As XmlElement = parentNode.OwnerDocument.CreateElement("Curve")
      curveElement.SetAttribute("Version", "3")
      parentNode.AppendChild(curveElement)

      'write name
      curveElement.SetAttribute("Name", _name)
      curveElement.SetAttribute("SourceRun", _sourceRunID)
      curveElement.SetAttribute("Target", _target)
      curveElement.SetAttribute("Ligand", _ligand)
      ' Numbers are written with the invariant culture so the constructor's invariant parsing
      ' reads them on any machine.
      curveElement.SetAttribute("LigandConcentration", _ligandConcentration.ToString(Globalization.NumberFormatInfo.InvariantInfo))
      curveElement.SetAttribute("tag", _tag)

      curveElement.SetAttribute("XOffset", _xOffset.ToString(Globalization.NumberFormatInfo.InvariantInfo))
      curveElement.SetAttribute("YOffset", _yOffset.ToString(Globalization.NumberFormatInfo.InvariantInfo))

      ' Color is stored as an ARGB integer; the constructor also accepts a KnownColor name here.
      curveElement.SetAttribute("Color", _color.ToArgb().ToString())
      curveElement.SetAttribute("LineWidth", _lineWidth.ToString(Globalization.NumberFormatInfo.InvariantInfo))
      curveElement.SetAttribute("LineType", _lineType.ToString())
      curveElement.SetAttribute("LineVisible", _lineVisible.ToString())
      curveElement.SetAttribute("Visible", _visible.ToString())
      curveElement.SetAttribute("Symbol", _symbol.ToString())
      curveElement.SetAttribute("SymbolSize", _symbolSize.ToString(Globalization.NumberFormatInfo.InvariantInfo))
      curveElement.SetAttribute("SymbolVisible", _symbolVisible.ToString())
      curveElement.SetAttribute("SymbolFill", _symbolFill.ToString())

      Dim descriptionElement As XmlElement = parentNode.OwnerDocument.CreateElement("Description")
      descriptionElement.InnerText = _description
      curveElement.AppendChild(descriptionElement)

      Dim pointsElement As XmlElement = parentNode.OwnerDocument.CreateElement("Points")
      curveElement.AppendChild(pointsElement)
      ' One point per line, x and y separated by a tab and lines by LF, which is exactly how
      ' ParsePointsList splits them; Trim removes the trailing LF.
      Dim listBuilder As New Text.StringBuilder()
      For i As Integer = 0 To _xValues.Count - 1
        listBuilder.Append(_xValues(i).ToString(Globalization.NumberFormatInfo.InvariantInfo))
        listBuilder.Append(ControlChars.Tab)
        listBuilder.Append(_yValues(i).ToString(Globalization.NumberFormatInfo.InvariantInfo))
        listBuilder.Append(ControlChars.Lf)
      Next i
      pointsElement.InnerText = listBuilder.ToString.Trim()

      Dim curveEventsElement As XmlElement = parentNode.OwnerDocument.CreateElement("CurveEvents")
      curveElement.AppendChild(curveEventsElement)
      For Each curveEvent As CurveEvent In _curveEvents
        curveEvent.SaveXML(curveEventsElement)
      Next

      Dim curveIntervalsElement As XmlElement = parentNode.OwnerDocument.CreateElement("CurveIntervals")
      curveElement.AppendChild(curveIntervalsElement)
      For Each curveInterval As CurveInterval In _curveIntervals
        curveInterval.SaveXML(curveIntervalsElement)
      Next

    Catch ex As Exception
      ' Rethrows unchanged; by then the Curve element may already be appended to parentNode with
      ' only part of its content.
      Throw
    End Try
  End Sub

#End Region

#Region " Curve Event & Curve Interval Support "

  ''' <summary>
  ''' Removes the curve interval with the given name from the curve. Intervals
  ''' that use it as base interval lose their base interval.
  ''' </summary>
  ''' <param name="name"></param>
  Public Sub RemoveCurveInterval(ByVal name As String)
    Dim interval As CurveInterval = Nothing
    If FindCurveInterval(name, interval) Then
      ' Intervals that use this one as their base are detached first so none keeps pointing at an
      ' interval no longer in the curve.
      If interval.IsBaseInterval Then
        For Each curveInterval As CurveInterval In _curveIntervals
          If curveInterval.HasBaseInterval AndAlso curveInterval.BaseInterval Is interval Then
            curveInterval.RemoveBaseInterval()
          End If
        Next
      End If
      ' If this interval is relative to a base, that base is told to drop its relative link.
      If Not interval.BaseInterval Is Nothing Then
        interval.BaseInterval.RemoveRelativeInterval()
      End If
      _curveIntervals.Remove(interval)
      _isDirty = True
    End If
  End Sub

  Public Function AddCurveInterval(ByVal interval As CurveInterval) As Boolean
    ' Without makeUnique a name already present is rejected and False is returned.
    Return AddCurveInterval(interval, False)
  End Function

  Public Function AddCurveInterval(ByVal interval As CurveInterval, ByVal makeUnique As Boolean) As Boolean
    Dim firstInterval As CurveInterval = Nothing
    Dim num As Integer = 1
    ' A new name is added as is and the curve is marked dirty.
    If Not FindCurveInterval(interval.Name, firstInterval) Then
      interval.Curve = Me
      _curveIntervals.Add(interval)
      _isDirty = True
      Return True
    Else
      ' With makeUnique the name gets the smallest free suffix from 2 up. Example: if "Peak" and
      ' "Peak(2)" exist, the interval becomes "Peak(3)". With makeUnique False and a clashing name
      ' the function reaches its end and returns the default False.
      If makeUnique Then
        interval.Curve = Me
        Do
          num = num + 1
        Loop Until Not FindCurveInterval(String.Format("{0}({1})", interval.Name, num.ToString), firstInterval)
        interval.Name = String.Format("{0}({1})", interval.Name, num.ToString)
        _curveIntervals.Add(interval)
        Return True
      End If
    End If
  End Function

  Public Sub RemoveCurveEvent(ByVal name As String)
    Dim curveEvent As CurveEvent = Nothing
    If FindCurveEvent(name, curveEvent) Then
      _curveEvents.Remove(curveEvent)
      _isDirty = True
    End If
  End Sub

  Public Function AddCurveEvent(ByVal curveEvent As CurveEvent, ByVal makeUnique As Boolean) As Boolean
    Dim num As Integer = 1
    Dim firstEvent As CurveEvent = Nothing
    ' Same naming rule as AddCurveInterval: a new name is added, a clash is rejected or suffixed
    ' with the first free "(n)" from 2 up.
    If Not FindCurveEvent(curveEvent.Name, firstEvent) Then
      curveEvent.Curve = Me
      _curveEvents.Add(curveEvent)
      _isDirty = True
      Return True
    Else
      If makeUnique Then
        curveEvent.Curve = Me
        Do
          num = num + 1
        Loop Until Not FindCurveEvent(String.Format("{0}({1})", curveEvent.Name, num.ToString), firstEvent)
        curveEvent.Name = String.Format("{0}({1})", curveEvent.Name, num.ToString)
        _curveEvents.Add(curveEvent)
        Return True
      End If
    End If
    Return False
  End Function

  Public Function AddCurveEvent(ByVal curveEvent As CurveEvent) As Boolean
    Return AddCurveEvent(curveEvent, False)
  End Function

  Public Function ContainsEventName(ByVal name As String) As Boolean

    Dim mEvent As CurveEvent = Nothing
    Return FindCurveEvent(name, mEvent)

  End Function

  Public Function GetUniqueEventName(ByVal name As String) As String
    Dim allNameSet As Boolean = False  'Checks if flow needs to be continued or the unique name is found
    Dim num As Integer = 1
    Dim eventName As String

    ' Returns name unchanged when no event uses it, otherwise the first of name(2), name(3) and so
    ' on that is free, the same scheme AddCurveEvent uses.
    If Not ContainsEventName(name) Then
      Return name
    End If

    Do
      num = num + 1
      eventName = name + String.Format("({0})", num.ToString)
      allNameSet = Not ContainsEventName(eventName)
    Loop While Not allNameSet

    Return eventName
  End Function
#End Region

  Public Overloads Function GetYValue(ByVal xValue As Double, ByVal allowInterpolation As Boolean, ByRef yvalue As Double) As Boolean
    ' Without ignoreMissingValue, a gap next to xValue makes the interpolated result
    ' CURVE_VALUE_MISSING while still returning True.
    Return GetYValue(xValue, allowInterpolation, False, yvalue)
  End Function

  Public Overloads Function GetYValue(ByVal xValue As Double, ByVal allowInterpolation As Boolean, ByVal ignoreMissingValue As Boolean, ByRef yvalue As Double) As Boolean
    If allowInterpolation Then
      Return GetYfromX(xValue, yvalue, ignoreMissingValue)
    Else
      ' Without interpolation only an exact stored x counts; a gap there returns False and leaves
      ' yvalue untouched.
      Dim i As Integer = _xValues.BinarySearch(xValue)
      If i < 0 Then
        Return False
      Else
        If _yValues(i) = CURVE_VALUE_MISSING Then
          Return False
        Else
          yvalue = _yValues(i)
          Return True
        End If
      End If
    End If
  End Function

  ''' <summary>
  ''' Returns the stored points between startXValue and endXValue with gaps removed, optionally
  ''' padded with interpolated boundary values; offsets are not applied.
  ''' </summary>
  Public Sub GetCurveValues(ByVal startXValue As Double, ByVal endXValue As Double, ByVal interpolateBoundaries As Boolean, _
  ByRef xValues() As Double, ByRef yValues() As Double)
    Dim startInterpolate As Boolean = True
    Dim endInterpolate As Boolean = True

    ' An empty or reversed range throws.
    If startXValue >= endXValue Then
      Throw New CurveException(CurveException.CurveExceptionType.StartValueLargerThanEndValue)
    End If

    Dim startIndex As Integer = _xValues.BinarySearch(startXValue)
    Dim endIndex As Integer = _xValues.BinarySearch(endXValue)

    ' A negative BinarySearch result is complemented to the first point after startXValue;
    ' startInterpolate False then records that the start had no exact hit.
    If startIndex < 0 Then
      startIndex = Not startIndex
      startInterpolate = False
    End If
    ' Complemented and stepped back one, so the end becomes the last point before endXValue;
    ' endInterpolate False records that there was no exact hit.
    If endIndex < 0 Then
      endIndex = (Not endIndex) - 1
      endInterpolate = False
    End If

    ' Works on copies cut to indices startIndex..endIndex inclusive. Example: x = [0, 1, 2, 3],
    ' range 0.5 to 2.5: the start search gives -2, so startIndex 1; the end gives -4, so endIndex
    ' 2; x = [1, 2] is kept.
    Dim curveValuesY As New List(Of Double)(_yValues)
    Dim curveValuesX As New List(Of Double)(_xValues)
    curveValuesY.RemoveRange(0, startIndex)
    curveValuesX.RemoveRange(0, startIndex)
    curveValuesY.RemoveRange(endIndex - startIndex + 1, curveValuesY.Count - (endIndex - startIndex + 1))
    curveValuesX.RemoveRange(endIndex - startIndex + 1, curveValuesX.Count - (endIndex - startIndex + 1))

    ' remove all missing values
    Dim i As Integer = 0
    If Not curveValuesY Is Nothing AndAlso curveValuesY.Count > 0 Then
      ' Gap markers are removed in place; i is stepped back after each removal so the element that
      ' shifted into position i is checked as well.
      While i <= curveValuesY.Count - 1
        If curveValuesY.Item(i) = CURVE_VALUE_MISSING Then
          curveValuesY.RemoveAt(i)
          curveValuesX.RemoveAt(i)
          i -= 1
        End If
        i += 1
      End While
    End If
    curveValuesY.TrimExcess()
    curveValuesX.TrimExcess()

    xValues = curveValuesX.ToArray()
    yValues = curveValuesY.ToArray()

    ' A boundary value is added only where that boundary had no exact hit and GetYfromX produced a
    ' value. In the example above both ends qualify, giving x = [0.5, 1, 2, 2.5].
    If interpolateBoundaries Then
      Dim yStart, yEnd As Double
      Dim hasValueStart As Boolean
      Dim hasValueEnd As Boolean

      If (GetYfromX(startXValue, yStart)) Then
        hasValueStart = True
      End If

      If (GetYfromX(endXValue, yEnd)) Then
        hasValueEnd = True
      End If

      If Not startInterpolate AndAlso hasValueStart AndAlso Not endInterpolate AndAlso hasValueEnd Then
        ' VB array bounds are upper indices, so Length + 1 gives two extra slots, one for each
        ' boundary.
        Dim interpolatedsXValues(xValues.Length + 1) As Double
        Dim interpolatedYValues(xValues.Length + 1) As Double

        interpolatedsXValues(0) = startXValue
        interpolatedYValues(0) = yStart

        Array.Copy(xValues, 0, interpolatedsXValues, 1, xValues.Length)
        Array.Copy(yValues, 0, interpolatedYValues, 1, yValues.Length)

        interpolatedsXValues(interpolatedsXValues.Length - 1) = endXValue
        interpolatedYValues(interpolatedYValues.Length - 1) = yEnd

        xValues = interpolatedsXValues
        yValues = interpolatedYValues

      ElseIf Not startInterpolate AndAlso hasValueStart Then
        ' One extra slot at the front, for the start boundary only.
        Dim interpolatedsXValues(xValues.Length) As Double
        Dim interpolatedYValues(xValues.Length) As Double

        interpolatedsXValues(0) = startXValue
        interpolatedYValues(0) = yStart

        Array.Copy(xValues, 0, interpolatedsXValues, 1, xValues.Length)
        Array.Copy(yValues, 0, interpolatedYValues, 1, yValues.Length)


        xValues = interpolatedsXValues
        yValues = interpolatedYValues

      ElseIf Not endInterpolate Then

        If hasValueEnd Then

          ' One extra slot at the back, for the end boundary only.
          Dim interpolatedsXValues(xValues.Length) As Double
          Dim interpolatedYValues(xValues.Length) As Double

          Array.Copy(xValues, interpolatedsXValues, xValues.Length)
          Array.Copy(yValues, interpolatedYValues, yValues.Length)

          interpolatedsXValues(interpolatedsXValues.Length - 1) = endXValue
          interpolatedYValues(interpolatedYValues.Length - 1) = yEnd

          xValues = interpolatedsXValues
          yValues = interpolatedYValues
        End If

      End If

    End If

  End Sub

  ''' <summary>
  ''' Removes points from start to end. First a binary search will be performed to find the
  ''' nearest points for the start and end values. (If equal point already exists, then this point
  ''' will be used.) Datapoints between these 2 points will be removed. 
  ''' </summary>
  ''' <param name="startXValue">Start x value</param>
  ''' <param name="endXValue">End x value</param>
  ''' <param name="removeFirstValue">If True: remove first point, If false keep first point</param>
  ''' <param name="removeLastValue">If True: remove last point, If false keep last point</param>
  Public Sub Reduce(ByVal startXValue As Double, ByVal endXValue As Double, ByVal removeFirstValue As Boolean, ByVal removeLastValue As Boolean)
    ' Keeps only the index range from the start point to the end point and removes everything
    ' outside it: the start rounds down to the point at or below startXValue, the end up to the
    ' point at or above endXValue. Example: x = [0, 1, 2, 3, 4] with Reduce(1.5, 3) keeps [1, 2,
    ' 3].
    Dim startIndex As Integer = _xValues.BinarySearch(startXValue)
    Dim endIndex As Integer = _xValues.BinarySearch(endXValue)
    Dim count As Integer
    ' A result below -1 means startXValue lies after at least one point; its complement minus one
    ' is the point just below.
    If startIndex < -1 Then
      'binarySearch does not yield 1 result when searching non-existing value with a larger number
      startIndex = (Not startIndex) - 1
      If startIndex < 0 Then
        startIndex = 0
      End If
    ElseIf startIndex = -1 Then
      ' -1 means startXValue lies below the first point, so the range starts at index 0.
      startIndex = Not startIndex
    End If
    ' The complement is the first point above endXValue, or Count when endXValue is past the end.
    If endIndex < 0 Then
      endIndex = Not endIndex
    End If
    ' The flags exclude the boundary points themselves; Split and SplitReverse use them to keep
    ' the split point out of one part.
    If removeFirstValue Then
      startIndex = startIndex + 1
    End If
    If removeLastValue Then
      endIndex = endIndex - 1
    End If
    count = endIndex - startIndex + 1

    ' Clamps the length when endIndex lies beyond the last point.
    If count > _xValues.Count - startIndex Then
      count = _xValues.Count - startIndex
    End If

    ' At index 0 only the tail is trimmed; otherwise the leading points go first and the count is
    ' then measured from the new start.
    If startIndex = 0 Then
      _xValues.RemoveRange(count, _xValues.Count - count)
      _yValues.RemoveRange(count, _yValues.Count - count)
    Else
      _xValues.RemoveRange(0, startIndex)
      _yValues.RemoveRange(0, startIndex)
      _xValues.RemoveRange(count, _xValues.Count - count)
      _yValues.RemoveRange(count, _yValues.Count - count)
    End If

    ' Releases spare capacity left after large removals.
    _xValues.TrimExcess()
    _yValues.TrimExcess()

    _isDirty = True
    UpdateChartCurveValues()
    UpdateCurveEventsAndIntervals()
  End Sub
  ''' <summary>
  ''' Removes points from start to end. Start and end values will be included in the datapoints removed
  ''' </summary>
  ''' <param name="startXValue">Start x value</param>
  ''' <param name="endXValue">End x value</param>
  Public Sub Reduce(ByVal startXValue As Double, ByVal endXValue As Double)
    Reduce(startXValue, endXValue, False, False)
  End Sub

  ''' <summary>
  ''' Multiplicates the current curve elementwise or with a subset of the other curve. Points where the other
  ''' curve is missing will be set to missing.
  ''' </summary>
  ''' <param name="curve">The other curve.</param>
  Public Sub MultiplicationElementwise(ByVal curve As Curve)
    'multiplication and adapting points when interpolation is done
    Dim otherYvalue As Double
    ' Each x of this curve is looked up in the other curve with interpolation; points outside the
    ' other curve's range keep their value, and a gap on either side makes the product a gap.
    For j As Integer = 0 To _xValues.Count - 1
      Dim currentX As Double = _xValues(j)
      If curve.GetYfromX(currentX, otherYvalue) Then
        Dim currentYvalue As Double = _yValues(j)
        If currentYvalue = CURVE_VALUE_MISSING OrElse otherYvalue = CURVE_VALUE_MISSING Then
          _yValues(j) = CURVE_VALUE_MISSING
        Else
          _yValues(j) = currentYvalue * otherYvalue
        End If
      End If
    Next

    _isDirty = True
    UpdateChartCurveValues()
    UpdateCurveEventsAndIntervals()
  End Sub

  Public Sub NuclideCorrection(ByVal halfLifeTime As Double)
    ' Divides each non-gap y by 2^(-x / halfLifeTime), scaling values back to x = 0. Example:
    ' halfLifeTime 10, x = 10, y = 5 gives 5 / 0.5 = 10. The stored x is used, without the x
    ' offset.
    For i As Integer = 0 To _xValues.Count - 1
      If _yValues(i) <> CURVE_VALUE_MISSING Then
        _yValues(i) = _yValues(i) / (Math.Pow(2, -(_xValues(i) / halfLifeTime)))
      End If
    Next

    _isDirty = True
    UpdateChartCurveValues()
  End Sub

  ''' <summary>
  ''' Translates the curve with the specified value (x,y)
  ''' </summary>
  ''' <param name="x">x-coördinate.</param>
  ''' <param name="y">y-coördinate.</param>
  ''' <param name="moveIntervals">Moves the intervals.</param>
  Public Sub Translation(ByVal x As Double, ByVal y As Double, ByVal moveIntervals As Boolean)
    Dim currentX, currentY As Double
    For i As Integer = 0 To _xValues.Count - 1
      currentX = _xValues(i)
      currentY = _yValues(i)
      ' Gap markers in either coordinate are left unchanged so they stay recognizable.
      If currentX <> CURVE_VALUE_MISSING Then
        currentX = currentX + x
        _xValues(i) = currentX
      End If
      If currentY <> CURVE_VALUE_MISSING Then
        currentY = currentY + y
        _yValues(i) = currentY
      End If
    Next

    'translate events and intervals
    If moveIntervals Then
      ' With moveIntervals, events and intervals shift by x too; otherwise they keep their times
      ' and the final revalidation may drop those whose Update then fails.
      For Each curveEvent As CurveEvent In _curveEvents
        curveEvent.EventTime += x
        curveEvent.Update()
      Next
      For Each curveInterval As CurveInterval In _curveIntervals
        curveInterval.StartTime = curveInterval.StartTime + x
        curveInterval.EndTime = curveInterval.EndTime + x
        curveInterval.Update()
      Next
    End If

    ' Unlike OffsetX and OffsetY, translation changes the stored values themselves.
    _isDirty = True
    UpdateChartCurveValues()
    UpdateCurveEventsAndIntervals()
  End Sub

  ''' <summary>
  ''' Translates the curve with the specified value (x,y)
  ''' </summary>
  ''' <param name="x">x-coördinate.</param>
  ''' <param name="y">y-coördinate.</param>
  Public Sub Translation(ByVal x As Double, ByVal y As Double)
    Translation(x, y, False)
  End Sub

  Public Sub ScaleY(ByVal factor As Double)
    Dim curentYValue As Double
    ' Multiplies every non-gap y; events and intervals are only revalidated afterwards.
    For i As Integer = 0 To _yValues.Count - 1
      curentYValue = _yValues(i)
      If curentYValue <> CURVE_VALUE_MISSING Then
        _yValues(i) = curentYValue * factor
      End If
    Next

    _isDirty = True
    UpdateChartCurveValues()
    UpdateCurveEventsAndIntervals()
  End Sub

  Public Sub ScaleX(ByVal factor As Double)
    Dim currentXValue As Double
    ' Multiplies every non-gap stored x, then calls ScalePosition with the same factor on each
    ' event and interval before revalidating them.
    For i As Integer = 0 To _xValues.Count - 1
      currentXValue = _xValues(i)
      If currentXValue <> CURVE_VALUE_MISSING Then
        _xValues(i) = currentXValue * factor
      End If
    Next

    'Scale events and intervals
    For Each curveEvent As CurveEvent In _curveEvents
      curveEvent.ScalePosition(factor)
      curveEvent.Update()
    Next
    For Each curveInterval As CurveInterval In _curveIntervals
      curveInterval.ScalePosition(factor)
    Next

    _isDirty = True
    UpdateChartCurveValues()
    UpdateCurveEventsAndIntervals()
  End Sub

  ''' <summary>
  ''' Subtracts specified curve from current curve and returns reference to the new curve. Original
  ''' curve is not modified.
  ''' </summary>
  ''' <param name="newName">The name of the subtracted curve.</param>
  ''' <param name="curve">The other curve.</param>
  ''' <returns>Reference to a new curve with the subtracted values.</returns>
  Public Function Subtract(ByVal newName As String, ByVal curve As Curve) As Curve

    ' The result copies metadata and visibility but not style: its color is Black and its symbol
    ' keeps the default set in the field declarations.
    Dim resultingCurve As New Curve(newName, _name + " subtracted by " + curve.Name, Me.RunID, Color.Black)
    resultingCurve.Target = _target
    resultingCurve.Ligand = _ligand
    resultingCurve.LigandConcentration = _ligandConcentration
    resultingCurve._visible = _visible

    Dim value As Double
    Dim beginValue, toSubtractValue As Double
    ' Each point of this curve is paired with the other curve's interpolated y at the same x;
    ' points outside the other curve's range are left out, so the result can be shorter, and a gap
    ' on either side gives a gap.
    For i As Integer = 0 To _xValues.Count - 1
      value = _xValues(i)
      beginValue = _yValues(i)
      If curve.GetYfromX(value, toSubtractValue) Then
        If beginValue = CURVE_VALUE_MISSING OrElse toSubtractValue = CURVE_VALUE_MISSING Then
          resultingCurve.AppendDataPoint(value, CURVE_VALUE_MISSING)
        Else
          resultingCurve.AppendDataPoint(value, _yValues(i) - toSubtractValue)
        End If
      End If
    Next

    'Copy points from A to this curve
    For Each curveEvent As CurveEvent In _curveEvents
      ' Events and intervals are cloned from this curve only; those of the other curve are not
      ' carried over.
      Dim newEvent As CurveEvent = CType(curveEvent.Clone(), CurveEvent)
      resultingCurve.AddCurveEvent(newEvent)
    Next

    'Copy points from A to this curve
    For Each curveInterval As CurveInterval In _curveIntervals
      'Bugfix # 1353
      Dim newInterval As CurveInterval = CType(curveInterval.Clone(), CurveInterval)
      resultingCurve.AddCurveInterval(newInterval)
    Next

    ' Revalidates the cloned events and intervals against the new points, which may drop those
    ' that no longer fit.
    resultingCurve.UpdateCurveEventsAndIntervals()
    Return resultingCurve
  End Function
  ''' <summary>
  ''' Subtracts specified curve from current curve and returns reference to the new curve. Original
  ''' curve is not modified.
  ''' </summary>
  ''' <param name="newName">The name of the subtracted curve.</param>
  ''' <param name="curve">The other curve.</param>
  ''' <returns>Reference to a new curve with the subtracted values.</returns>
  Public Function SubtractElementwise(ByVal newName As String, ByVal curve As Curve) As Curve

    Dim resultingCurve As New Curve(newName, _name + " subtracted by " + curve.Name, Me.RunID, Color.Black)
    resultingCurve.Target = _target
    resultingCurve.Ligand = _ligand
    resultingCurve.LigandConcentration = _ligandConcentration
    resultingCurve._visible = _visible

    Dim XotherCurve() As Double = curve.XArray
    Dim YotherCurve() As Double = curve.YArray

    Dim XCurrentCurve As Double
    Dim YCurrentCurve As Double
    Dim yOtherValue As Double
    ' Pairs points by index rather than by x, over the shorter of the two curves, and uses the
    ' mean of both x values. Example: own x = [0, 1] and other x = [0.2, 1.2] give x = [0.1, 1.1].
    ' The other curve's values come from XArray and YArray, so its offsets are included.
    For i As Integer = 0 To Math.Min(_xValues.Count, XotherCurve.Length) - 1
      XCurrentCurve = (_xValues(i) + XotherCurve(i)) / 2
      YCurrentCurve = _yValues(i)
      yOtherValue = YotherCurve(i)
      If YCurrentCurve = CURVE_VALUE_MISSING OrElse yOtherValue = CURVE_VALUE_MISSING Then
        resultingCurve.AppendDataPoint(XCurrentCurve, CURVE_VALUE_MISSING)
      Else
        resultingCurve.AppendDataPoint(XCurrentCurve, _yValues(i) - yOtherValue)
      End If
    Next

    'Copy points from A to this curve
    For Each curveEvent As CurveEvent In _curveEvents
      Dim newEvent As CurveEvent = CType(curveEvent.Clone(), CurveEvent)
      resultingCurve.AddCurveEvent(newEvent)
    Next

    'Copy points from A to this curve
    For Each curveInterval As CurveInterval In _curveIntervals
      'Bugfix # 1353
      Dim newInterval As CurveInterval = CType(curveInterval.Clone(), CurveInterval)
      resultingCurve.AddCurveInterval(newInterval)
    Next

    resultingCurve.UpdateCurveEventsAndIntervals()
    Return resultingCurve
  End Function

  ''' <summary>
  ''' Adds specified curve to current curve and returns result curve. Original curve is
  ''' not modified. 
  ''' </summary>
  ''' <param name="newName">Name of new curve (result)</param>
  ''' <param name="curve">The other curve.</param>
  ''' <returns>Reference to a new curve with the summed values.</returns>
  Public Function Add(ByVal newName As String, ByVal curve As Curve) As Curve
    Dim resultCurve As New Curve(newName, "Added by " + curve.Name, Me.RunID, Color.Black)
    resultCurve.Target = _target
    resultCurve.Ligand = _ligand
    resultCurve.LigandConcentration = _ligandConcentration
    resultCurve._visible = _visible
    resultCurve.RunID = _sourceRunID
    Dim otherYvalue As Double
    ' Same pairing as Subtract: each point takes the other curve's interpolated y at its x, points
    ' outside that curve's range are omitted, and gaps propagate.
    For i As Integer = 0 To _xValues.Count - 1
      Dim currentX As Double = _xValues(i)
      Dim currentYValue As Double = _yValues(i)
      If curve.GetYfromX(currentX, otherYvalue) Then
        If currentYValue = CURVE_VALUE_MISSING OrElse otherYvalue = CURVE_VALUE_MISSING Then
          resultCurve.AppendDataPoint(currentX, CURVE_VALUE_MISSING)
        Else
          resultCurve.AppendDataPoint(currentX, _yValues(i) + otherYvalue)
        End If
      End If
    Next

    'Add curve events
    For Each curveEvent As CurveEvent In _curveEvents
      Dim newEvent As CurveEvent = CType(curveEvent.Clone(), CurveEvent)
      resultCurve.AddCurveEvent(newEvent)
    Next

    '#Bugfix # 1353
    For Each curveInterval As CurveInterval In _curveIntervals
      Dim newCurveInterval As CurveInterval = CType(curveInterval.Clone(), CurveInterval)
      resultCurve.AddCurveInterval(newCurveInterval)
    Next
    resultCurve.UpdateCurveEventsAndIntervals()
    Return resultCurve
  End Function

  ''' <summary>
  ''' Makes a copy of a curve. Copies the CurveEvents and CurveIntervals to the new Curve
  ''' </summary>
  ''' <param name="newName">The name of the newly created curve.</param>
  ''' <returns>A copy of the curve.</returns>
  Public Function Copy(ByVal newName As String) As Curve

    ' Deep copy through CloneEx; selection is then cleared so the copy is not drawn emphasized.
    Dim NewCurve As Curve = CType(Clone(), Curve)
    NewCurve.Name = newName
    NewCurve._highlihted = False
    NewCurve._selected = False
    Return NewCurve

  End Function

  ''' <summary>
  ''' Copies a portion of the curve. Also a portion of the children
  ''' curveevents and curveintervals will be copied to the new curve.
  ''' </summary>
  ''' <param name="newName">Name of the new copied curve.</param>
  ''' <param name="startIndex">The start index.</param>
  ''' <param name="length">The length.</param>
  ''' <returns>A copied portion of the curve.</returns>
  Public Function Copy(ByVal newName As String, ByVal startIndex As Integer, ByVal length As Integer) As Curve
    Dim xValues As New List(Of Double)(_xValues)
    Dim yValues As New List(Of Double)(_yValues)
    ' Keeps indices startIndex to startIndex + length - 1. Example: 5 points with startIndex 1 and
    ' length 2 keep indices 1 and 2.
    If startIndex = 0 Then
      xValues.RemoveRange(length, xValues.Count - length)
      yValues.RemoveRange(length, yValues.Count - length)
    Else
      xValues.RemoveRange(0, startIndex)
      yValues.RemoveRange(0, startIndex)
      xValues.RemoveRange(length, xValues.Count - length)
      yValues.RemoveRange(length, yValues.Count - length)
    End If

    xValues.TrimExcess()
    yValues.TrimExcess()

    Dim splitCurve As Curve
    splitCurve = Copy(newName)
    splitCurve.SetValues(xValues, yValues)

    'Copy points from A to this curve
    For Each curveEvent As CurveEvent In _curveEvents
      splitCurve.AddCurveEvent(CType(curveEvent.Clone(), CurveEvent))
    Next

    'Copy points from A to this curve
    For Each curveInterval As CurveInterval In _curveIntervals
      splitCurve.AddCurveInterval(CType(curveInterval.Clone(), CurveInterval))
    Next

    ' Drops events and intervals whose Update fails against the shortened point list.
    splitCurve.UpdateCurveEventsAndIntervals()

    Return splitCurve
  End Function
  ''' <summary>
  ''' Copies a part of the curve starting from the given startIndex
  ''' </summary>
  ''' <param name="newName">Name of the new copied curve.</param>
  ''' <param name="startIndex">The start index.</param>
  ''' <returns>A copied part of the curve.</returns>
  Public Function Copy(ByVal newName As String, ByVal startIndex As Integer) As Curve
    ' Copies from startIndex through the last point.
    Return Copy(newName, startIndex, _xValues.Count - startIndex)
  End Function

  ''' <summary>
  ''' Copies a portion of the curve starting from the given x position.
  ''' </summary>
  ''' <param name="newName">Name of the newly copied curve.</param>
  ''' <param name="startXvalue">Startpoint of the copy.</param>
  ''' <param name="length">The length of the part to be copied.</param>
  ''' <returns>A copied portion of the curve.</returns>
  Public Function Copy(ByVal newName As String, ByVal startXvalue As Double, ByVal length As Double) As Curve

    Dim startIndex As Integer
    Dim endIndex As Integer

    ' GetIndexFromXvalue gives the index at or below an x and fails outside the curve, in which
    ' case Nothing is returned. An exact start includes that point; otherwise copying starts at
    ' the first x above startXvalue. Example: x = [0, 1, 2, 3], startXvalue 0.5, length 2: indices
    ' 0 and 2, no exact hit, so Copy(1, 2) yields x = [1, 2].
    If GetIndexFromXvalue(startXvalue, startIndex) AndAlso GetIndexFromXvalue(startXvalue + length, endIndex) Then
      If _xValues.Contains(startXvalue) Then
        Return Copy(newName, startIndex, endIndex - (startIndex - 1))
      Else
        Return Copy(newName, startIndex + 1, endIndex - startIndex)
      End If

    End If

    Return Nothing

  End Function

  ''' <summary>
  ''' Copies a portion of the curve starting from the given x position.
  ''' </summary>
  ''' <param name="newName">Name of the newly copied curve.</param>
  ''' <param name="startXvalue">Startpoint of the copy.</param>
  ''' <returns>A copied portion of the curve.</returns>
  Public Function Copy(ByVal newName As String, ByVal startXvalue As Double) As Curve
    ' Copies from startXvalue through XMax.
    Return Copy(newName, startXvalue, XMax - startXvalue)
  End Function

  Public Function Clone() As Object Implements ICloneable.Clone
    Return CloneEx()
  End Function

  ''' <summary>
  ''' Clone, a copy curve is returned of the current one
  ''' </summary>
  Public Function CloneEx() As Curve
    'Deep copy a curve
    Dim deepCopy As New Curve()
    deepCopy._name = _name
    deepCopy._description = _description
    deepCopy._sourceRunID = _sourceRunID
    deepCopy._target = _target
    deepCopy._ligand = _ligand
    deepCopy._ligandConcentration = _ligandConcentration
    deepCopy._tag = _tag
    ' New lists, so the copy's points can change without affecting this curve.
    deepCopy._xValues = New List(Of Double)(_xValues)
    deepCopy._yValues = New List(Of Double)(_yValues)
    deepCopy._xOffset = _xOffset
    deepCopy._yOffset = _yOffset

    deepCopy._curveEvents = New ArrayList()
    For i As Integer = 0 To _curveEvents.Count - 1
      ' Each event and interval is cloned, repointed to the copy and kept in the same order.
      Dim newEvent As CurveEvent = CType(CType(_curveEvents.Item(i), CurveEvent).Clone(), CurveEvent)
      newEvent.Curve = deepCopy
      deepCopy._curveEvents.Insert(i, newEvent)
    Next

    deepCopy._curveIntervals = New ArrayList()
    For i As Integer = 0 To _curveIntervals.Count - 1
      Dim newInterval As CurveInterval = CType(CType(_curveIntervals.Item(i), CurveInterval).Clone(), CurveInterval)
      newInterval.Curve = deepCopy
      deepCopy._curveIntervals.Insert(i, newInterval)
    Next

    ' _isDirty, _highlihted and the chart line are not copied: the copy starts clean and
    ' unhighlighted and builds its own line on first use.
    deepCopy._removedCurveInterval = _removedCurveInterval
    deepCopy._visible = _visible
    deepCopy._color = _color
    deepCopy._lineWidth = _lineWidth
    deepCopy._lineType = _lineType
    deepCopy._lineVisible = _lineVisible
    deepCopy._symbol = _symbol
    deepCopy._symbolSize = _symbolSize
    deepCopy._symbolVisible = _symbolVisible
    deepCopy._symbolFill = _symbolFill
    deepCopy._selected = _selected
    Return deepCopy

  End Function

  Public Overloads Sub AppendDataPointAndUpdateCurve(ByVal xValue As Double, ByVal yValue As Double)
    ' Appends without an order check; the caller keeps x ascending for BinarySearch. This overload
    ' also refreshes the chart points.
    _xValues.Add(xValue)
    _yValues.Add(yValue)
    _isDirty = True
    UpdateChartCurveValues()
  End Sub

  Public Overloads Sub AppendDataPoint(ByVal xValue As Double, ByVal yValue As Double)
    ' Leaves the chart line as is; the points show up at the next refresh or rebuild.
    _xValues.Add(xValue)
    _yValues.Add(yValue)
    _isDirty = True
  End Sub

  Public Sub AppendDataRange(ByVal xValues() As Double, ByVal yValues() As Double)
    ' Appends both arrays as given, with no length or order check and no chart refresh.
    _xValues.AddRange(xValues)
    _yValues.AddRange(yValues)
    _isDirty = True
  End Sub

  Public ReadOnly Property XArray() As Double()
    Get
      Dim xValues() As Double
      Dim i As Integer
      ' Returns a fresh array with _xOffset added to every non-gap x, so callers may modify it
      ' freely. Example: stored [0, MISSING, 2] with offset 5 gives [5, MISSING, 7].
      xValues = _xValues.ToArray()
      If _xOffset <> 0 Then
        i = 0
        While i <= xValues.Length - 1
          If xValues(i) <> CURVE_VALUE_MISSING Then
            xValues(i) = xValues(i) + _xOffset
          End If
          i = i + 1
        End While
      End If
      Return xValues
    End Get
  End Property

  Public ReadOnly Property YArray() As Double()
    Get
      Dim yValues() As Double
      Dim i As Integer
      ' Same as XArray for y with _yOffset.
      yValues = _yValues.ToArray()
      If _yOffset <> 0 Then
        i = 0
        While i <= yValues.Length - 1
          If yValues(i) <> CURVE_VALUE_MISSING Then
            yValues(i) = yValues(i) + _yOffset
          End If
          i = i + 1
        End While
      End If
      Return yValues
    End Get
  End Property

  Public ReadOnly Property YValue(ByVal index As Integer) As Double
    Get
      ' Raw stored value without offset; may be CURVE_VALUE_MISSING.
      Return _yValues(index)
    End Get
  End Property

  Public ReadOnly Property XValue(ByVal index As Integer) As Double
    Get
      Return _xValues(index)
    End Get
  End Property

  ''' <summary>
  ''' For a specified X find the nearerst x,y values in the curve.
  ''' </summary>
  ''' <param name="currentX">The specified X.</param>
  ''' <param name="x">X value of the nearest point in the curve.</param>
  ''' <param name="y">Y value of the nearest point in the curve.</param>
  Public Sub GetNearestPoint(ByVal currentX As Double, ByRef x As Double, ByRef y As Double)
    Dim leftBorder, rightBorder As Double
    Dim goLeft As Boolean = True
    Dim goRight As Boolean = True

    ' An exact hit returns that point directly, even if its y is a gap.
    Dim insertIndex As Integer = _xValues.BinarySearch(currentX)
    Dim indexLeft, indexRight As Integer

    If insertIndex < 0 Then
      'translates the return value of binary search to the nearest index .
      ' in the list 
      insertIndex = Not insertIndex
      ' Clamps so both neighbours exist: past the end becomes the last point, before the start
      ' becomes index 1 with the left neighbour at 0.
      If insertIndex = _xValues.Count Then
        insertIndex -= 1
      ElseIf insertIndex = 0 Then
        insertIndex += 1
      End If

      indexLeft = insertIndex - 1

      ' Walks the right index further right and the left index further left past gap markers; at
      ' an edge a walk reverses toward the inside. The loop ends once both rest on real values.
      While True

        If _yValues.Item(insertIndex) = CURVE_VALUE_MISSING Then
          If insertIndex < _xValues.Count - 1 AndAlso goLeft Then
            insertIndex += 1
          Else
            goLeft = False
            insertIndex -= 1
          End If
        End If

        If _yValues.Item(indexLeft) = CURVE_VALUE_MISSING Then
          If indexLeft > 0 AndAlso goRight Then
            indexLeft -= 1
          Else
            goRight = False
            indexLeft += 1
          End If
        End If

        If _yValues.Item(insertIndex) <> CURVE_VALUE_MISSING AndAlso _yValues.Item(indexLeft) <> CURVE_VALUE_MISSING Then
          Exit While
        End If

      End While

      rightBorder = System.Math.Abs(_xValues.Item(insertIndex) - currentX)
      leftBorder = System.Math.Abs(_xValues.Item(indexLeft) - currentX)

      ' Ties go to the left point. Example: x = [0, 1, 2] and currentX 1.4 give a right distance
      ' of 0.6 and a left one of 0.4, so x = 1 is returned; at 1.5 both are 0.5 and x = 1 wins.
      If rightBorder >= leftBorder Then
        x = _xValues.Item(indexLeft)
        y = _yValues.Item(indexLeft)
      Else
        x = _xValues.Item(insertIndex)
        y = _yValues.Item(insertIndex)
      End If

    Else

      x = _xValues.Item(insertIndex)
      y = _yValues.Item(insertIndex)

    End If

  End Sub

  ''' <summary>
  ''' For a specified X find the x,y values of the next point in the curve.
  ''' </summary>
  ''' <param name="currentX">The specified X.</param>
  ''' <param name="x">X value of the next point in the curve.</param>
  ''' <param name="y">Y value of the next point in the curve.</param>
  Public Sub GetNextPoint(ByVal currentX As Double, ByRef x As Double, ByRef y As Double)
    Dim goLeft As Boolean = True
    Dim insertIndex As Integer = _xValues.BinarySearch(currentX)

    ' Without an exact hit, starts at the first point above currentX, clamped to the last point,
    ' and moves right past gaps; if it reaches the end on a gap it turns and moves left instead.
    If insertIndex < 0 Then
      'translates the return value of binary search to the nearest index .
      ' in the list 
      insertIndex = Not insertIndex

      If insertIndex = _xValues.Count Then
        insertIndex -= 1
      End If

      While True
        If _yValues.Item(insertIndex) = CURVE_VALUE_MISSING Then
          If insertIndex < _xValues.Count - 1 AndAlso goLeft Then
            insertIndex += 1
          Else
            goLeft = False
            insertIndex -= 1
          End If
        End If

        If _yValues.Item(insertIndex) <> CURVE_VALUE_MISSING Then
          Exit While
        End If
      End While

      x = _xValues.Item(insertIndex)
      y = _yValues.Item(insertIndex)
    Else
      ' An exact hit is returned as is, gap or not.
      x = _xValues.Item(insertIndex)
      y = _yValues.Item(insertIndex)
    End If

  End Sub


  ''' <summary>
  ''' Removes all the gaps in a curve (i.e. points with value of 
  ''' CURVE_VALUE_MISSING) 
  ''' </summary>
  Public Sub RemoveGaps()
    'Remove all the gaps in a curve,
    'that is remove all points with a value of CURVE_VALUE_MISSING

    Dim minusIndex As Integer = 0
    Dim i As Integer
    Dim ArrayYValues() As Double
    ' Iterates over a snapshot so indices stay fixed; minusIndex counts removals so far and maps
    ' snapshot index i to the current list index. Example: y = [1, MISSING, MISSING, 2] removes at
    ' 1 and then at 1 again.
    ArrayYValues = _yValues.ToArray()

    For i = 0 To ArrayYValues.Length - 1
      If ArrayYValues(i) = CURVE_VALUE_MISSING Then
        _yValues.RemoveAt(i - minusIndex)
        _xValues.RemoveAt(i - minusIndex)
        minusIndex += 1
      End If
    Next

    ' The chart line is rebuilt on next use; events and intervals are not revalidated here.
    _chartCurve = Nothing

  End Sub

  ''' <summary>
  ''' Adds a gap in the curve. The default value for the Y will be CURVE_VALUE_MISSING,
  ''' which signifies a gap.The default value for the X will be between 
  ''' the two XMean values of the surrounding values of the gap that is made. 
  ''' Unless there is no point in that position in that case the X at that position is left.
  ''' </summary>
  Public Sub AddGap(ByVal startX As Double, ByVal endX As Double, ByRef startWarning As Boolean, ByRef endWarning As Boolean)
    'Add a gap in the curve. The X value will be the average of XMin and XMax unless
    'there is no point in that position in that case the X at that position is left.
    'The Y value will be CURVE_VALUE_MISSING

    Dim interpolatePoint As Boolean = True
    ' An equal start and end are allowed; only a reversed range throws.
    If startX > endX Then
      Throw New CurveException(CurveException.CurveExceptionType.StartValueLargerThanEndValue)
    End If

    Dim index As Integer
    ' index becomes the first point at or above startX; if the point just before it is already a
    ' gap, no new marker is inserted.
    If GetIndexFromXvalue(startX, index) Then
      If startX <> _xValues.Item(index) Then
        index += 1
      End If

      If _yValues.Item(index - 1) = CURVE_VALUE_MISSING Then
        interpolatePoint = False
      End If
    Else
      ' A start before the curve clears from index 0 without a marker; a start inside the x range
      ' that fails the lookup throws.
      If startX < XMin Then
        interpolatePoint = False
        index = 0
      Else
        Throw New CurveException(CurveException.CurveExceptionType.StartValueOutsideCurve)
      End If
    End If

    Dim index2 As Integer
    ' index2 is the last point at or below endX; the point after it must be real for a marker to
    ' be inserted.
    If GetIndexFromXvalue(endX, index2) Then
      If _yValues.Item(index2 + 1) = CURVE_VALUE_MISSING Then
        interpolatePoint = False
      End If
    Else
      ' An end past the curve clears through the last point without a marker.
      If endX > XMax Then
        interpolatePoint = False
        index2 = _xValues.Count - 1
      Else
        Throw New CurveException(CurveException.CurveExceptionType.EndValueOutsideCurve)
      End If
    End If

    ' remove points from the first parameter on.
    _xValues.RemoveRange(index, index2 - index + 1)
    _yValues.RemoveRange(index, index2 - index + 1)

    'add gap
    If interpolatePoint Then
      ' The marker's x is the midpoint of the requested range. Example: x = [0, 1, 2, 3, 4, 5]
      ' without gaps and AddGap(1.5, 3.5) give index 2 and index2 3, points 2 and 3 are removed
      ' and a gap at 2.5 is inserted: [0, 1, 2.5, 4, 5].
      _xValues.Insert(index, (startX + endX) / 2)
      _yValues.Insert(index, Curve.CURVE_VALUE_MISSING)
    ElseIf index > 0 AndAlso _yValues.Item(index - 1) = CURVE_VALUE_MISSING Then
      ' Without a new marker, index steps back onto the neighbouring gap so the checks below look
      ' around it.
      index -= 1
    End If

    ' Check for possible gaps
    If index - 1 < 0 OrElse _yValues.Item(index - 1) = CURVE_VALUE_MISSING Then
      ' A warning is raised when the curve edge or another gap lies within two points of the gap
      ' on that side; in the example above all four neighbours are real, so neither is set. The
      ' flags are only ever set to True, so a caller starts them at False.
      startWarning = True
    End If
    If index - 2 < 0 OrElse _yValues.Item(index - 2) = CURVE_VALUE_MISSING Then
      startWarning = True
    End If
    If index + 1 > _yValues.Count - 1 OrElse _yValues.Item(index + 1) = CURVE_VALUE_MISSING Then
      endWarning = True
    End If
    If index + 2 > _yValues.Count - 1 OrElse _yValues.Item(index + 2) = CURVE_VALUE_MISSING Then
      endWarning = True
    End If

    ' Refreshes the chart points and drops events and intervals that no longer fit the shortened
    ' curve.
    UpdateChartCurveValues()
    UpdateCurveEventsAndIntervals()
  End Sub

  ''' <summary>
  ''' Adds a gap in the curve. The default value for the Y will be CURVE_VALUE_MISSING,
  ''' which signighfies a gap.The default value for the X will be between 
  ''' the two XMean values of the surrounding values of the gap that is made. 
  ''' Unless there is no point in that position in that case the X at that position is left.
  ''' </summary>
  Public Sub AddGap(ByVal startX As Double, ByVal endX As Double)
    ' Nothing becomes False for the ByRef Boolean arguments, and any warnings raised are
    ' discarded.
    Me.AddGap(startX, endX, Nothing, Nothing)
  End Sub

#End Region

#Region " Private Methods "

#Region " .NET Curve Management "

  ''' <summary>
  ''' Validates curve data. This function ensures that the curve has no undefined
  ''' values, no missing values. First and last points are not allowed to be missing. 
  ''' It removes these points if found.
  ''' </summary>
  Private Sub VerifyCurveData()
    'Remove points up to 1 up to first datapoint
    While _yValues.Count > 0 AndAlso (_yValues.Item(0) = CURVE_VALUE_MISSING OrElse Double.IsNaN(_yValues.Item(0)))
      ' Leading points whose y is a gap or NaN are dropped so the curve starts on a real value.
      _xValues.RemoveAt(0)
      _yValues.RemoveAt(0)
    End While

    ' An x equal to CURVE_VALUE_MISSING marks a point whose x text failed to parse.
    Dim indexMissing As Integer = _xValues.IndexOf(CURVE_VALUE_MISSING)

    'Fill values with average of neighborhouds when datapoints are not defined
    While indexMissing <> -1
      ' A bad x at the end is dropped; an interior one between two good x values is repaired to
      ' their midpoint and turned into a gap; anything else is dropped. Example: x = [0, MISSING,
      ' 2] becomes [0, 1, 2] with y(1) a gap.
      If (indexMissing = _xValues.Count - 1) Then
        _xValues.RemoveAt(indexMissing)
        _yValues.RemoveAt(indexMissing)
        indexMissing -= 1
      ElseIf _xValues(indexMissing - 1) <> CURVE_VALUE_MISSING AndAlso _xValues(indexMissing + 1) <> CURVE_VALUE_MISSING Then
        _xValues(indexMissing) = (_xValues(indexMissing - 1) + _xValues(indexMissing + 1)) / 2
        _yValues(indexMissing) = CURVE_VALUE_MISSING
      Else
        'Remove the values when average could not be calculated
        _xValues.RemoveAt(indexMissing)
        _yValues.RemoveAt(indexMissing)
        indexMissing -= 1
      End If
      ' After a removal indexMissing was stepped back, so this search restarts at the element that
      ' shifted into the freed slot.
      indexMissing = _xValues.IndexOf(CURVE_VALUE_MISSING, indexMissing + 1)
    End While

    'Update curve events
    UpdateCurveEventsAndIntervals()

  End Sub

  Private Sub ParsePointsList(ByVal list As String)
    ' Each LF-separated line needs exactly two tab-separated fields or it is skipped; an
    ' unparseable field becomes CURVE_VALUE_MISSING so x and y stay paired.
    Dim lines() As String = list.Split(ControlChars.Lf)
    For Each line As String In lines
      Dim values() As String = line.Split(ControlChars.Tab)
      If values.Length = 2 Then
        Dim value As Double
        If Double.TryParse(values(0), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo, value) Then
          _xValues.Add(value)
        Else
          _xValues.Add(CURVE_VALUE_MISSING)
        End If
        If Double.TryParse(values(1), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo, value) Then
          _yValues.Add(value)
        Else
          _yValues.Add(CURVE_VALUE_MISSING)
        End If
      End If
    Next
  End Sub

#End Region

#Region " Curve Value Retrieval "

  Private Function GetIndexFromXvalue(ByVal xValue As Double, ByRef index As Integer) As Boolean
    ' Returns False outside [XMin, XMax]; otherwise the index of the point equal to xValue, or of
    ' the last point below it. Example: x = [0, 1, 2] and xValue 1.5: the search gives -3, its
    ' complement is 2, minus 1 gives index 1.
    If xValue > XMax OrElse xValue < XMin Then
      Return False
    End If
    Dim equalPointIndex As Integer = _xValues.BinarySearch(xValue)

    If equalPointIndex < 0 Then
      equalPointIndex = (Not (equalPointIndex)) - 1
    End If

    index = equalPointIndex
    Return True
  End Function

  Private Sub SetIntervalVisibility(ByVal visible As Boolean)
    ' Applies the curve's visibility to every event and to every entry of the interval list.
    For Each curveEvent As CurveEvent In _curveEvents
      curveEvent.Visible = visible
    Next
    For Each curveEvent As CurveEvent In _curveIntervals
      curveEvent.Visible = visible
    Next
  End Sub

#End Region

#Region " Curve Intervals & Events Management "

  Private Function FindCurveInterval(ByVal name As String, ByRef interval As CurveInterval) As Boolean
    ' The ByRef parameter is the loop variable, so on a match it already holds the found interval;
    ' Equals is ordinal and case-sensitive, and the first match wins.
    For Each interval In _curveIntervals
      If interval.Name.Equals(name) Then
        Return True
      End If
    Next
    interval = Nothing
    Return False
  End Function

  Private Function FindCurveEvent(ByVal name As String, ByRef curveEvent As CurveEvent) As Boolean
    ' Same lookup as FindCurveInterval, over the event list.
    For Each curveEvent In _curveEvents
      If curveEvent.Name.Equals(name) Then
        Return True
      End If
    Next
    curveEvent = Nothing
    Return False
  End Function


#End Region

#End Region

#Region " Private & Friend Methods "

  Private Sub SetValues(ByVal xValues As List(Of Double), ByVal yValues As List(Of Double))

    ' Copies the lists so the caller's lists stay independent; events, intervals and the chart
    ' line are not touched.
    _xValues = New List(Of Double)(xValues)
    _yValues = New List(Of Double)(yValues)

  End Sub

  Private Function GetYfromX(ByVal xValue As Double, ByRef yValue As Double) As Boolean
    Return GetYfromX(xValue, yValue, False)
  End Function

  ''' <summary>
  ''' Get Y values from X values and interpolates between points at the given X value.
  ''' </summary>
  ''' <param name="xValue">The X value.</param>
  ''' <param name="yValue">The Y value.</param>
  Private Function GetYfromX(ByVal xValue As Double, ByRef yValue As Double, ByVal ignoreMissingValue As Boolean) As Boolean
    'Do a binary search for the index at the bottom of the page 237 from Multi-Datapointselection.doc 
    Dim index As Integer = 0
    Dim stepindex As Integer = 1
    Dim equalPointIndex As Integer

    ' An exact hit returns the stored y, which may be a gap marker, and still returns True.
    index = _xValues.BinarySearch(xValue)

    ' When the curve won't find the exact index, the return value of binary search will be negative
    ' It will have to calculate the index to get the y-values ....only calculate y value when the 
    ' xValue is present in the curve X Values
    If index < 0 Then
      ' equalPointIndex is the last point below xValue, and the bracket is it and the next point;
      ' below the first or above the last point returns False. Example: x = [0, 2, 4] and xValue
      ' 3: the search gives -3, so the bracket is indices 1 and 2.
      equalPointIndex = (Not (index)) - 1

      'Checking the index is inside the curve
      If equalPointIndex < 0 OrElse equalPointIndex >= _xValues.Count OrElse equalPointIndex + 1 >= _xValues.Count Then
        Return False
      End If

      ' With ignoreMissingValue the left end walks left and the right end walks right until both
      ' rest on real values, widening the bracket across gaps.
      If ignoreMissingValue Then
        'Check for missing values at left side
        While _yValues(equalPointIndex) = CURVE_VALUE_MISSING
          equalPointIndex = equalPointIndex - 1
        End While

        'Check for missing values at right side
        While _yValues(equalPointIndex + stepindex) = CURVE_VALUE_MISSING
          stepindex = stepindex + 1
        End While
      End If

      'When 1 of the values is missing set the y-value on missing else interpolate.
      If _yValues(equalPointIndex) = CURVE_VALUE_MISSING OrElse _yValues(equalPointIndex + stepindex) = CURVE_VALUE_MISSING Then
        ' Without that widening, a gap at either end makes the result a gap while the function
        ' still returns True.
        yValue = CURVE_VALUE_MISSING
      Else
        ' The value itself comes from TraceDrawer.Math.Interpolate on the two bracketing points.
        yValue = MathFunctions.Interpolate(_xValues(equalPointIndex), _yValues(equalPointIndex), _xValues(equalPointIndex + stepindex), _yValues(equalPointIndex + stepindex), xValue)
      End If

    Else
      yValue = _yValues(index)
    End If

    Return True

  End Function

  Private Sub UpdateCurveEventsAndIntervals()
    ' Failures are collected first and removed afterwards, because removing from an ArrayList
    ' while For Each enumerates it throws InvalidOperationException.
    Dim currentEvents As New ArrayList()
    Dim currentIntervals As New ArrayList()
    For Each curveEvent As CurveEvent In _curveEvents
      If Not curveEvent.Update() Then
        currentEvents.Add(curveEvent)
      End If
    Next
    For Each curveInterval As CurveInterval In _curveIntervals
      If Not curveInterval.Update() Then
        currentIntervals.Add(curveInterval)
      End If
    Next
    For Each curveEvent As CurveEvent In currentEvents
      ' Removal goes by name and, for intervals, also detaches base and relative links; the flag
      ' tells callers that something was dropped.
      RemoveCurveEvent(curveEvent.Name)
      _removedCurveInterval = True
    Next

    For Each curveInterval As CurveInterval In currentIntervals
      RemoveCurveInterval(curveInterval.Name)
      _removedCurveInterval = True
    Next

  End Sub

#Region "ZedGraph Methods"

  Private Function CreateChartCurve() As LineItem
    ' Builds the line from XArray and YArray, so offsets are applied, and copies every stored
    ' style field onto it.
    Dim result As New LineItem(_name, XArray, YArray, _color, _symbol, CSng(_lineWidth))
    result.Line.Style = _lineType
    result.Line.IsVisible = _lineVisible
    result.IsVisible = _visible
    result.Label.IsVisible = _visible
    result.Symbol.Size = _symbolSize
    result.Symbol.IsVisible = _symbolVisible
    If _symbolFill Then
      result.Symbol.Fill.Type = FillType.Solid
    Else
      result.Symbol.Fill.Type = FillType.None
    End If
    ' Tag refers back to this curve, so code holding the chart item can reach it.
    result.Tag = Me
    Return result
  End Function

  Private Sub UpdateChartCurveValues()
    ' Keeps the existing LineItem object and only swaps in freshly built points, so anything
    ' already holding it sees the new data with its current styling.
    If _chartCurve Is Nothing Then
      _chartCurve = CreateChartCurve()
    Else
      Dim tempLineItem As LineItem = CreateChartCurve()
      _chartCurve.Points = tempLineItem.Points
    End If
  End Sub

  Private Sub UpdateAppearance()
    If _chartCurve Is Nothing Then
      _chartCurve = CreateChartCurve()
    End If

    ' Emphasis is added to the base sizes only while visible: selected and highlighted add 4,
    ' either one adds 2, otherwise the base values apply. Example: _lineWidth 1 and _symbolSize 8
    ' with both flags give width 5 and symbol size 12.
    If _selected AndAlso _highlihted AndAlso _visible Then
      _chartCurve.Line.Width = CType(_lineWidth + 4, Single)
      _chartCurve.Symbol.Size = _symbolsize + 4
      Return
    End If

    If _selected OrElse _highlihted Then
      If _visible Then
        _chartCurve.Line.Width = CType(_lineWidth + 2, Single)
        _chartCurve.Symbol.Size = _symbolsize + 2
        Return
      End If
    End If
    _chartCurve.Line.Width = CType(_lineWidth, Single)
    _chartCurve.Symbol.Size = _symbolSize
  End Sub

#End Region

#End Region

End Class
