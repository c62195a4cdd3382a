Imports ZedGraph
Imports System.Drawing.Drawing2D
Imports System.Xml
Imports System.Globalization

<Serializable()> Public Class CurveEvent
    Implements IDisposable, ICloneable


    '--------------------
    'FIELDS
    '--------------------
#Region " Fields "

    'constants for XML-file
    Private Const _FILE_VERSION As String = "1"

    'event name
    Protected _name As String = ""

    'time-point when event occours
    Protected _eventTime As Double

    'curve that the event belongs to
    Protected _curve As Curve

    'visibility of event marker
    Protected _visible As Boolean

    'event select status
    <NonSerialized()> Protected _selected As Boolean

    'the zedgraph item for the event
    <NonSerialized()> Protected _chartItem As LineItem

    'the zedgraph item for the event name
    <NonSerialized()> Protected _chartItemName As TextObj

#End Region




    '--------------------
    'CONSTRUCTORS
    '--------------------
#Region " Constructors "

    'empty constructor used for deserialization
    Public Sub New()

    End Sub

    'constructor
    Public Sub New(ByVal name As String, ByVal time As Double, ByVal curve As Curve)
        ' Chaining to the empty constructor keeps one starting point shared with deserialization.
        ' The new event takes the curve's current visibility and starts unselected.
        Me.New()
        Me._name = name
        Me._eventTime = time
        Me._curve = curve
        Me._visible = curve.Visible
        Me._selected = False
    End Sub

    'constructor XML-node
    Public Sub New(ByVal eventNode As XmlElement, ByVal curve As Curve)
        Me.New()

        Dim fileVersion As String = eventNode.GetAttribute("Version")

        Me._name = eventNode.GetAttribute("Name")
        ' The time is parsed with invariant culture to match the invariant format SaveXML writes,
        ' so a saved "2.5" reads back as 2.5 under any locale.
        Me._eventTime = Double.Parse(eventNode.GetAttribute("Time"), NumberStyles.Float, NumberFormatInfo.InvariantInfo)

        'set the curve
        Dim c As String = eventNode.GetAttribute("Curve")
        ' The event links to the passed curve only when the saved Curve attribute equals its Name;
        ' otherwise _curve stays Nothing, while visibility is still read from the passed curve.
        If curve.Name.Equals(c) Then
            Me._curve = curve
        End If

        Me._visible = curve.Visible
        Me._selected = False
    End Sub

#End Region


    '--------------------
    'METHODS
    '--------------------
