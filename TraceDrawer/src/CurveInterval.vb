Imports ZedGraph
Imports System.Drawing.Drawing2D
Imports System.Xml
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization
Imports System.Globalization

<Serializable()> Public Class CurveInterval
    Inherits CurveEvent

    '--------------------
    'FIELDS
    '--------------------
#Region " Fields "

    'constants
    Private Const _FILE_VERSION As String = "2"
    ''' <summary>
    ''' Sentinel stored in _sd and _slope when no value exists; HasSD and HasSlope compare against
    ''' it, and it is written to XML as it is.
    ''' </summary>
    Public Const VALUE_MISSING As Double = Double.MinValue

    'time-point of the interval end
    Private _intervalEnd As Double

    'reference to the interval to which values should be relatively calculated
    Private _baseInterval As CurveInterval

    'the number of intervals that use this interval as a base interval
    Private _numberOfRelatedIntervals As Integer

    'the minimum value between the start and end time points
    Private _minValue As Double

    'the maximum value between the start and end time points
    Private _maxValue As Double

    'the mean of all values between the start and end time points
    Private _meanValue As Double

    'standard deviation
    Private _sd As Double

    'slope value
    Private _slope As Double

    'number of points in the interval
    Private _numberOfPoints As Integer

#End Region


    '--------------------
    'ENUMERATIONS
    '--------------------
