''' <summary>
''' Describes an arrow
''' </summary>
''' <remarks>
''' Note: in the case of a guide line arrow format doesn't matter. Just give a line with x1=x2 to give
''' a hoizontal line
''' </remarks>
<Serializable()> _
Public Class ChartArrow
    Implements ICloneable

#Region "Fields"
    ''' <summary>
    ''' Element name SaveXML gives each arrow, made public so other code can match on it.
    ''' </summary>
    Public Const XML_CHART_ARROW As String = "ChartArrow"
    ''' <summary>
    ''' Written as the Version attribute; the XML constructor reads the guide-line attributes only
    ''' when Version is "2".
    ''' </summary>
    Private Const _FILE_VERSION As String = "2"
    Private Const _XML_X_START As String = "startX"
    Private Const _XML_Y_START As String = "startY"
    Private Const _XML_X_END As String = "endX"
    Private Const _XML_Y_END As String = "endY"
    Private Const _XML_SHOW_ARROW As String = "showArrow"
    Private Const _XML_ARROW_SIZE As String = "arrowSize"
    Private Const _XML_IS_GUIDE_LINE As String = "isGuideLine"
    Private Const _XML_X_AXIS As String = "xAxis"
    ''' <summary>
    ''' With the defaults a new arrow runs from (0,0) to (1,1) in scale units, is 1 wide, has a
    ''' 12-size head, is black and is not a guide line.
    ''' </summary>
    Private _startX As Double = 0
    Private _startY As Double = 0
    Private _endX As Double = 1
    Private _endY As Double = 1
    Private _lineWidth As Integer = 1
    Private _showArrow As Boolean = True
    Private _arrowSize As Double = 12
    Private _color As Color = Color.Black
    Private _isGuideLine As Boolean = False
    Private _xAxis As Boolean = True
    ''' <summary>
    ''' Lazily built drawing object, skipped by binary serialization; every setter that changes the
    ''' drawing sets it to Nothing so ZedGraphArrow builds it again.
    ''' </summary>
    <NonSerialized()> Private _zedgraphArrow As ZedGraph.ArrowObj
    ''' <summary>
    ''' Set by the coordinate and style setters, xAxisScale and UpdatePosition; cleared only by the
    ''' XML constructor and SaveXML.
    ''' </summary>
    Private _isDirty As Boolean
#End Region

