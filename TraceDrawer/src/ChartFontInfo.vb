Imports System.Xml
Imports System.Runtime.Serialization.Formatters.Soap
Imports ZedGraph
Imports System.Drawing

''' <summary>
''' Groups the seven text styles of a chart: title, the two axis labels, the two axis scales, the
''' legend and text boxes. It records whether any style was replaced since the last save and can
''' capture the current styles from a ZedGraph GraphPane.
''' </summary>
<Serializable()> _
Public Class ChartFontInfo
    Implements System.ICloneable

    Private Const _FILE_VERSION As String = "1"
    Public Const XML_CHART_FONT_INFO As String = "ChartFontInfo"

    Private Const _XML_TITLE As String = "title"
    Private Const _XML_X_AXIS_LABEL As String = "xAxisLabel"
    Private Const _XML_X_AXIS As String = "xAxis"
    Private Const _XML_Y_AXIS_LABEL As String = "yAxisLabel"
    Private Const _XML_Y_AXIS As String = "yAxis"
    Private Const _XML_LEGEND As String = "legend"
    Private Const _XML_TEXTBOX As String = "textbox"

    Private _titleFont As FontInfo
    Private _xAxisLabelFont As FontInfo
    Private _xAxisFont As FontInfo
    Private _yAxisLabelFont As FontInfo
    Private _yAxisFont As FontInfo
    Private _legendFont As FontInfo
    Private _textBoxFont As FontInfo
    ''' <summary>
    ''' Set by the font setters and cleared by SaveXML; editing a returned FontInfo in place does
    ''' not set it.
    ''' </summary>
    Private _isDirty As Boolean

    Public Sub New()
        _titleFont = New FontInfo
        _xAxisLabelFont = New FontInfo
        _xAxisFont = New FontInfo
        _yAxisLabelFont = New FontInfo
        _yAxisFont = New FontInfo
        _legendFont = New FontInfo
        _textBoxFont = New FontInfo
        _isDirty = False
    End Sub

    ''' <summary>
    ''' Captures the font, colour and angle of each text element of the pane; border, fill and
    ''' alignment keep their FontInfo defaults.
    ''' </summary>
    Public Sub New(ByVal chart As GraphPane)
        _titleFont = New FontInfo
        ' GetFont receives the pane's scale factor, so the captured size is the scaled size;
        ' CopyFont keeps that numeric size, family and style but sets the unit to points.
        _titleFont.Font = CopyFont(chart.Title.FontSpec.GetFont(chart.CalcScaleFactor), GraphicsUnit.Point)
        _titleFont.Color = chart.Title.FontSpec.FontColor
        _titleFont.Angle = chart.Title.FontSpec.Angle

        _xAxisLabelFont = New FontInfo
        _xAxisLabelFont.Font = CopyFont(chart.XAxis.Title.FontSpec.GetFont(chart.CalcScaleFactor), GraphicsUnit.Point)
        _xAxisLabelFont.Color = chart.XAxis.Title.FontSpec.FontColor
        _xAxisLabelFont.Angle = chart.XAxis.Title.FontSpec.Angle

        _xAxisFont = New FontInfo
        _xAxisFont.Font = CopyFont(chart.XAxis.Scale.FontSpec.GetFont(chart.CalcScaleFactor), GraphicsUnit.Point)
        _xAxisFont.Color = chart.XAxis.Scale.FontSpec.FontColor
        _xAxisFont.Angle = chart.XAxis.Scale.FontSpec.Angle

        _yAxisLabelFont = New FontInfo
        _yAxisLabelFont.Font = CopyFont(chart.YAxis.Title.FontSpec.GetFont(chart.CalcScaleFactor), GraphicsUnit.Point)
        _yAxisLabelFont.Color = chart.YAxis.Title.FontSpec.FontColor
        _yAxisLabelFont.Angle = chart.YAxis.Title.FontSpec.Angle

        _yAxisFont = New FontInfo
        _yAxisFont.Font = CopyFont(chart.YAxis.Scale.FontSpec.GetFont(chart.CalcScaleFactor), GraphicsUnit.Point)
        _yAxisFont.Color = chart.YAxis.Scale.FontSpec.FontColor
        _yAxisFont.Angle = chart.YAxis.Scale.FontSpec.Angle

        _legendFont = New FontInfo
        _legendFont.Font = CopyFont(chart.Legend.FontSpec.GetFont(chart.CalcScaleFactor), GraphicsUnit.Point)
        _legendFont.Color = chart.Legend.FontSpec.FontColor
        _legendFont.Angle = chart.Legend.FontSpec.Angle

        ' A pane has no FontSpec for text boxes, so this style is taken from a newly created
        ' TextObj, which gives ZedGraph's default text object font rather than that of any text
        ' box on the chart.
        Dim textObj As New TextObj
        _textBoxFont = New FontInfo
        _textBoxFont.Font = CopyFont(textObj.FontSpec.GetFont(chart.CalcScaleFactor), GraphicsUnit.Point)
        _textBoxFont.Color = textObj.FontSpec.FontColor
        _textBoxFont.Angle = textObj.FontSpec.Angle

        _isDirty = False
    End Sub

    ''' <summary>
    ''' GetElementsByTagName searches all descendants in document order, so the seven FontInfo
    ''' elements must appear in the order SaveXML writes them. With fewer than seven, Item returns
    ''' Nothing and the FontInfo constructor fails.
    ''' </summary>
    Public Sub New(ByVal node As XmlElement)
        Dim version As String = node.GetAttribute("Version")

        Dim nodeF As XmlNodeList = node.GetElementsByTagName("FontInfo")
        _titleFont = New FontInfo(nodeF.Item(0))
        _xAxisLabelFont = New FontInfo(nodeF.Item(1))
        _xAxisFont = New FontInfo(nodeF.Item(2))
        _yAxisLabelFont = New FontInfo(nodeF.Item(3))
        _yAxisFont = New FontInfo(nodeF.Item(4))
        _legendFont = New FontInfo(nodeF.Item(5))
        _textBoxFont = New FontInfo(nodeF.Item(6))
        _isDirty = False

    End Sub

    ''' <summary>
    ''' Deep copy through XML; because SaveXML clears _isDirty, cloning also marks this object
    ''' clean.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return New ChartFontInfo(SaveXML)
    End Function

    Public Property IsDirty() As Boolean
        Get
            Return _isDirty
        End Get
        Set(ByVal value As Boolean)
            _isDirty = value
        End Set
    End Property

    Public Property TitleFont() As FontInfo
        Get
            Return _titleFont
        End Get
        Set(ByVal value As FontInfo)
            _titleFont = value
            _isDirty = True
        End Set
    End Property

    Public Property XAxisLabelFont() As FontInfo
        Get
            Return _xAxisLabelFont
        End Get
        Set(ByVal value As FontInfo)
            _xAxisLabelFont = value
            _isDirty = True
        End Set
    End Property

    Public Property XAxisFont() As FontInfo
        Get
            Return _xAxisFont
        End Get
        Set(ByVal value As FontInfo)
            _xAxisFont = value
            _isDirty = True
        End Set
    End Property

    Public Property YAxisLabelFont() As FontInfo
        Get
            Return _yAxisLabelFont
        End Get
        Set(ByVal value As FontInfo)
            _yAxisLabelFont = value
            _isDirty = True
        End Set
    End Property

    Public Property YAxisFont() As FontInfo
        Get
            Return _yAxisFont
        End Get
        Set(ByVal value As FontInfo)
            _yAxisFont = value
            _isDirty = True
        End Set
    End Property

    Public Property LegendFont() As FontInfo
        Get
            Return _legendFont
        End Get
        Set(ByVal value As FontInfo)
            _legendFont = value
            _isDirty = True
        End Set
    End Property

    Public Property TextBoxFont() As FontInfo
        Get
            Return _textBoxFont
        End Get
        Set(ByVal value As FontInfo)
            _textBoxFont = value
            _isDirty = True
        End Set
    End Property

    ''' <summary>
    ''' Builds a new Font from the source's family, size and style with the given unit, so the
    ''' result does not depend on the source font's unit.
    ''' </summary>
    Private Function CopyFont(ByVal font As Font, ByVal unit As GraphicsUnit) As Font
        Dim newFont As New Font(font.FontFamily, font.Size, font.Style, unit)
        Return newFont

    End Function

    ''' <summary>
    ''' The order in which children are appended defines the indexes the XML constructor reads:
    ''' title, X label, X scale, Y label, Y scale, legend, text box.
    ''' </summary>
    Public Function SaveXML() As XmlElement
        Dim doc As XmlDocument = New XmlDocument
        Dim node As XmlElement = doc.CreateElement(XML_CHART_FONT_INFO)
        node.SetAttribute("Version", _FILE_VERSION)
        node.AppendChild(doc.ImportNode(_titleFont.SaveXML, True))
        node.AppendChild(doc.ImportNode(_xAxisLabelFont.SaveXML, True))
        node.AppendChild(doc.ImportNode(_xAxisFont.SaveXML, True))
        node.AppendChild(doc.ImportNode(_yAxisLabelFont.SaveXML, True))
        node.AppendChild(doc.ImportNode(_yAxisFont.SaveXML, True))
        node.AppendChild(doc.ImportNode(_legendFont.SaveXML, True))
        node.AppendChild(doc.ImportNode(_textBoxFont.SaveXML, True))

        ' Saving is the point at which the fonts count as clean.
        _isDirty = False
        Return node
    End Function

End Class
