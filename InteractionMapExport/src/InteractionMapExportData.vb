' Holds an interaction map export (a description, a two-dimensional imap grid sized by the ka and
' kd arrays, two curve lists, fit properties and per-source property tables) and converts it to
' and from an XML document. The document's root element carries version, license key and checksum
' attributes. Saving runs CreateXML and then AddCheckSum, which sums the characters of the
' document's OuterXml and appends the result as a root attribute. Loading runs ParseXML and then
' VerifyCheckSum, which strips that attribute, recomputes the sum and compares. The version string
' picks the checksum rule, so it must be "1" or "2" by then, and a factory mode allows opening or
' re-stamping documents without verification.
Imports System.Text
Imports System.Math
Imports System.Xml
Imports rmathif

Public Class InteractionMapExportData
    ''' <summary>
    ''' Running checksums wrap by subtracting this value whenever they exceed it, so a sum that
    ''' would reach this value plus 10 becomes 10, and additions of single character codes can never
    ''' overflow Integer.
    ''' </summary>
    Private Const _CHECKSUM_MAX As Integer = 147483647
    ''' <summary>
    ''' Version written when no version was supplied; it also selects CalculateCheckSum2.
    ''' </summary>
    Private Const _VERSION As String = "2"

    ' Strings used in XML data file.
    Private Const _XML_DOUBLE_SEPARATOR As String = ";"
    ''' <summary>
    ''' Element and attribute names below define the file format; the checksum covers the serialized
    ''' text, so renaming any of them changes every checksum.
    ''' </summary>
    Private Const _XML_IMAP_ROOT As String = "interactionMapData"
    Private Const _XML_LICENSE_KEY As String = "licenseKey"
    Private Const _XML_CHECKSUM As String = "checkSum"
    Private Const _XML_VERSION As String = "version"

    Private Const _XML_DESCRIPTION As String = "description"
    Private Const _XML_IMAP As String = "imap"
    Private Const _XML_LENGTH As String = "length"
    Private Const _XML_WIDTH As String = "width"
    Private Const _XML_KA As String = "ka"
    Private Const _XML_KD As String = "kd"
    Private Const _XML_CURVES As String = "curves"
    Private Const _XML_CURVE As String = "curve"
    Private Const _XML_FIT_CURVES As String = "fitCurves"

    Private Const _XML_NAME As String = "name"
    Private Const _XML_X As String = "x"
    Private Const _XML_Y As String = "y"
    Private Const _XML_C As String = "c"
    Private Const _XML_FIT_PROPERTIES As String = "fitProperties"
    Private Const _XML_PROPERTY As String = "property"
    Private Const _XML_KEY As String = "key"
    Private Const _XML_VALUE As String = "value"
    Private Const _XML_SOURCES As String = "sources"
    Private Const _XML_SOURCE As String = "source"

    ' InteractionMapExportData-class properies.
    Private _fileVersion As String
    ''' <summary>
    ''' Written to and read from the root element's licenseKey attribute; the XML constructor and
    ''' the factory-key constructor start it as an empty string.
    ''' </summary>
    Private _licenseKey As String

    Private _description As String
    ''' <summary>
    ''' Each CurveXYC is written as a curve element with a name attribute from its id and x, y and c
    ''' child elements.
    ''' </summary>
    Private _curves() As CurveXYC
    Private _fitCurves() As CurveXYC
    ''' <summary>
    ''' Rows follow ka and columns follow kd when parsed; on write the grid is flattened row by row
    ''' into one separated string.
    ''' </summary>
    Private _imap(,) As Double
    Private _ka() As Double
    Private _kd() As Double
    ''' <summary>
    ''' Keys must be unique: both AddFitProperty and ParseXML use Dictionary.Add, which throws
    ''' ArgumentException on a duplicate key.
    ''' </summary>
    Private _fitProperties As Dictionary(Of String, String)
    ''' <summary>
    ''' Maps a source name to its own key/value table; each outer key becomes one source element on
    ''' write.
    ''' </summary>
    Private _sourceProperties As Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Set only by the integer-key constructor; gates OpenXML and the CheckSum property.
    ''' </summary>
    Private _factoryMode As Boolean = False
    ''' <summary>
    ''' Result of the last CalculateCheckSum call, shared by AddCheckSum, VerifyCheckSum and the
    ''' CheckSum property, which read it right after computing.
    ''' </summary>
    Private _checkSum As Integer

    ''' <summary>
    ''' Raised once per counted character during a checksum pass with an approximate percentage;
    ''' CheckSumDone follows after the attribute is written or restored.
    ''' </summary>
    Public Event CheckSumProgress(ByVal sender As Object, ByVal ProgressPercentage As Integer)
    Public Event CheckSumDone(ByVal sender As Object, ByVal e As EventArgs)


    'Create new data, given file version.
    Public Sub New(ByVal licenseCode As String, ByVal version As String)

        ' New imap-XML file.
        _licenseKey = licenseCode
        ' The version is stored as given; GetXML later throws from CalculateCheckSum unless it is
        ' "1" or "2".
        _fileVersion = version
        _description = ""

        _fitProperties = New Dictionary(Of String, String)
        _sourceProperties = New Dictionary(Of String, Dictionary(Of String, String))
    End Sub

    'Create new data, current file version.
    Public Sub New(ByVal licenseCode As String)

        ' New imap-XML file.
        _licenseKey = licenseCode
        ' _fileVersion stays Nothing here, so FileVersion reports "2" and CreateXML writes and
        ' adopts that version.
        _description = ""

        _fitProperties = New Dictionary(Of String, String)
        _sourceProperties = New Dictionary(Of String, Dictionary(Of String, String))
    End Sub

    ' Create from existing XMLDocument.
    Public Sub New(ByVal xml As XmlDocument)
        _licenseKey = ""
        _description = ""
        _fitProperties = New Dictionary(Of String, String)
        _sourceProperties = New Dictionary(Of String, Dictionary(Of String, String))
        ' Parsing runs before verification, so a malformed document fails inside ParseXML first,
        ' and the checksum is only compared once all fields were read. VerifyCheckSum turns every
        ' failure, including a missing checksum, into False, so this always surfaces as
        ' ChecksumError.
        ParseXML(xml)
        ' Check that XML-file haven't been tampered with.
        If Not VerifyCheckSum(xml) Then Throw New InteractionMapExportException(InteractionMapExportException.IMapExceptionType.ChecksumError)
    End Sub

    'Private use only.
    Public Sub New(ByVal key As Integer)
        _licenseKey = ""
        _description = ""
        _fitProperties = New Dictionary(Of String, String)
        _sourceProperties = New Dictionary(Of String, Dictionary(Of String, String))
        ' Factory mode is enabled only when the key equals this constant; any other value gives an
        ' ordinary empty instance whose OpenXML and CheckSum throw InvalidOperationException.
        If key = 17732521 Then _factoryMode = True
    End Sub

    Public ReadOnly Property FileVersion() As String
        Get
            ' An unset or empty version reads as "2", matching what CreateXML writes for it.
            If _fileVersion Is Nothing OrElse _fileVersion = "" Then Return _VERSION
            Return _fileVersion
        End Get
    End Property

    ''' <summary>
    ''' Factory-only default property that re-stamps the given document in place: it adopts the
    ''' document's version for the checksum rule, removes any existing checkSum attribute, sums the
    ''' remaining OuterXml, appends the new value and returns it.
    ''' </summary>
    Default Public ReadOnly Property CheckSum(ByVal doc As XmlDocument) As Integer
        Get
            If Not _factoryMode Then Throw New InvalidOperationException()
            ' XPath from the document node, so this finds the root element only when it is named
            ' interactionMapData.
            Dim imapNode As XmlElement = DirectCast(doc.SelectSingleNode(_XML_IMAP_ROOT), XmlElement)
            If imapNode Is Nothing Then Throw New InteractionMapExportException(InteractionMapExportException.IMapExceptionType.InvalidFileFormat)
            ' A missing version attribute makes ItemOf return Nothing and .Value raise
            ' NullReferenceException.
            _fileVersion = imapNode.Attributes.ItemOf(_XML_VERSION).Value
            ' The attribute must be gone before summing, because AddCheckSum computes the stored
            ' value over a document that has no checkSum attribute yet.
            imapNode.Attributes.RemoveNamedItem(_XML_CHECKSUM)
            CalculateCheckSum(doc.OuterXml)
            ' Appending places checkSum after the other root attributes, the same position
            ' AddCheckSum gives it.
            imapNode.Attributes.Append(doc.CreateAttribute(_XML_CHECKSUM)).Value = _checkSum.ToString(Globalization.NumberFormatInfo.InvariantInfo)
            RaiseEvent CheckSumDone(Me, New EventArgs)
            Return _checkSum
        End Get

    End Property

    Public ReadOnly Property LicenseCode() As String
        Get
            Return _licenseKey
        End Get
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Public Property ImapData() As Double(,)
        Get
            Return _imap
        End Get
        Set(ByVal value As Double(,))
            _imap = value
        End Set
    End Property

    Public Property ka() As Double()
        Get
            Return _ka
        End Get
        Set(ByVal value As Double())
            _ka = value
        End Set
    End Property

    Public Property kd() As Double()
        Get
            Return _kd
        End Get
        Set(ByVal value As Double())
            _kd = value
        End Set
    End Property

    Public Property Curves() As CurveXYC()
        Get
            Return _curves
        End Get
        Set(ByVal value As CurveXYC())
            _curves = value
        End Set
    End Property

    Public Property FitCurves() As CurveXYC()
        Get
            Return _fitCurves
        End Get
        Set(ByVal value As CurveXYC())
            _fitCurves = value
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string for an unknown name, so callers cannot tell a missing property from
    ''' one stored as empty.
    ''' </summary>
    Public ReadOnly Property FitProperty(ByVal name As String) As String
        Get
            If _fitProperties.ContainsKey(name) Then
                Return _fitProperties(name)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Both a missing source and a missing property name within that source give an empty string.
    ''' </summary>
    Public ReadOnly Property SourceProperty(ByVal source As String, ByVal name As String) As String
        Get
            If _sourceProperties.ContainsKey(source) Then
                Dim table As Dictionary(Of String, String) = _sourceProperties.Item(source)
                If table.ContainsKey(name) Then
                    Return table(name)
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    ' Open file, Factory mode only.
    Public Sub OpenXML(ByVal xml As XmlDocument)
        ' Parses without calling VerifyCheckSum, so edited or unstamped files load in factory
        ' mode.
        If Not _factoryMode Then Throw New InvalidOperationException()
        ParseXML(xml)
    End Sub

    Public Sub AddFitProperty(ByVal name As String, ByVal value As String)
        _fitProperties.Add(name, value)
    End Sub

    Public Sub AddSourceProperty(ByVal source As String, ByVal name As String, ByVal value As String)
        Dim table As Dictionary(Of String, String)

        If _sourceProperties.ContainsKey(source) Then
            table = _sourceProperties.Item(source)
        Else
            table = New Dictionary(Of String, String)
            _sourceProperties.Add(source, table)
        End If
        ' Creates the source's table on first use; adding the same name twice to one source throws
        ' ArgumentException.
        table.Add(name, value)
    End Sub

    ' Get XML-doc. Current version.
    Public Function GetXML() As XmlDocument
        ' CreateXML takes the document ByRef and replaces it, so this local ends up holding the
        ' newly built document. The checksum must be added last, because any later change to the
        ' document would alter its OuterXml.
        Dim xml As New XmlDocument
        CreateXML(xml)
        AddCheckSum(xml)
        Return xml
    End Function

    Public Sub SaveXMLData(ByVal path As String)
        ' Only the file name is cleaned; the directory and extension are kept. For example,
        ' "C:\out\my map (v.2).xml" is saved as "C:\out\my_map__v_2_.xml".
        Dim badChars As Char() = New Char() {" "c, "("c, ")"c, "<"c, ">"c, "@"c, ","c, ";"c, ":"c, """"c, "/"c, "["c, "]"c, "?"c, "."c, "="c}
        Dim cleanString As String = System.IO.Path.GetFileNameWithoutExtension(path)
        Dim c As Char
        For Each c In System.IO.Path.GetInvalidFileNameChars
            cleanString = cleanString.Replace(c.ToString, "_")
        Next
        For Each c In System.IO.Path.GetInvalidPathChars
            cleanString = cleanString.Replace(c.ToString, "_")
        Next
        For Each c In badChars
            cleanString = cleanString.Replace(c.ToString, "_")
        Next
        Dim xmlDoc As XmlDocument = GetXML()
        xmlDoc.Save(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(path), cleanString & System.IO.Path.GetExtension(path)))
    End Sub

    ' Parse XMLDocument and create data.
    Private Sub ParseXML(ByVal xmlDoc As XmlDocument)
        Dim curve As XmlNode
        Dim i As Integer
        Dim j As Integer
        ' Missing child elements are not checked: SelectSingleNode returns Nothing, and reading
        ' InnerText then raises NullReferenceException for description, ka, kd or imap.
        Dim iMap As XmlNode = xmlDoc.SelectSingleNode(_XML_IMAP_ROOT)

        If iMap Is Nothing Then Throw New InteractionMapExportException(InteractionMapExportException.IMapExceptionType.InvalidFileFormat)

        _fileVersion = iMap.Attributes.ItemOf(_XML_VERSION).Value
        ' Both root attributes are required; a missing one raises NullReferenceException through
        ' ItemOf returning Nothing.
        _licenseKey = iMap.Attributes.ItemOf(_XML_LICENSE_KEY).Value

        ' --- Read data from file. -------------------------------------
        ' Description.
        curve = iMap.SelectSingleNode(_XML_DESCRIPTION)
        _description = curve.InnerText

        curve = iMap.SelectSingleNode(_XML_KA)
        ' An empty element gives Nothing rather than an empty array, and any token that is not a
        ' number makes Double.Parse throw FormatException.
        _ka = CreateArrayFromString(curve.InnerText)

        curve = iMap.SelectSingleNode(_XML_KD)
        _kd = CreateArrayFromString(curve.InnerText)

        ' The grid is rebuilt only when both axes are present; otherwise _imap keeps its earlier
        ' value, which is Nothing in a new instance.
        If _ka IsNot Nothing AndAlso _kd IsNot Nothing Then
            curve = iMap.SelectSingleNode(_XML_IMAP)
            ' The grid size comes from the axis lengths, not from the number of values in the imap
            ' text: fewer values throw IndexOutOfRangeException and extra values are ignored.
            ReDim _imap(_ka.Length - 1, _kd.Length - 1)
            Dim ctr As Integer = 0
            For i = 0 To ka.Length - 1
                For j = 0 To kd.Length - 1
                    ' Values are taken in row-major order: with 2 ka and 3 kd values, ctr equals i
                    ' * 3 + j, so _imap(1, 0) takes the fourth value (index 3).
                    _imap(i, j) = CreateArrayFromString(curve.InnerText)(ctr)
                    ctr += 1
                Next
            Next
        End If

        ' Curves.
        Dim curveNodeList As XmlNodeList = iMap.SelectNodes(_XML_CURVES & "/" & _XML_CURVE)
        ' With no curve elements this gives an empty array (upper bound -1), not Nothing.
        ReDim _curves(curveNodeList.Count - 1)
        i = 0
        For Each curve In curveNodeList
            _curves(i) = LoadCurveXYC(curve)
            i += 1
        Next

        ' FitCurves.
        curveNodeList = iMap.SelectNodes(_XML_FIT_CURVES & "/" & _XML_CURVE)
        ReDim _fitCurves(curveNodeList.Count - 1)
        i = 0
        For Each curve In curveNodeList
            _fitCurves(i) = LoadCurveXYC(curve)
            i += 1
        Next

        ' FitProperties.
        curveNodeList = iMap.SelectNodes(_XML_FIT_PROPERTIES & "/" & _XML_PROPERTY)
        ' The dictionaries are replaced rather than merged, so entries added before ParseXML (for
        ' example before OpenXML) are discarded.
        _fitProperties = New Dictionary(Of String, String)
        For Each curve In curveNodeList
            _fitProperties.Add(curve.Attributes.ItemOf(_XML_KEY).Value, curve.Attributes.ItemOf(_XML_VALUE).Value)
        Next

        ' Sources.
        curveNodeList = iMap.SelectNodes(_XML_SOURCES & "/" & _XML_SOURCE)
        _sourceProperties = New Dictionary(Of String, Dictionary(Of String, String))
        For Each curve In curveNodeList
            Dim nodes As XmlNodeList
            Dim node As XmlNode
            Dim table As Dictionary(Of String, String)

            table = New Dictionary(Of String, String)
            ' Each source element must have a name attribute, and names must be unique, or
            ' Dictionary.Add throws.
            _sourceProperties.Add(curve.Attributes.ItemOf(_XML_NAME).Value, table)
            nodes = curve.SelectNodes(_XML_PROPERTY)
            For Each node In nodes
                table.Add(node.Attributes.ItemOf(_XML_KEY).Value, node.Attributes.ItemOf(_XML_VALUE).Value)
            Next
        Next
    End Sub

    ' Create XMLDocument from data.
    Private Sub CreateXML(ByRef xmlDoc As XmlDocument)
        Dim preStr As New StringBuilder
        Dim curE As XmlElement
        Dim cr As CurveXYC
        Dim i, j As Integer
        Dim iMap As XmlElement

        ' The passed-in document is discarded and replaced; being ByRef, the caller's variable
        ' receives the new one.
        xmlDoc = New XmlDocument
        iMap = xmlDoc.CreateElement(_XML_IMAP_ROOT)
        xmlDoc.AppendChild(iMap)
        ' Adopting the default version here makes the following CalculateCheckSum use the rule for
        ' version "2".
        If _fileVersion Is Nothing OrElse _fileVersion = "" Then
            iMap.SetAttribute(_XML_VERSION, _VERSION)
            _fileVersion = _VERSION
        Else
            iMap.SetAttribute(_XML_VERSION, _fileVersion)
        End If
        iMap.SetAttribute(_XML_LICENSE_KEY, _licenseKey)

        ' --- Add data to file ------------------------------------------
        ' Description.
        curE = xmlDoc.CreateElement(_XML_DESCRIPTION)
        iMap.AppendChild(curE)
        curE.InnerText = _description

        curE = xmlDoc.CreateElement(_XML_IMAP)
        iMap.AppendChild(curE)
        ' Each value is written with a leading separator, and Substring(1) then drops the first
        ' one: a 1x2 grid of 0.5 and 2 becomes "0.5;2".
        If Not _imap Is Nothing AndAlso _imap.Length > 0 Then
            For i = 0 To _imap.GetLength(0) - 1
                For j = 0 To _imap.GetLength(1) - 1
                    preStr.Append(_XML_DOUBLE_SEPARATOR)
                    preStr.Append(_imap(i, j).ToString(Globalization.NumberFormatInfo.InvariantInfo))
                Next
            Next
            curE.InnerText = preStr.ToString.Substring(1)
        End If

        curE = xmlDoc.CreateElement(_XML_KA)
        iMap.AppendChild(curE)
        ' CreateArrayString needs at least one value because it strips a leading separator, so an
        ' empty or missing array leaves the element empty, which ParseXML reads back as Nothing.
        If Not _ka Is Nothing AndAlso _ka.Length > 0 Then _
            curE.InnerText = CreateArrayString(_ka)

        curE = xmlDoc.CreateElement(_XML_KD)
        iMap.AppendChild(curE)
        If Not _kd Is Nothing AndAlso _kd.Length > 0 Then _
            curE.InnerText = CreateArrayString(_kd)

        ' Every section element is written even when it has no content, so the root always has the
        ' same eight children in this order, and the checksum covers that exact text.
        curE = xmlDoc.CreateElement(_XML_CURVES)
        iMap.AppendChild(curE)
        If Not _curves Is Nothing Then
            For Each cr In _curves
                Dim curveNode As XmlElement = xmlDoc.CreateElement(_XML_CURVE)
                curE.AppendChild(curveNode)
                SaveCurveXYC(cr, curveNode)
            Next
        End If

        curE = xmlDoc.CreateElement(_XML_FIT_CURVES)
        iMap.AppendChild(curE)
        If Not _fitCurves Is Nothing Then
            For Each cr In _fitCurves
                Dim curveNode As XmlElement = xmlDoc.CreateElement(_XML_CURVE)
                curE.AppendChild(curveNode)
                SaveCurveXYC(cr, curveNode)
            Next
        End If

        curE = xmlDoc.CreateElement(_XML_FIT_PROPERTIES)
        iMap.AppendChild(curE)
        If Not _fitProperties Is Nothing Then
            For Each prop As String In _fitProperties.Keys
                Dim property_ As XmlElement = xmlDoc.CreateElement(_XML_PROPERTY)
                curE.AppendChild(property_)
                property_.SetAttribute(_XML_KEY, prop)
                property_.SetAttribute(_XML_VALUE, _fitProperties.Item(prop))
            Next
        End If

        curE = xmlDoc.CreateElement(_XML_SOURCES)
        iMap.AppendChild(curE)
        If Not _sourceProperties Is Nothing Then
            For Each source As String In _sourceProperties.Keys
                Dim element As XmlElement = xmlDoc.CreateElement(_XML_SOURCE)
                curE.AppendChild(element)
                element.SetAttribute(_XML_NAME, source)
                Dim table As Dictionary(Of String, String) = _sourceProperties.Item(source)
                For Each property_ As String In table.Keys
                    Dim prop As XmlElement = xmlDoc.CreateElement(_XML_PROPERTY)
                    element.AppendChild(prop)
                    prop.SetAttribute(_XML_KEY, property_)
                    prop.SetAttribute(_XML_VALUE, table.Item(property_))
                Next
            Next
        End If
    End Sub

    Private Sub AddCheckSum(ByVal xmlDoc As XmlDocument)
        Dim imap As XmlElement
        ' Summed while the root still lacks a checkSum attribute; VerifyCheckSum removes the
        ' attribute before recomputing for the same reason.
        CalculateCheckSum(xmlDoc.OuterXml)
        imap = DirectCast(xmlDoc.SelectSingleNode(_XML_IMAP_ROOT), XmlElement)
        imap.Attributes.Append(xmlDoc.CreateAttribute(_XML_CHECKSUM)).Value = _checkSum.ToString(Globalization.NumberFormatInfo.InvariantInfo)
        RaiseEvent CheckSumDone(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Returns False for any failure, including a missing root, a missing or non-numeric checkSum
    ''' attribute, or an unknown version.
    ''' </summary>
    Private Function VerifyCheckSum(ByVal xmlDoc As XmlDocument) As Boolean
        Try
            Dim imapNode As XmlElement
            Dim str As String
            Dim checkString As String
            Dim checks As Integer

            imapNode = DirectCast(xmlDoc.SelectSingleNode(_XML_IMAP_ROOT), XmlElement)
            If imapNode Is Nothing Then Throw New InteractionMapExportException(InteractionMapExportException.IMapExceptionType.InvalidFileFormat)
            str = imapNode.GetAttribute(_XML_CHECKSUM)
            ' GetAttribute returns an empty string when the attribute is absent, which is reported
            ' as ChecksumMissing and then caught below.
            If str.Length = 0 Then
                Throw New InteractionMapExportException(InteractionMapExportException.IMapExceptionType.ChecksumMissing)
            Else
                ' Parsed with the current culture; an out-of-range or malformed value throws and
                ' is caught below.
                checks = Integer.Parse(str)
            End If
            ' Removing before reading OuterXml reproduces the state in which AddCheckSum computed
            ' the stored value.
            imapNode.Attributes.RemoveNamedItem(_XML_CHECKSUM)
            checkString = xmlDoc.OuterXml
            CalculateCheckSum(checkString)
            ' The original value is appended back, so the caller's document keeps its checkSum
            ' attribute after verification.
            imapNode.Attributes.Append(xmlDoc.CreateAttribute(_XML_CHECKSUM)).Value = checks.ToString(Globalization.NumberFormatInfo.InvariantInfo)
            RaiseEvent CheckSumDone(Me, New EventArgs)
            Return (_checkSum = checks)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub CalculateCheckSum(ByVal str As String)
        ' The version read from or written to the root selects the rule, so a file is always
        ' checked with the rule it was stamped with.
        Select Case _fileVersion
            Case "1"
                CalculateCheckSum1(str)
            Case "2"
                CalculateCheckSum2(str)
            Case Else
                ' Reached for a version other than "1" or "2"; VerifyCheckSum turns this into
                ' False, while GetXML and CheckSum let it propagate.
                Throw New Exception("Unknown file version: " & _fileVersion)
        End Select
    End Sub

    'Checksum calculation
    Private Sub CalculateCheckSum1(ByVal str As String)
        Dim checksum As Integer = 0
        Dim ch As Char
        Dim j As Integer
        For Each ch In str
            ' Version 1 adds the Asc value of every character, whitespace included, so
            ' re-indenting a file changes its sum; for example, "<a" gives 60 + 97 = 157.
            checksum += Asc(ch)
            If checksum > _CHECKSUM_MAX Then checksum -= _CHECKSUM_MAX
            j += 1
            ' The percentage uses the full string length, so it ends near 100 on the last
            ' character.
            RaiseEvent CheckSumProgress(Me, CInt((100 * j) / (str.Length - 1)))
        Next
        _checkSum = checksum
    End Sub

    'Checksum calculation
    Private Sub CalculateCheckSum2(ByVal str As String)
        Dim checksum As Integer = 0
        Dim ch As Char
        Dim i As Integer
        Dim j As Integer = 0
        For Each ch In str
            i = Asc(ch)
            ' Version 2 skips codes 32 and below and 255 and above, so spaces, tabs and line
            ' breaks do not affect the sum. Each counted character adds its Asc value plus its
            ' position among the counted characters: "<a" gives (60 + 0) + (97 + 1) = 158.
            ' Swapping two characters therefore changes the sum.
            If i > 32 AndAlso i < 255 Then
                checksum += (i + j)
                If checksum > _CHECKSUM_MAX Then checksum -= _CHECKSUM_MAX
                j += 1
                RaiseEvent CheckSumProgress(Me, CInt((100 * j) / (str.Length - 1)))
            End If
        Next
        ' Stored in the field rather than returned; the callers read _checkSum straight after this
        ' call.
        _checkSum = checksum
    End Sub

    ' Help method to create the XmlDocument.
    Private Sub SaveCurveXYC(ByVal curve As CurveXYC, ByRef node As XmlElement)
        ' Writes the curve's id as the name attribute and each of x, y and c as a separated
        ' invariant-culture string, which LoadCurveXYC splits back.
        node.SetAttribute(_XML_NAME, curve.id)
        Dim attrib As XmlElement = node.OwnerDocument.CreateElement(_XML_X)
        node.AppendChild(attrib)
        attrib.InnerText = CreateArrayString(curve.x)
        attrib = node.OwnerDocument.CreateElement(_XML_Y)
        node.AppendChild(attrib)
        attrib.InnerText = CreateArrayString(curve.y)
        attrib = node.OwnerDocument.CreateElement(_XML_C)
        node.AppendChild(attrib)
        attrib.InnerText = CreateArrayString(curve.c)
    End Sub

    ' Help method to parse the XmlDocument.
    Private Function LoadCurveXYC(ByVal node As XmlNode) As CurveXYC
        Dim curve As CurveXYC
        curve = New CurveXYC
        ' A curve element without a name attribute, or without x, y or c children, raises
        ' NullReferenceException.
        curve.id = node.Attributes.ItemOf(_XML_NAME).Value
        Dim xNode As XmlNode = node.SelectSingleNode(_XML_X)
        Dim str As String = xNode.InnerText
        ' Line breaks, tabs and spaces are removed before splitting, so hand-formatted values such
        ' as "1; 2\n;3" still give three entries.
        CleanDataString(str)
        Dim tempStrArray() As String
        Dim tempDouble As Double
        Dim x() As Double
        tempStrArray = str.Split(_XML_DOUBLE_SEPARATOR.ToCharArray)
        ReDim x(tempStrArray.Length - 1)
        Dim i As Integer
        For i = 0 To tempStrArray.Length - 1
            ' Entries that fail to parse are left as 0 instead of raising an error; an empty
            ' element gives a one-element array holding 0.
            If Double.TryParse(tempStrArray(i), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, tempDouble) Then x(i) = tempDouble
        Next
        xNode = node.SelectSingleNode(_XML_Y)
        str = xNode.InnerText
        CleanDataString(str)
        Dim Y() As Double
        tempStrArray = str.Split(_XML_DOUBLE_SEPARATOR.ToCharArray)
        ReDim Y(tempStrArray.Length - 1)
        For i = 0 To tempStrArray.Length - 1
            If Double.TryParse(tempStrArray(i), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, tempDouble) Then Y(i) = tempDouble
        Next
        xNode = node.SelectSingleNode(_XML_C)
        str = xNode.InnerText
        CleanDataString(str)
        Dim c() As Double
        tempStrArray = str.Split(_XML_DOUBLE_SEPARATOR.ToCharArray)
        ReDim c(tempStrArray.Length - 1)
        For i = 0 To tempStrArray.Length - 1
            If Double.TryParse(tempStrArray(i), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, tempDouble) Then c(i) = tempDouble
        Next
        ' The three arrays may have different lengths here; nothing in this method checks that
        ' they match.
        curve.Add(x, Y, c)
        Return curve
    End Function

    ''' <summary>
    ''' Joins values with ";" using the invariant culture, so the decimal point is always "."
    ''' whatever the machine's locale.
    ''' </summary>
    Private Function CreateArrayString(ByVal data() As Double) As String
        Dim str As New StringBuilder
        Dim d As Double
        For Each d In data
            str.Append(_XML_DOUBLE_SEPARATOR)
            str.Append(d.ToString(Globalization.NumberFormatInfo.InvariantInfo))
        Next
        ' Dropping the leading separator assumes at least one value was appended.
        Return str.ToString.Substring(1)
    End Function

    Private Function CreateArrayFromString(ByVal data As String) As Double()
        Dim parts() As String
        Dim values() As Double = Nothing
        Dim i As Integer
        ' An empty string returns Nothing; a string of only whitespace passes this check and then
        ' fails in Double.Parse.
        If data.Length = 0 Then Return values

        CleanDataString(data)
        parts = data.Split(_XML_DOUBLE_SEPARATOR.ToCharArray)
        ReDim values(parts.Length - 1)
        For i = 0 To parts.Length - 1
            ' NumberStyles.Any with the invariant culture accepts signs, exponents, thousands
            ' separators and currency symbols, but any token that is not a number throws.
            values(i) = Double.Parse(parts(i), Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)
        Next
        Return values
    End Function

    ''' <summary>
    ''' Strips formatting characters in place through ByRef, so the caller's string is changed.
    ''' </summary>
    Private Sub CleanDataString(ByRef data As String)
        data = data.Replace(ChrW(13) & ChrW(10), "") ' carriage return + line feed
        data = data.Replace(ChrW(13), "") ' Return character
        data = data.Replace(ChrW(10), "") ' Line feed
        data = data.Replace(ChrW(9), "") ' Tabulator
        data = data.Replace(" ", "")
    End Sub