#Region " Enumurations "

    ''' <summary>
    ''' The type of values
    ''' </summary>
    Public Enum CurveInitervalValue
        ''' <summary>
        ''' Selects a value for the default GetValue property; RelativeAverage is this mean minus
        ''' the base interval's mean.
        ''' </summary>
        Average
        Min
        Max
        RelativeAverage
    End Enum

#End Region


    '--------------------
    'CONSTRUCTORS
    '--------------------
#Region " Constructors "

    'empty constructor used for deserialization
    Public Sub New()

    End Sub

    'constructor
    Public Sub New(ByVal name As String, ByVal intervalStart As Double, ByVal intervalEnd As Double, ByVal curve As Curve)
        'call empty constructor
        Me.New()

        ' The start time reuses the inherited _eventTime, so EventTime, StartTime and
        ' ScalePosition all act on the interval start.
        Me._name = name
        Me._eventTime = intervalStart
        Me._intervalEnd = intervalEnd
        Me._baseInterval = Nothing   'set to nothing
        Me._curve = curve
        Me._visible = curve.Visible
        Me._selected = False

        'calculate values
        If Not Me.CalculateValues() Then
            ' Construction fails whenever CalculateValues returns False, which covers bounds
            ' outside the curve and curve data that cannot be read; the message names the interval
            ' and its curve.
            Throw New CurveIntervalException(CurveIntervalException.CurveIntervalExceptionType.IntervalOutsideCurveBounds, name & " in curve " & curve.Name)
        End If
    End Sub

    'constructor
    Public Sub New(ByVal name As String, ByVal intervalStart As Double, ByVal intervalEnd As Double, ByVal baseInterval As CurveInterval, ByVal curve As Curve)
        'call empty constructor
        Me.New()

        Me._name = name
        Me._eventTime = intervalStart
        Me._intervalEnd = intervalEnd
        ' The base interval is kept by reference, so RelativeMeanValue always reflects its current
        ' mean.
        Me._baseInterval = baseInterval  'set to base interval
        Me._curve = curve
        Me._visible = curve.Visible
        Me._selected = False

        'calculate values
        If Not Me.CalculateValues() Then
            Throw New CurveIntervalException(CurveIntervalException.CurveIntervalExceptionType.IntervalOutsideCurveBounds, name & " in curve " & curve.Name)
        End If

        'increase related intervals count
        baseInterval.AddRelativeInterval()
    End Sub

    'constructor XML-node
    Public Sub New(ByVal intervalNode As XmlElement, ByVal curve As Curve)
        'call empty constructor
        Me.New()

        Dim n As String = Nothing
        Dim c As String = Nothing
        Dim fileVersion As String = Nothing

        Try
            ' All parsing runs inside one Try, so any missing or malformed attribute surfaces as a
            ' CurveIntervalException of kind FailedToParseXML carrying the interval name read so
            ' far.
            fileVersion = intervalNode.GetAttribute("Version")
            Me._name = intervalNode.GetAttribute("Name")
            ' Start and End use invariant culture, matching the invariant strings SaveXML writes.
            Me._eventTime = Double.Parse(intervalNode.GetAttribute("Start"), NumberStyles.Float, NumberFormatInfo.InvariantInfo)
            Me._intervalEnd = Double.Parse(intervalNode.GetAttribute("End"), NumberStyles.Float, NumberFormatInfo.InvariantInfo)

            'set the curve
            c = intervalNode.GetAttribute("Curve")
            ' As in CurveEvent, the curve is linked only when the saved Curve name matches.
            If curve.Name.Equals(c) Then
                Me._curve = curve
            End If

            ' For version "1" nodes, GetMinMaxvalue fills Min and Max instead of attributes; any
            ' other version, including an empty one, parses the Min and Max attributes.
            Select Case fileVersion
                Case "1"
                    'just get min and max and use to predict old values
                    GetMinMaxvalue()
                Case Else
                    'get the correct values
                    Me._minValue = Double.Parse(intervalNode.GetAttribute("Min"), NumberStyles.Float, NumberFormatInfo.InvariantInfo)
                    Me._maxValue = Double.Parse(intervalNode.GetAttribute("Max"), NumberStyles.Float, NumberFormatInfo.InvariantInfo)
            End Select

            'get common values
            Me._meanValue = Double.Parse(intervalNode.GetAttribute("Mean"), NumberStyles.Float, NumberFormatInfo.InvariantInfo)

            ' SD and Slope are optional: an absent or unparsable attribute leaves VALUE_MISSING
            ' instead of failing the load.
            If Not Double.TryParse(intervalNode.GetAttribute("SD"), NumberStyles.Float, NumberFormatInfo.InvariantInfo, Me._sd) Then
                'set the value missing
                Me._sd = VALUE_MISSING
            End If

            If Not Double.TryParse(intervalNode.GetAttribute("Slope"), NumberStyles.Float, NumberFormatInfo.InvariantInfo, Me._slope) Then
                'set the value missing
                Me._slope = VALUE_MISSING
            End If

            Me._numberOfPoints = Integer.Parse(intervalNode.GetAttribute("NumberOfPoints"))

            'set the base interval (must first AND curve have been set!!)
            n = intervalNode.GetAttribute("BaseInterval")
            ' The saved BaseInterval name goes to the passed curve's default indexer. When that
            ' yields Nothing no base is linked; otherwise the found interval's related count is
            ' raised.
            Me._baseInterval = curve(n)
            If Me._baseInterval IsNot Nothing Then
                Me._baseInterval.AddRelativeInterval()
            End If

            Me._visible = curve.Visible
            Me._selected = False

        Catch ex As Exception
            'throw exception higher
            Throw New CurveIntervalException(CurveIntervalException.CurveIntervalExceptionType.FailedToParseXML, Me._name, ex)
        End Try
    End Sub

#End Region


    '--------------------
    'METHODS
    '--------------------
#Region " Methods "

    ''' <summary>
    ''' Creates a deep copy of the current object
    ''' </summary>
    Public Overrides Function Clone() As Object
        '*** use serialization to create a deep copy of the object ***

        Dim m As MemoryStream = Nothing
        ' Makes a deep copy through binary serialization. The whole reachable graph, including the
        ' curve and the base interval, is copied. The NonSerialized selection flag and chart items
        ' come back empty, so the copy starts unselected with no chart objects.
        Try
            'create memory stream
            m = New MemoryStream()

            'create formatter
            Dim f As New BinaryFormatter()

            'serialize object to memory
            f.Serialize(m, Me)
            ' Rewinding is needed before Deserialize; otherwise the formatter would read from the
            ' end of the stream.
            m.Position = 0

            'deserialize to new object
            Dim copy As CurveInterval = CType(f.Deserialize(m), CurveInterval)

            Return copy

        Catch ex As Exception
            ' Any serialization failure, such as a non-serializable object in the graph, is
            ' wrapped in a general Exception.
            Throw New Exception("Failed to clone curve interval", ex)
        Finally
            'close the memory stream
            m.Close()
            m = Nothing
        End Try
    End Function


    'Start time for the interval
    Public Property StartTime() As Double
        Get
            Return Me._eventTime
        End Get
        Set(ByVal Value As Double)
            ' Setting the start does not recompute statistics or chart points; Update must run
            ' afterwards.
            Me._eventTime = Value
        End Set
    End Property

    'End time for the interval
    Public Property EndTime() As Double
        Get
            Return Me._intervalEnd
        End Get
        Set(ByVal Value As Double)
            ' As with StartTime, Update has to run afterwards to refresh values and chart points.
            Me._intervalEnd = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the duration of the intervals
    ''' </summary>
    Public ReadOnly Property Duration() As Double
        Get
            ' A start of 2.0 and an end of 5.5 give 3.5.
            Return Me._intervalEnd - Me._eventTime
        End Get
    End Property

    ''' <summary>
    ''' Returns the midpoint value
    ''' </summary>
    Public ReadOnly Property MidValue() As Double
        Get
            Dim y As Double
            ' Looks up the curve value at the time midpoint on each read, so 2 and 6 give time 4;
            ' if the curve yields no value there, 0 is returned.
            If Me._curve.GetYValue((Me._eventTime + Me._intervalEnd) / 2, True, y) Then
                Return y
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the mean of the interval values
    ''' </summary>
    Public ReadOnly Property MeanValue() As Double
        Get
            Return Me._meanValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the minimum in the interval
    ''' </summary>
    Public ReadOnly Property MinValue() As Double
        Get
            Return Me._minValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the maximum in the interval
    ''' </summary>
    Public ReadOnly Property MaxValue() As Double
        Get
            Return Me._maxValue
        End Get
    End Property

    ''' <summary>
    ''' Default property: interval(CurveInitervalValue.Min) equals MinValue, and a value outside the
    ''' enum falls through to 0.
    ''' </summary>
    Default Public ReadOnly Property GetValue(ByVal valueType As CurveInitervalValue) As Double

        Get
            Select Case valueType
                Case CurveInitervalValue.Average
                    Return MeanValue
                Case CurveInitervalValue.Min
                    Return MinValue
                Case CurveInitervalValue.Max
                    Return MaxValue
                Case CurveInitervalValue.RelativeAverage
                    Return RelativeMeanValue
            End Select

            Return 0
        End Get
    End Property


    ''' <summary>
    ''' Returns the mean of the interval values relatively (if base interval is given)
    ''' </summary>
    Public ReadOnly Property RelativeMeanValue() As Double
        Get
            ' Computed on each read from the base's current mean, so mean 5.2 with base mean 3.0
            ' gives 2.2; without a base it is 0, not this interval's mean.
            If Me._baseInterval IsNot Nothing Then
                Return Me._meanValue - Me._baseInterval.MeanValue
            End If

            Return 0
        End Get
    End Property

    Public ReadOnly Property HasBaseInterval() As Boolean
        Get
            Return Not (Me._baseInterval Is Nothing)
        End Get
    End Property

    Public ReadOnly Property IsBaseInterval() As Boolean
        Get
            ' True while at least one other interval counts this one as its base, as tracked by
            ' AddRelativeInterval and RemoveRelativeInterval.
            Return (Me._numberOfRelatedIntervals > 0)
        End Get
    End Property

    ''' <summary>
    ''' Returns a reference to the interval that is used to relatively calculate values
    ''' </summary>
    Public ReadOnly Property BaseInterval() As CurveInterval
        Get
            Return Me._baseInterval
        End Get
    End Property

    Public ReadOnly Property HasSlope() As Boolean
        Get
            ' Both flags test against the VALUE_MISSING sentinel, which CalculateValues sets when
            ' fewer than four points exist.
            Return (Me._slope <> VALUE_MISSING)
        End Get
    End Property

    Public ReadOnly Property HasSD() As Boolean
        Get
            Return (Me._sd <> VALUE_MISSING)
        End Get
    End Property


    Public ReadOnly Property Slope() As Double
        Get
            ' The sentinel is hidden here and reported as 0, unlike SD, which returns the raw
            ' field including VALUE_MISSING; check HasSD first.
            If Me._slope <> VALUE_MISSING Then
                Return Me._slope
            Else
                Return 0
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns the standard deviation of the interval values
    ''' </summary>
    Public ReadOnly Property SD() As Double
        Get
            Return Me._sd
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of data points in the interval
    ''' </summary>
    Public ReadOnly Property NumberOfDataPoints() As Integer
        Get
            Return Me._numberOfPoints
        End Get
    End Property

    ''' <summary>
    ''' Calls the super class dispose last
    ''' </summary>
    Public Overrides Sub Dispose()
        ' A linked base interval has its related count lowered and its reference dropped before the
        ' inherited cleanup clears the curve.
        If Me._baseInterval IsNot Nothing Then
            Me._baseInterval.RemoveRelativeInterval()
            Me._baseInterval = Nothing
        End If

        'call super
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Updates the relative base interval value and re-calculates all values in the current interval
    ''' </summary>
    Public Sub UpdateBaseCurveInterval(ByVal interval As CurveInterval)
        'remove old
        If Me._baseInterval IsNot Nothing Then
            Me._baseInterval.RemoveRelativeInterval()
        End If

        'set new
        Me._baseInterval = interval

        'update and re-calculate
        Update()
    End Sub

    Public Overrides Sub ScalePosition(ByVal factor As Double)
        ' Both ends scale by the same factor, so 2 to 5 times 10 gives 20 to 50; statistics and
        ' chart points are not refreshed.
        Me._eventTime *= factor
        Me._intervalEnd *= factor
    End Sub


    ''' <summary>
    ''' Adds a relative interval to the current interval
    ''' </summary>
    Public Sub AddRelativeInterval()
        ' Called by the constructors that link this interval as a base; the count drives
        ' IsBaseInterval.
        Me._numberOfRelatedIntervals += 1
    End Sub

    ''' <summary>
    ''' Removes a relative interval from the current interval
    ''' </summary>
    Public Sub RemoveRelativeInterval()
        Me._numberOfRelatedIntervals -= 1

        ' The count never goes below zero, so an extra removal from 0 leaves 0 rather than -1.
        If Me._numberOfRelatedIntervals < 0 Then
            Me._numberOfRelatedIntervals = 0
        End If
    End Sub


    Public Sub RemoveBaseInterval()
        ' Needs an existing base: its count is lowered, the link is dropped and Update reruns,
        ' after which RelativeMeanValue returns 0.
        Me._baseInterval.RemoveRelativeInterval()
        Me._baseInterval = Nothing
        Update()
    End Sub

    ''' <summary>
    ''' Saves the interval data to XML
    ''' </summary>
    Public Overrides Sub SaveXML(ByVal parentNode As XmlNode)
        Try
            ' Version "2" carries the Min and Max attributes that the XML constructor reads for
            ' any version except "1"; all doubles are formatted with invariant culture.
            Dim intervalNode As XmlElement = parentNode.OwnerDocument.CreateElement("CurveInterval")
            intervalNode.SetAttribute("Version", _FILE_VERSION)
            parentNode.AppendChild(intervalNode)
            intervalNode.SetAttribute("Name", Me._name)
            intervalNode.SetAttribute("Start", Me._eventTime.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            intervalNode.SetAttribute("End", Me._intervalEnd.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            intervalNode.SetAttribute("Curve", Me._curve.Name)
            intervalNode.SetAttribute("Mean", Me._meanValue.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            intervalNode.SetAttribute("Min", Me._minValue.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            intervalNode.SetAttribute("Max", Me._maxValue.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            ' SD and Slope are written even when they hold VALUE_MISSING.
            intervalNode.SetAttribute("SD", Me._sd.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            intervalNode.SetAttribute("Slope", Me._slope.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            intervalNode.SetAttribute("NumberOfPoints", Me._numberOfPoints.ToString)

            ' The base is stored by Name only, and an empty string marks no base; on load the name
            ' is resolved again through the curve.
            If Me._baseInterval IsNot Nothing Then
                intervalNode.SetAttribute("BaseInterval", Me._baseInterval.Name)
            Else
                intervalNode.SetAttribute("BaseInterval", "")
            End If

        Catch ex As Exception
            'throw exception higher
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Updates the events and re-calculates the interval values
    ''' </summary>
    ''' <returns>True on success</returns>
    Public Overrides Function Update() As Boolean
        ' Unlike CurveEvent.Update, success depends on recalculating the statistics, not on a
        ' single curve lookup; on failure the old values and chart items remain.
        If Me.CalculateValues() Then
            UpdateChartItems()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Sets values for the intervals
    ''' </summary>
    Private Sub GetMinMaxvalue()
        ' Reads the interval's curve values and sorts the second array, so its first and last
        ' elements are the minimum and maximum; 3, 1, 2 sorts to 1, 2, 3, giving min 1 and max 3.
        Dim a() As Double = Nothing
        Dim b() As Double = Nothing

        'get the curve values
        Me._curve.GetCurveValues(Me._eventTime, Me._intervalEnd, True, a, b)

        'sort values
        Array.Sort(b)

        'set values
        'just get ther first and last due to that the array is sorted, faster than to loop trough all of them
        Me._minValue = b(0)
        Me._maxValue = b(b.Length - 1)
    End Sub


    Protected Overrides Sub UpdateAppearance()
        If Me._chartItem IsNot Nothing Then
            If Me._selected Then
                'EVENT IS SELECTED
                Me._chartItem.Line.Width = CType(Me._curve.ZedGraphLineWidth, Single)
                ' Selected intervals switch to a filled circle of size 10 plus the width, and
                ' unselected ones to a VDash of 7 plus the width, so width 1 gives 11 against 8.
                Me._chartItem.Symbol.Type = SymbolType.Circle
                Me._chartItem.Symbol.Fill.IsVisible = True
                Me._chartItem.Symbol.Size = 10 + Me._chartItem.Line.Width
                If _chartItemName IsNot Nothing Then
                    Me._chartItemName.FontSpec.IsBold = True
                End If
            Else
                'EVENT IS NOT SELECTED
                Me._chartItem.Line.Width = CType(Me._curve.ZedGraphLineWidth, Single)
                Me._chartItem.Symbol.Type = SymbolType.VDash
                Me._chartItem.Symbol.Fill.IsVisible = False
                Me._chartItem.Symbol.Size = 7 + Me._chartItem.Line.Width
                If Me._chartItemName IsNot Nothing Then
                    Me._chartItemName.FontSpec.IsBold = False
                End If
            End If
        End If
    End Sub

    Protected Overrides Function CreateChartItem() As LineItem
        ' Unlike the event arrow, this item is a line segment from start to end, with both ends
        ' marked by VDash symbols.
        Dim item As New LineItem(Me._name)
        item.Line.Width = CType(Me._curve.ZedGraphLineWidth, Single)
        item.Label.IsVisible = False
        item.Color = Color.Black
        item.IsSelectable = False
        item.Symbol.IsVisible = True
        item.Symbol.Type = SymbolType.VDash
        item.Symbol.Size = 7 + item.Line.Width
        item.IsVisible = Me._visible
        item.Tag = Me 'set the Tag object to the event

        Dim start As Double
        Dim [end] As Double
        ' Each end takes its y value from the curve at that time, so the segment follows the curve
        ' level at both bounds.
        Me._curve.GetYValue(Me._eventTime, True, start)
        Me._curve.GetYValue(Me._intervalEnd, True, [end])
        item.AddPoint(Me._eventTime, start)
        item.AddPoint(Me._intervalEnd, [end])

        Return item
    End Function

    Protected Overrides Function CreateChartItemName() As ZedGraph.TextObj
        'create the text marker
        Dim start As Double
        Dim [end] As Double
        Me._curve.GetYValue(Me._eventTime, True, start)
        Me._curve.GetYValue(Me._intervalEnd, True, [end])
        ' The label sits at the midpoint of the segment, so points (2, 4) and (6, 8) give (4, 6),
        ' and it is rotated 90 degrees and left-aligned.
        Dim nameLabel As New TextObj(" " & Me._name, (Me._eventTime + Me._intervalEnd) / 2, (start + [end]) / 2, CoordType.AxisXYScale, AlignH.Left, AlignV.Center)
        nameLabel.ZOrder = ZOrder.C_BehindChartBorder
        nameLabel.IsClippedToChartRect = True
        nameLabel.FontSpec.Angle = 90
        nameLabel.FontSpec.Size = 14
        nameLabel.FontSpec.Fill.IsVisible = False
        nameLabel.FontSpec.Border.IsVisible = False
        nameLabel.FontSpec.StringAlignment = StringAlignment.Near
        nameLabel.IsVisible = Me._visible
        Return nameLabel
    End Function

    Private Sub UpdateChartItems()
        ' Uses the same scheme as CurveEvent. Fresh objects supply points and label location to
        ' the existing chart objects, which are reused so references held by the chart stay valid.
        ' This private copy is the one the interval's Update reaches.
        If Me._chartItem Is Nothing Then
            Me._chartItem = CreateChartItem()
            Me._chartItemName = CreateChartItemName()
        Else
            Dim i As LineItem = CreateChartItem()
            Me._chartItem.Points = i.Points

            If Me._chartItemName IsNot Nothing Then
                Dim t As TextObj = CreateChartItemName()
                Me._chartItemName.Location = t.Location
            End If

            UpdateAppearance()
        End If
    End Sub

    ''' <summary>
    ''' Calculates the interval values for min, max and average
    ''' </summary>
    ''' <returns>True on success</returns>
    Private Function CalculateValues() As Boolean
        Dim a() As Double = Nothing
        Dim b() As Double = Nothing

        'make sure that both points are within the curve bounds
        If Me._eventTime >= Me._curve.XMin AndAlso Me._eventTime < Me._curve.XMax AndAlso Me._intervalEnd > Me._curve.XMin AndAlso Me._intervalEnd <= Me._curve.XMax Then
            'get the curve values
            Me._curve.GetCurveValues(Me._eventTime, Me._intervalEnd, True, a, b)

            ' An endpoint value equal to Double.MaxValue counts as no data and fails the
            ' calculation without changing any field.
            If Not (b(0) = Double.MaxValue OrElse b(b.Length - 1) = Double.MaxValue) Then
                'set number of points
                Me._numberOfPoints = a.Length

                'calculate mean
                If Me._numberOfPoints > 0 Then
                    ' NonEquidistantMean is handed both arrays along with the _meanValue and _sd
                    ' fields.
                    MathFunctions.NonEquidistantMean(a, b, Me._meanValue, Me._sd)
                End If

                'calculate gradient
                If Me._numberOfPoints >= 4 Then
                    Me._slope = MathFunctions.Slope(a, b)
                Else
                    Me._sd = VALUE_MISSING
                    Me._slope = VALUE_MISSING
                End If

                'get max and min
                GetMinMaxvalue()

                'success
                Return True
            End If
        End If

        'caluclation failed
        Return False
    End Function


#End Region

End Class
