Imports System
Imports System.Globalization
Imports System.Xml
Imports System.Runtime.Serialization.Formatters.Soap

''' <summary>
''' Tick mark settings for one axis, either major or minor: visibility, size, spacing, whether
''' spacing is automatic, and grid line visibility. They are saved as a TickInfo XML element inside
''' AxisInfo.
''' </summary>
<Serializable()> _
Public Class TickInfo
    Implements ICloneable

    Private Const _FILE_VERSION As String = "1"
    Private Const _XML_TICK_INFO As String = "TickInfo"
    Private Const _XML_TICK_VISIBLE As String = "TickVisible"
    Private Const _XML_TICK_SIZE As String = "TickSize"
    Private Const _XML_TICK_DIST As String = "TickDist"
    Private Const _XML_TICK_AUTO As String = "TickAuto"
    Private Const _XML_TICK_GRIDLINE As String = "GridLine"

    Private _tickVisible As Boolean = True
    Private _tickSize As Double = 5
    ''' <summary>
    ''' The default distance is 0, with automatic spacing switched on.
    ''' </summary>
    Private _tickDistance As Double = 0
    Private _tickDistanceAuto As Boolean = True
    Private _gridLineVisible As Boolean = False

    Public Sub New()
        'Empty constructor
    End Sub

    ''' <summary>
    ''' Only the size depends on the flag, 5 for major and 2.5 for minor; every other field keeps
    ''' its initialiser.
    ''' </summary>
    Public Sub New(ByVal major As Boolean)
        If major Then
            _tickSize = 5
        Else
            _tickSize = 2.5
        End If
    End Sub

    ''' <summary>
    ''' Expects a TickInfo element as written by SaveXML; any missing attribute makes its Parse call
    ''' throw.
    ''' </summary>
    Public Sub New(ByVal axisInfoNode As XmlNode)
        Dim node As XmlElement = axisInfoNode

        Dim version As String = node.GetAttribute("Version")
        _tickVisible = [Boolean].Parse(node.GetAttribute(_XML_TICK_VISIBLE))
        ' Invariant parsing, so "2.5" reads as the same value in every locale.
        _tickSize = Double.Parse(node.GetAttribute(_XML_TICK_SIZE), System.Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo)
        _tickDistance = Double.Parse(node.GetAttribute(_XML_TICK_DIST), System.Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo)
        _tickDistanceAuto = [Boolean].Parse(node.GetAttribute(_XML_TICK_AUTO))
        _gridLineVisible = [Boolean].Parse(node.GetAttribute(_XML_TICK_GRIDLINE))
    End Sub

    ''' <summary>
    ''' Deep copy made by writing and re-reading XML, so exactly the five saved fields are carried
    ''' over.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return New TickInfo(SaveXML)
    End Function

    Public Property Visible() As Boolean
        Get
            Return _tickVisible
        End Get
        Set(ByVal value As Boolean)
            _tickVisible = value
        End Set
    End Property

    Public Property Size() As Double
        Get
            Return _tickSize
        End Get
        Set(ByVal value As Double)
            _tickSize = value
        End Set
    End Property

    Public Property Distance() As Double
        Get
            Return _tickDistance
        End Get
        Set(ByVal value As Double)
            _tickDistance = value
        End Set
    End Property

    Public Property AutoDistance() As Boolean
        Get
            Return _tickDistanceAuto
        End Get
        Set(ByVal value As Boolean)
            _tickDistanceAuto = value
        End Set
    End Property

    Public Property GridLineVisible() As Boolean
        Get
            Return _gridLineVisible
        End Get
        Set(ByVal value As Boolean)
            _gridLineVisible = value
        End Set
    End Property


    ''' <summary>
    ''' Compares all five fields. Size and Distance use exact Double equality, so 2.5 equals 2.5,
    ''' but two values that differ only in the last bit are unequal.
    ''' </summary>
    Public Shared Overloads Operator =(ByVal tickInfo1 As TickInfo, ByVal tickInfo2 As TickInfo) As Boolean
        Dim returnValue As Boolean = True
        ' True is default value

        returnValue = returnValue AndAlso tickInfo1.AutoDistance = tickInfo2.AutoDistance
        returnValue = returnValue AndAlso tickInfo1.Distance = tickInfo2.Distance
        returnValue = returnValue AndAlso tickInfo1.GridLineVisible = tickInfo2.GridLineVisible
        returnValue = returnValue AndAlso tickInfo1.Size = tickInfo2.Size
        returnValue = returnValue AndAlso tickInfo1.Visible = tickInfo2.Visible

        Return returnValue

    End Operator

    Public Shared Overloads Operator <>(ByVal tickInfo1 As TickInfo, ByVal tickInfo2 As TickInfo) As Boolean
        ' Defined as the negation of = so the two operators always agree.
        Return Not (tickInfo1 = tickInfo2)
    End Operator

    ''' <summary>
    ''' Returns an element owned by its own new XmlDocument; AxisInfo.SaveXML imports it into its
    ''' document.
    ''' </summary>
    Public Function SaveXML() As XmlElement
        Dim doc As XmlDocument = New XmlDocument
        Dim node As XmlElement = doc.CreateElement(_XML_TICK_INFO)
        node.SetAttribute("Version", _FILE_VERSION)
        node.SetAttribute(_XML_TICK_VISIBLE, _tickVisible.ToString)
        ' Invariant format, so 2.5 is written as "2.5" under any culture and the XML constructor
        ' reads it back unchanged.
        node.SetAttribute(_XML_TICK_SIZE, _tickSize.ToString(NumberFormatInfo.InvariantInfo))
        node.SetAttribute(_XML_TICK_DIST, _tickDistance.ToString(NumberFormatInfo.InvariantInfo))
        node.SetAttribute(_XML_TICK_AUTO, _tickDistanceAuto.ToString)
        node.SetAttribute(_XML_TICK_GRIDLINE, _gridLineVisible.ToString)

        Return node
    End Function

End Class