End Class

''' <summary>
''' Carries an IMapExceptionType so callers can tell format failures from checksum failures without
''' reading the message.
''' </summary>
Public Class InteractionMapExportException
    Inherits Exception

    Public Enum IMapExceptionType
        ChecksumMissing = 0
        ChecksumError = 1
        InvalidFileFormat = 2
    End Enum

    Private _type As IMapExceptionType

    Public Sub New(ByVal exceptionType As InteractionMapExportException.IMapExceptionType)
        ' The message is the enum name alone, for example "ChecksumError".
        MyBase.New(exceptionType.ToString)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As InteractionMapExportException.IMapExceptionType, ByVal message As String)
        ' The message joins the type name and the text, for example ChecksumError with "bad file"
        ' gives "ChecksumError : bad file".
        MyBase.New(exceptionType.ToString & " : " & message)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As InteractionMapExportException.IMapExceptionType, ByVal innerException As Exception)
        MyBase.New(exceptionType.ToString, innerException)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As InteractionMapExportException.IMapExceptionType, ByVal message As String, ByVal innerException As System.Exception)
        MyBase.New(exceptionType.ToString & " : " & message, innerException)
        _type = exceptionType
    End Sub

    ''' <summary>
    ''' Set once by the constructor that ran; there is no setter.
    ''' </summary>
    Public ReadOnly Property Type() As IMapExceptionType
        Get
            Return _type
        End Get
    End Property
End Class