#Region "Construction"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the attributes SaveXML writes; numbers are parsed with the invariant culture, so a
    ''' malformed value throws rather than loading a partial arrow.
    ''' </summary>
    Public Sub New(ByVal textBoxInfoNode As Xml.XmlElement)
        Me.New()
        Dim element As Xml.XmlElement = textBoxInfoNode
        Dim version As String = element.GetAttribute("Version")
        _startX = Double.Parse(element.GetAttribute(_XML_X_START), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
        _startY = Double.Parse(element.GetAttribute(_XML_Y_START), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
        _endX = Double.Parse(element.GetAttribute(_XML_X_END), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
        _endY = Double.Parse(element.GetAttribute(_XML_Y_END), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
        ' NumberStyles.Float lets a whole number written as "2.0" or "2E0" parse into the integer
        ' width.
        _lineWidth = Integer.Parse(element.GetAttribute("LineWidth"), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
        _showArrow = Boolean.Parse(element.GetAttribute(_XML_SHOW_ARROW))
        _arrowSize = Double.Parse(element.GetAttribute(_XML_ARROW_SIZE), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
        ' Color is the signed ARGB integer from ToArgb, so opaque black round-trips as -16777216.
        _color = Color.FromArgb(Integer.Parse(element.GetAttribute("Color")))
        ' Any other version keeps the field defaults, so the element loads as an ordinary arrow
        ' with XAxisGuide True.
        If version = "2" Then
            _isGuideLine = Boolean.Parse(element.GetAttribute(_XML_IS_GUIDE_LINE))
            _xAxis = Boolean.Parse(element.GetAttribute(_XML_X_AXIS))
        End If
        ' The object now matches its XML, so it starts clean.
        _isDirty = False
    End Sub

#End Region
    ''' <summary>
    ''' Copies through SaveXML and the XML constructor, so the clone gets its own fields and an
    ''' empty ZedGraph cache; the source's IsDirty is kept as it was.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim wasDirty As Boolean = _isDirty
        Dim copy As New ChartArrow(SaveXML)
        _isDirty = wasDirty
        Return copy
    End Function
#Region "Properties"
    ''' <summary>
    ''' Determines whether this instance is a guide line.
    ''' </summary>
    ''' <remarks>
    ''' Guide lines exist at a steady level (SrartY is the level) and are vertical and horizontal.
    ''' If XAxisGuide is True then there is also a StartX
    ''' </remarks>
    Public Property IsGuideLine() As Boolean
        Get
            Return _isGuideLine
        End Get
        Set(ByVal value As Boolean)
            _isGuideLine = value
            _zedgraphArrow = Nothing
            _isDirty = True
        End Set
    End Property
    ''' <summary>
    ''' If a guide line then is this along the X axis (else along Y axis)
    ''' </summary>
    Public Property XAxisGuide() As Boolean
        Get
            Return _xAxis
        End Get
        Set(ByVal value As Boolean)
            _xAxis = value
            _zedgraphArrow = Nothing
            _isDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether this instance is dirty. As opposed the normal ZedGraph object it does
    ''' not provide a means of coupling with the underlying Zedgraph object.
    ''' </summary>
    ''' <value><c>true</c> if this instance is dirty; otherwise, <c>false</c>.</value>
    Public Property IsDirty() As Boolean
        Get
            Return _isDirty
        End Get
        Set(ByVal value As Boolean)
            _isDirty = value
        End Set
    End Property
    ''' <summary>
    ''' Gets the arrow as a ZedGraph.ArrowObj which may be used to draw this arrow
    ''' </summary>
    ''' <value>The ZedGraph arrow</value>
    Public ReadOnly Property ZedGraphArrow() As ZedGraph.ArrowObj
        Get
            ' Built only on first use or after a setter cleared the cache; later calls return the
            ' same instance.
            If _zedgraphArrow Is Nothing Then
                If _isGuideLine Then
                    ' Vertical guide: X is in scale units at StartX and Y spans chart fractions 0
                    ' to 1, so the line covers the full plot height whatever the Y scale; EndX and
                    ' EndY are not used.
                    If _xAxis Then
                        _zedgraphArrow = New ZedGraph.ArrowObj(_color, _arrowSize, _startX, 0, _startX, 1)
                        _zedgraphArrow.Location.CoordinateFrame = ZedGraph.CoordType.XScaleYChartFraction

                    Else
                        ' Horizontal guide: Y is in scale units at StartY and X spans the full
                        ' chart width as fractions 0 to 1.
                        _zedgraphArrow = New ZedGraph.ArrowObj(_color, _arrowSize, 0, _startY, 1, _startY)
                        _zedgraphArrow.Location.CoordinateFrame = ZedGraph.CoordType.XChartFractionYScale
                    End If
                    ' Guide lines never get an arrowhead, whatever ShowArrow holds.
                    _zedgraphArrow.IsArrowHead = False
                Else
                    _zedgraphArrow = New ZedGraph.ArrowObj(_color, _arrowSize, _startX, _startY, _endX, _endY)
                    _zedgraphArrow.IsArrowHead = _showArrow
                End If
                _zedgraphArrow.Line.Width = _lineWidth
                ' The tag links the ZedGraph object back to this ChartArrow, so code that only has
                ' the drawn object can reach it.
                _zedgraphArrow.Tag = Me
                ' Clipping keeps a line that goes past the axis ranges inside the plot area.
                _zedgraphArrow.IsClippedToChartRect = True
            End If
            Return _zedgraphArrow
        End Get
    End Property
    ''' <summary>
    ''' Gets or sets the X coordinate for the start of the arrow.
    ''' </summary>
    ''' <remarks>
    ''' Setting this resets the underlying Zedgraph object
    ''' </remarks>
    Public Property StartX() As Double
        Get
            Return _startX
        End Get
        Set(ByVal value As Double)
            _startX = value
            _zedgraphArrow = Nothing
            _isDirty = True
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the Y coordinate for the start of the arrow.
    ''' </summary>
    ''' <remarks>
    ''' Setting this resets the underlying Zedgraph object
    ''' </remarks>
    Public Property StartY() As Double
        Get
            Return _startY
        End Get
        Set(ByVal value As Double)
            _startY = value
            _zedgraphArrow = Nothing
            _isDirty = True
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the X coordinate for the end of the arrow.
    ''' </summary>
    ''' <remarks>
    ''' Setting this resets the underlying Zedgraph object
    ''' </remarks>
    Public Property EndX() As Double
        Get
            Return _endX
        End Get
        Set(ByVal value As Double)
            _endX = value
            _zedgraphArrow = Nothing
            _isDirty = True
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the Y coordinate for the end of the arrow.
    ''' </summary>
    ''' <remarks>
    ''' Setting this resets the underlying Zedgraph object
    ''' </remarks>
    Public Property EndY() As Double
        Get
            Return _endY
        End Get
        Set(ByVal value As Double)
            _endY = value
            _zedgraphArrow = Nothing
            _isDirty = True
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the width of the line used to draw the arrow.
    ''' </summary>
    ''' <remarks>
    ''' Setting this resets the underlying Zedgraph object
    ''' </remarks>
    Public Property LineWidth() As Integer
        Get
            Return _lineWidth
        End Get
        Set(ByVal value As Integer)
            _lineWidth = value
            _zedgraphArrow = Nothing
            _isDirty = True
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets whether to draw an arrow.
    ''' </summary>
    ''' <remarks>
    ''' Setting this resets the underlying Zedgraph object
    ''' </remarks>
    Public Property ShowArrow() As Boolean
        Get
            Return _showArrow
        End Get
        Set(ByVal value As Boolean)
            _showArrow = value
            _zedgraphArrow = Nothing
            _isDirty = True
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the arrow size.
    ''' </summary>
    ''' <remarks>
    ''' Setting this resets the underlying Zedgraph object
    ''' </remarks>
    Public Property ArrowSize() As Double
        Get
            Return _arrowSize
        End Get
        Set(ByVal value As Double)
            _arrowSize = value
            _zedgraphArrow = Nothing
            _isDirty = True
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the arrow colour.
    ''' </summary>
    ''' <remarks>
    ''' Setting this resets the underlying Zedgraph object
    ''' </remarks>
    Public Property Color() As Color
        Get
            Return _color
        End Get
        Set(ByVal value As Color)
            _color = value
            _zedgraphArrow = Nothing
            _isDirty = True
        End Set
    End Property

#End Region
#Region "Methods"
    ''' <summary>
    ''' Updates the X coordinates of the arrow according to the scale factor. Is used when the scale for 
    ''' TopAxis is defined as a ratio of X-axis scale 
    ''' </summary>
    ''' <param name="scale">The scale factor.</param>
    Public Sub xAxisScale(ByVal scale As Double)
        ' A horizontal guide is placed only by a Y value, so it is left alone; arrows and vertical
        ' guides scale, e.g. StartX 2 and EndX 5 with scale 0.5 become 1 and 2.5.
        If Not _isGuideLine OrElse _xAxis Then
            _startX *= scale
            _endX *= scale
            _zedgraphArrow = Nothing
            _isDirty = True
        End If
    End Sub
    ''' <summary>
    ''' Updates the positions with the position of the ZedGraph arrow
    ''' </summary>
    ''' <param name="location">Location from the arrow</param>
    Public Sub UpdatePosition(ByVal location As ZedGraph.Location)
        ' The cache is kept because the location comes from the drawn object itself; values are
        ' copied as they are, so for a guide line the chart-fraction ends 0 and 1 land in the Y or
        ' X fields.
        _startX = location.X1
        _startY = location.Y1
        _endX = location.X2
        _endY = location.Y2
        _isDirty = True
    End Sub
    ''' <summary>
    ''' Saves arrow XML
    ''' </summary>
    ''' <returns>XML data</returns>
    Public Function SaveXML() As Xml.XmlElement
        ' Each call makes a new XmlDocument, so the returned element belongs to that document and
        ' must be imported before it is added to another one.
        Dim xmlDocument As New Xml.XmlDocument()
        Dim element As Xml.XmlElement = xmlDocument.CreateElement(XML_CHART_ARROW)

        ' The "Version" attribute is to verify the file format on input 
        element.SetAttribute("Version", _FILE_VERSION)
        element.SetAttribute(_XML_X_START, _startX.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        element.SetAttribute(_XML_Y_START, _startY.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        element.SetAttribute(_XML_X_END, _endX.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        element.SetAttribute(_XML_Y_END, _endY.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        ' LineWidth and Color are integers written with the current culture; Booleans are written
        ' as "True" or "False", which Boolean.Parse reads back.
        element.SetAttribute("LineWidth", _lineWidth.ToString)
        element.SetAttribute(_XML_SHOW_ARROW, _showArrow.ToString)
        element.SetAttribute(_XML_ARROW_SIZE, _arrowSize.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        element.SetAttribute("Color", _color.ToArgb().ToString)
        element.SetAttribute(_XML_IS_GUIDE_LINE, _isGuideLine.ToString)
        element.SetAttribute(_XML_X_AXIS, _xAxis.ToString)
        ' Saving counts as persisting the current state, so the dirty flag is cleared.
        _isDirty = False
        Return element
    End Function
#End Region
End Class
