Imports System
Imports System.Globalization
Imports System.Xml
Imports System.Runtime.Serialization.Formatters.Soap


''' <summary>
''' Settings for one chart axis: value range, scale lock, log scale, axis line width, whether the
''' top or right axis is shown, and major and minor tick settings. It is saved as an XML element
''' with two TickInfo children.
''' </summary>
<Serializable()> _
Public Class AxisInfo
    ''' <summary>
    ''' Version 2 added the width and showTopRight attributes; the XML constructor checks this value
    ''' to decide whether to read them.
    ''' </summary>
    Private Const _FILE_VERSION As String = "2"
    Private Const _XML_AXIS_INFO As String = "AxisInfo"
    Private Const _XML_AXIS_MAX As String = "min"
    Private Const _XML_AXIS_MIN As String = "max"
    Private Const _XML_AXIS_LOCK_SCALE As String = "lock"
    Private Const _XML_AXIS_LOG As String = "log"
    Private Const _XML_AXIS_WIDTH As String = "width"
    Private Const _XML_AXIS_SHOW_TOP_RIGHT As String = "showTopRight"

    Private _minValue As Double = 0
    Private _maxValue As Double = 1
    Private _lockScale As Boolean = False
    Private _logScale As Boolean = False
    Private _width As Integer = 1
    Private _showTopRight As Boolean = True

    ''' <summary>
    ''' Major ticks start at size 5 and minor ticks at 2.5, set by the TickInfo constructor.
    ''' </summary>
    Private _majorTick As TickInfo = New TickInfo(True)
    Private _minorTick As TickInfo = New TickInfo(False)

    Public Sub New()
        'Empty constructor
    End Sub

    ''' <summary>
    ''' Tick settings, line width and showTopRight keep their field initialiser values.
    ''' </summary>
    Public Sub New(ByVal minValue As Double, ByVal maxValue As Double, ByVal lockScale As Boolean, ByVal logScale As Boolean)
        _minValue = minValue
        _maxValue = maxValue
        _lockScale = lockScale
        _logScale = logScale
    End Sub

    ''' <summary>
    ''' Expects the element written by SaveXML, with numbers in invariant format and the major and
    ''' then the minor TickInfo as the first and second child nodes.
    ''' </summary>
    Public Sub New(ByVal axisInfoNode As XmlNode)
        Dim node As XmlElement = axisInfoNode

        Dim version As String = node.GetAttribute("Version")
        ' Invariant parsing with NumberStyles.Float accepts values such as "0.5" or "1E-05"
        ' whatever the user's locale.
        _minValue = Double.Parse(node.GetAttribute(_XML_AXIS_MIN), System.Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo)
        _maxValue = Double.Parse(node.GetAttribute(_XML_AXIS_MAX), System.Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo)
        _lockScale = [Boolean].Parse(node.GetAttribute(_XML_AXIS_LOCK_SCALE))
        _logScale = [Boolean].Parse(node.GetAttribute(_XML_AXIS_LOG))
        _majorTick = New TickInfo(node.ChildNodes(0))
        _minorTick = New TickInfo(node.ChildNodes(1))

        ' Any version other than "2", including a missing attribute, skips these attributes and
        ' uses width 1 with the top and right axes shown.
        If version = "2" Then
            _width = Integer.Parse(node.GetAttribute(_XML_AXIS_WIDTH))
            _showTopRight = [Boolean].Parse(node.GetAttribute(_XML_AXIS_SHOW_TOP_RIGHT))
        Else 'Before2Version
            _width = 1
            _showTopRight = True
        End If
    End Sub

    Public Property ShowTopRightAxises() As Boolean
        Get
            Return _showTopRight
        End Get
        Set(ByVal value As Boolean)
            _showTopRight = value
        End Set
    End Property


    ''' <summary>
    ''' Width of the axis line, 1 by default.
    ''' </summary>
    Public Property AxisLineWidht() As Integer
        Get
            Return _width
        End Get
        Set(ByVal value As Integer)
            _width = value
        End Set
    End Property

    Public Property LockScale() As Boolean
        Get
            Return _lockScale
        End Get
        Set(ByVal value As Boolean)
            _lockScale = value
        End Set
    End Property

    Public Property AxisMin() As Double
        Get
            Return _minValue
        End Get
        Set(ByVal value As Double)
            _minValue = value
        End Set
    End Property

    Public Property AxisMax() As Double
        Get
            Return _maxValue
        End Get
        Set(ByVal value As Double)
            _maxValue = value
        End Set
    End Property

    Public Property LogScale() As Boolean
        Get
            Return _logScale
        End Get
        Set(ByVal value As Boolean)
            _logScale = value
        End Set
    End Property

    Public Property MajorTickInfo() As TickInfo
        Get
            Return _majorTick
        End Get
        Set(ByVal value As TickInfo)
            _majorTick = value
        End Set
    End Property

    Public Property MinorTickInfo() As TickInfo
        Get
            Return _minorTick
        End Get
        Set(ByVal value As TickInfo)
            _minorTick = value
        End Set
    End Property

    Public Function SaveXML() As XmlElement
        Dim doc As XmlDocument = New XmlDocument
        Dim node As XmlElement = doc.CreateElement(_XML_AXIS_INFO)
        node.SetAttribute("Version", _FILE_VERSION)
        ' Written in invariant format, so a file saved under a comma-decimal locale still loads
        ' elsewhere: 0.5 is written as "0.5", not "0,5".
        node.SetAttribute(_XML_AXIS_MIN, _minValue.ToString(NumberFormatInfo.InvariantInfo))
        node.SetAttribute(_XML_AXIS_MAX, _maxValue.ToString(NumberFormatInfo.InvariantInfo))
        node.SetAttribute(_XML_AXIS_LOCK_SCALE, _lockScale.ToString)
        node.SetAttribute(_XML_AXIS_LOG, _logScale.ToString)
        node.SetAttribute(_XML_AXIS_WIDTH, _width.ToString)
        node.SetAttribute(_XML_AXIS_SHOW_TOP_RIGHT, _showTopRight.ToString)

        ' The major-then-minor order must match the child indexes read by the XML constructor.
        node.AppendChild(doc.ImportNode(_majorTick.SaveXML, True))
        node.AppendChild(doc.ImportNode(_minorTick.SaveXML, True))

        Return node
    End Function

End Class
