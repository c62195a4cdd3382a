Imports System.Globalization
Imports System.Xml

''' <summary>
''' One named ka/kd pair entered by the user for the summary's on/off rate map. It is stored as an
''' OnOffRateData element with Name, ka and kd attributes, the numbers written in the invariant
''' culture.
''' </summary>
<Serializable()> Public Class OnOffRateData

    Private Const _XML_ON_OFF_RATE_DATA As String = "OnOffRateData"
    Private Const _XML_NAME As String = "Name"
    Private Const _XML_KA As String = "ka"
    Private Const _XML_KD As String = "kd"

    Private _name As String
    Private _ka As Double
    Private _kd As Double

    Public Sub New(ByVal name As String, ByVal ka As Double, ByVal kd As Double)
        _name = name
        _ka = ka
        _kd = kd
    End Sub

    ''' <summary>
    ''' Reads an element written by SaveXML; a missing or non-numeric attribute throws.
    ''' </summary>
    Public Sub New(ByVal node As XmlElement)
        _name = node.GetAttribute(_XML_NAME)
        _ka = Double.Parse(node.GetAttribute(_XML_KA), CultureInfo.InvariantCulture)
        _kd = Double.Parse(node.GetAttribute(_XML_KD), CultureInfo.InvariantCulture)
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property ka() As Double
        Get
            Return _ka
        End Get
    End Property

    Public ReadOnly Property kd() As Double
        Get
            Return _kd
        End Get
    End Property

    ''' <summary>
    ''' The element belongs to a document of its own, so the caller imports it into its document.
    ''' </summary>
    Public Function SaveXML() As XmlNode
        Dim document As New XmlDocument()
        Dim element As XmlElement = document.CreateElement(_XML_ON_OFF_RATE_DATA)
        element.SetAttribute(_XML_NAME, _name)
        element.SetAttribute(_XML_KA, _ka.ToString("R", CultureInfo.InvariantCulture))
        element.SetAttribute(_XML_KD, _kd.ToString("R", CultureInfo.InvariantCulture))
        Return element
    End Function

End Class
