Imports System
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Xml

''' <summary>
''' Pairs the X and Y axis settings of a chart and records whether either was replaced since the
''' last save.
''' </summary>
<Serializable()> _
Public Class ChartAxisInfo
    Implements System.ICloneable

    Private Const _FILE_VERSION As String = "1"
    Public Const XML_CHART_AXIS_INFO As String = "ChartAxisInfo"
    Private Const _XML_X_AXIS As String = "XAxis"
    Private Const _XML_Y_AXIS As String = "YAxis"

    Private _xAxis As AxisInfo
    Private _yAxis As AxisInfo
    ''' <summary>
    ''' Set by the XAxisInfo and YAxisInfo setters and cleared by SaveXML; changes made through a
    ''' returned AxisInfo's own properties do not set it.
    ''' </summary>
    Private _isDirty As Boolean

    ''' <summary>
    ''' Deep copy made by writing and re-reading XML; because SaveXML clears _isDirty, cloning also
    ''' marks this object clean.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return New ChartAxisInfo(SaveXML)
    End Function

    Public Sub New()
        _xAxis = New AxisInfo(0, 1, False, False)
        _yAxis = New AxisInfo(0, 1, False, False)
        _isDirty = False
    End Sub

    ''' <summary>
    ''' The same lockScale value is applied to both axes.
    ''' </summary>
    Public Sub New(ByVal lockScale As Boolean, _
                    ByVal xMin As Double, ByVal xMax As Double, ByVal xLog As Boolean, _
                    ByVal ymin As Double, ByVal yMax As Double, ByVal yLog As Boolean)
        _xAxis = New AxisInfo(xMin, xMax, lockScale, xLog)
        _yAxis = New AxisInfo(ymin, yMax, lockScale, yLog)
        _isDirty = False
    End Sub

    ''' <summary>
    ''' Reads X from the first child node and Y from the second, the order SaveXML writes them; the
    ''' Version attribute does not change how the children are read.
    ''' </summary>
    Public Sub New(ByVal chartAxisNode As XmlElement)
        Dim node As XmlElement = chartAxisNode

        Dim version As String = node.GetAttribute("Version")
        _xAxis = New AxisInfo(node.ChildNodes(0))
        _yAxis = New AxisInfo(node.ChildNodes(1))
        _isDirty = False
    End Sub

    Public Property IsDirty() As Boolean
        Get
            Return _isDirty
        End Get
        Set(ByVal value As Boolean)
            _isDirty = value
        End Set
    End Property

    Public Property XAxisInfo() As AxisInfo
        Get
            Return _xAxis
        End Get
        Set(ByVal value As AxisInfo)
            _xAxis = value
            _isDirty = True
        End Set
    End Property

    Public Property YAxisInfo() As AxisInfo
        Get
            Return _yAxis
        End Get
        Set(ByVal value As AxisInfo)
            _yAxis = value
            _isDirty = True
        End Set
    End Property

    Public Function SaveXML() As XmlElement
        Dim doc As XmlDocument = New XmlDocument
        Dim node As XmlElement = doc.CreateElement(XML_CHART_AXIS_INFO)
        node.SetAttribute("Version", _FILE_VERSION)

        ' ImportNode is required because each child element is owned by its own XmlDocument; the
        ' X-then-Y order must match the XML constructor.
        node.AppendChild(doc.ImportNode(_xAxis.SaveXML, True))
        node.AppendChild(doc.ImportNode(_yAxis.SaveXML, True))

        _isDirty = False
        Return node
    End Function

End Class