#Region " Methods "

    ''' <summary>
    ''' Creates a deep copy of the current object
    ''' </summary>
    Public Overridable Overloads Function Clone() As Object Implements System.ICloneable.Clone
        ' The copy shares the same Curve object and takes this event's name, time and visibility;
        ' selection and chart items are not carried over, so the copy builds its own on first use.
        Dim copy As New CurveEvent(Me._name, Me._eventTime, Me._curve)
        copy.Visible = Me.Visible
        Return copy
    End Function


    Public ReadOnly Property UniqueName() As String
        Get
            ' Joins the curve name and the event name with a colon, so curve "A" and event "Peak"
            ' give "A:Peak".
            Return Me._curve.Name & ":" & Me._name
        End Get
    End Property

    Public Property Name() As String
        Get
            Return Me._name
        End Get
        Set(ByVal Value As String)
            Me._name = Value
        End Set
    End Property

    Public Property EventTime() As Double
        Get
            Return Me._eventTime
        End Get
        Set(ByVal Value As Double)
            Me._eventTime = Value
        End Set
    End Property

    Public Property Curve() As Curve
        Get
            Return Me._curve
        End Get
        Set(ByVal Value As Curve)
            Me._curve = Value
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> Public Property Selected() As Boolean
        Get
            Return Me._selected
        End Get
        Set(ByVal Value As Boolean)
            Me._selected = Value
            ' Restyles any existing chart item at once; the call is overridable, so an interval
            ' also switches its symbol type here.
            UpdateAppearance()
        End Set
    End Property

    'the ZedGraph chart items
    <Xml.Serialization.XmlIgnore()> Public ReadOnly Property ZedgraphItem() As LineItem
        Get
            ' The item is created on first read, and every read reapplies the selection styling
            ' and the curve's current line width.
            If Me._chartItem Is Nothing Then
                Me._chartItem = CreateChartItem()
            End If
            UpdateAppearance()
            Return Me._chartItem
        End Get
    End Property
    <Xml.Serialization.XmlIgnore()> Public ReadOnly Property ZedgraphItemName() As TextObj
        Get
            ' Created on first read like the line item, but no styling is reapplied on read.
            If Me._chartItemName Is Nothing Then
                Me._chartItemName = CreateChartItemName()
            End If
            Return Me._chartItemName
        End Get
    End Property


    Public Property Visible() As Boolean
        Get
            Return Me._visible
        End Get
        Set(ByVal Value As Boolean)
            Me._visible = Value
            ' Visibility is pushed into chart items only if they already exist; items created
            ' later read _visible themselves.
            If Me._chartItem IsNot Nothing Then
                Me._chartItem.IsVisible = Value
            End If
            If Me._chartItemName IsNot Nothing Then
                Me._chartItemName.IsVisible = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Disposal procedure
    ''' </summary>
    Public Overridable Overloads Sub Dispose() Implements System.IDisposable.Dispose
        'remove reference
        Me._curve = Nothing
    End Sub


    ''' <summary>
    ''' Scales the event time point with factor
    ''' </summary>
    Public Overridable Sub ScalePosition(ByVal factor As Double)
        ' Only the stored time changes, so 2.5 scaled by 1000 becomes 2500; chart items keep their
        ' old points until Update runs.
        Me._eventTime *= factor
    End Sub


    ''' <summary>
    ''' Saves the event data to XML
    ''' </summary>
    ''' <param name="parentNode">The node to which to add the data</param>
    Public Overridable Sub SaveXML(ByVal parentNode As XmlNode)
        Try
            ' Writes a CurveEvent element with Version, Name, invariant Time and the owning
            ' curve's Name, the attributes the XML constructor reads back; any failure is rethrown
            ' unchanged.
            Dim eventNode As XmlElement = parentNode.OwnerDocument.CreateElement("CurveEvent")
            eventNode.SetAttribute("Version", _FILE_VERSION)
            parentNode.AppendChild(eventNode)
            eventNode.SetAttribute("Name", Me._name)
            eventNode.SetAttribute("Time", Me._eventTime.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            eventNode.SetAttribute("Curve", Me._curve.Name)
        Catch ex As Exception
            'throw exception higher
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Updates the event points according to the curve data
    ''' </summary>
    ''' <returns>True on success</returns>
    Public Overridable Function Update() As Boolean
        Dim y As Double

        ' GetYValue reports whether the curve yields a value at the event time; when it does not,
        ' chart items are left as they were and False is returned.
        If Me._curve.GetYValue(Me._eventTime, True, y) Then
            UpdateChartItems()
            Return True
        End If

        Return False
    End Function

    Private Sub UpdateChartItems()
        ' The first call builds both chart objects. Later calls copy points and label location
        ' from fresh throwaway objects into the existing ones, so a pane already holding them
        ' shows the change without re-adding.
        If Me._chartItem Is Nothing Then
            Me._chartItem = CreateChartItem()
            Me._chartItemName = CreateChartItemName()
        Else
            Dim i As LineItem = CreateChartItem()
            Me._chartItem.Points = i.Points
            If i.Symbol.UserSymbol IsNot Nothing Then i.Symbol.UserSymbol.Dispose()
            If Me._chartItemName IsNot Nothing Then
                Dim t As TextObj = CreateChartItemName()
                Me._chartItemName.Location = t.Location
            End If
            UpdateAppearance()
        End If
    End Sub


    Protected Overridable Function CreateChartItem() As LineItem
        ' The user symbol is three strokes from the origin, one long and two short at an angle,
        ' forming an arrow-like marker.
        Dim symbolPath As New GraphicsPath()
        symbolPath.AddLine(0.0F, 0.0F, 0.0F, 1.5F)
        symbolPath.AddLine(0.0F, 0.0F, 0.4F, 0.6F)
        symbolPath.AddLine(0.0F, 0.0F, -0.4F, 0.6F)
        Dim item As New LineItem(Me._name)
        item.Line.Width = CType(Me._curve.ZedGraphLineWidth, Single)
        item.Label.IsVisible = False
        item.Color = Color.Black
        item.IsSelectable = False
        item.Symbol.IsVisible = True
        item.Symbol.UserSymbol = symbolPath
        item.Symbol.Type = SymbolType.UserDefined
        ' Symbol size grows with the curve line width, so width 2 gives 12; UpdateAppearance uses
        ' 14 plus the width when selected.
        item.Symbol.Size = 10 + item.Line.Width
        item.Symbol.Fill.IsVisible = False
        item.IsVisible = Me._visible
        ' Tag points back to this event, so chart-level code can map a LineItem to its event.
        item.Tag = Me 'set the Tag object to the event

        'add point (to avoid point drawn at position 0 for selecting)
        Dim y As Double
        Me._curve.GetYValue(Me._eventTime, True, y)
        ' The single point sits at the event time on the curve, with both coordinates shifted by
        ' the curve offsets so the marker follows a displaced curve.
        item.AddPoint(Me._eventTime + Me._curve.OffsetX, y + Me._curve.OffsetY)

        Return item
    End Function


    Protected Overridable Function CreateChartItemName() As TextObj
        'create the text marker
        Dim y As Double
        Me._curve.GetYValue(Me._eventTime, True, y)
        ' The label is anchored at the same offset point as the marker, aligned right and bottom,
        ' with a leading space between the text and the anchor.
        Dim nameLabel As New TextObj(" " & Me._name, Me._eventTime + Me._curve.OffsetX, y + Me._curve.OffsetY, CoordType.AxisXYScale, AlignH.Right, AlignV.Bottom)
        nameLabel.ZOrder = ZOrder.C_BehindChartBorder
        nameLabel.IsClippedToChartRect = True
        nameLabel.FontSpec.Angle = 45
        nameLabel.FontSpec.Size = 11
        nameLabel.FontSpec.FontColor = Color.Black
        nameLabel.FontSpec.Fill.IsVisible = False
        nameLabel.FontSpec.Border.IsVisible = False
        nameLabel.FontSpec.StringAlignment = StringAlignment.Near
        nameLabel.IsVisible = Me._visible
        Return nameLabel
    End Function




    Protected Overridable Sub UpdateAppearance()
        ' Nothing is styled until the chart item exists; the line width is re-read from the curve
        ' each time, so width changes on the curve carry over.
        If Me._chartItem IsNot Nothing Then
            ' Selected markers get a filled symbol and a bold label; line width 1 gives size 15
            ' when selected and 11 when not.
            If Me._selected Then
                'EVENT IS SELECTED
                Me._chartItem.Line.Width = CType(Me._curve.ZedGraphLineWidth, Single)
                Me._chartItem.Symbol.Fill.IsVisible = True
                Me._chartItem.Symbol.Size = CType(14 + Me._chartItem.Line.Width, Single)
                If _chartItemName IsNot Nothing Then
                    Me._chartItemName.FontSpec.IsBold = True
                End If
            Else
                'EVENT IS NOT SELECTED
                Me._chartItem.Line.Width = CType(Me._curve.ZedGraphLineWidth, Single)
                Me._chartItem.Symbol.Fill.IsVisible = False
                Me._chartItem.Symbol.Size = CType(10 + Me._chartItem.Line.Width, Single)
                If Me._chartItemName IsNot Nothing Then
                    Me._chartItemName.FontSpec.IsBold = False
                End If
            End If
        End If
    End Sub

#End Region

End Class
