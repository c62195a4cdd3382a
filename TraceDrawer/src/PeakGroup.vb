Imports System.Xml, System.Text, System.Globalization

''' <summary>
''' Marked serializable so instances can go through .NET binary serialization; every field is a
''' number, a Color or a list of points, so the whole group is captured.
''' </summary>
<Serializable()> _
Public Class PeakGroup

#Region " -- XML node specifications --"

    ''' <summary>
    ''' Friend rather than Private so other code in the same assembly can use the element name that
    ''' SaveXML writes and the XmlElement constructor reads.
    ''' </summary>
    Friend Const _XML_PEAK_NODE As String = "PeakGroup"

    Private Const _XML_ID As String = "id"

    Private Const _XML_POINTS As String = "Points"

    Private Const _XML_POS_KA As String = "PosKa"
    Private Const _XML_POS_KD As String = "PosKd"

    Private Const _XML_KD As String = "KD"
    Private Const _XML_WEIGHT As String = "Weight"

    Private Const _XML_MIN_KA As String = "MinKa"
    Private Const _XML_MIN_KD As String = "MinKd"
    Private Const _XML_MAX_KA As String = "MaxKa"
    Private Const _XML_MAX_KD As String = "MaxKd"

    Private Const _XML_COLOR As String = "Color"

#End Region

    Private _id As Integer

    ''' <summary>
    ''' Grid cells of the peak, X being the ka index and Y the kd index as Contains(kaIndex,
    ''' kdIndex) builds them; Add keeps duplicates out.
    ''' </summary>
    Private _points As List(Of Point)

    Private _posKa As Double
    Private _posKd As Double
    Private _weight As Double

    Private _minKa As Double
    Private _maxKa As Double
    Private _minKd As Double
    Private _maxKd As Double

    Private _color As Color

    Public Sub New(ByVal id As Integer)
        _id = id
        _points = New List(Of Point)
    End Sub

    ''' <summary>
    ''' Keeps the caller's list itself rather than a copy, so later calls to Add change that list
    ''' too; duplicates already in it stay.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal group As List(Of Point))
        Me.New(id)
        _points = group
    End Sub

    ''' <summary>
    ''' Reads every attribute with the invariant culture, matching SaveXML; a missing attribute or a
    ''' malformed number throws instead of leaving a default.
    ''' </summary>
    Public Sub New(ByVal peakNode As System.Xml.XmlElement)
        _id = Integer.Parse(peakNode.Attributes(_XML_ID).Value, NumberStyles.Any, NumberFormatInfo.InvariantInfo)
        _posKa = Double.Parse(peakNode.Attributes(_XML_POS_KA).Value, NumberStyles.Any, NumberFormatInfo.InvariantInfo)
        _posKd = Double.Parse(peakNode.Attributes(_XML_POS_KD).Value, NumberStyles.Any, NumberFormatInfo.InvariantInfo)
        _weight = Double.Parse(peakNode.Attributes(_XML_WEIGHT).Value, NumberStyles.Any, NumberFormatInfo.InvariantInfo)
        _minKa = Double.Parse(peakNode.Attributes(_XML_MIN_KA).Value, NumberStyles.Any, NumberFormatInfo.InvariantInfo)
        _maxKa = Double.Parse(peakNode.Attributes(_XML_MAX_KA).Value, NumberStyles.Any, NumberFormatInfo.InvariantInfo)
        _minKd = Double.Parse(peakNode.Attributes(_XML_MIN_KD).Value, NumberStyles.Any, NumberFormatInfo.InvariantInfo)
        _maxKd = Double.Parse(peakNode.Attributes(_XML_MAX_KD).Value, NumberStyles.Any, NumberFormatInfo.InvariantInfo)

        Dim colorName As String = peakNode.Attributes(_XML_COLOR).Value
        Dim argb As Integer
        _color = Color.FromName(colorName)
        If Not _color.IsKnownColor AndAlso Integer.TryParse(colorName, NumberStyles.HexNumber, NumberFormatInfo.InvariantInfo, argb) Then _color = Color.FromArgb(argb)

        _points = New List(Of Point)
        ' Inner text holds the cells as "x,y" pairs separated by semicolons, e.g. "3,4;3,5" gives
        ' (3,4) and (3,5); pairs are added without the duplicate check that Add applies.
        Dim list() As String = peakNode.InnerText.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        For Each xy As String In list
            _points.Add(New Point(Integer.Parse(xy.Split(","c)(0)), Integer.Parse(xy.Split(","c)(1))))
        Next
    End Sub

    Public Property Id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Public Property Color() As Color
        Get
            Return _color
        End Get
        Set(ByVal value As Color)
            _color = value
        End Set
    End Property

    Public Property PosKa() As Double
        Get
            Return _posKa
        End Get
        Set(ByVal value As Double)
            _posKa = value
        End Set
    End Property

    Public Property PosKd() As Double
        Get
            Return _posKd
        End Get
        Set(ByVal value As Double)
            _posKd = value
        End Set
    End Property

    ''' <summary>
    ''' Derived on each read and never stored: e.g. PosKd 5 and PosKa 2 give 3.
    ''' </summary>
    Public ReadOnly Property KD() As Double
        Get
            Return _posKd - PosKa
        End Get
    End Property

    Public Property Weight() As Double
        Get
            Return _weight
        End Get
        Set(ByVal value As Double)
            _weight = value
        End Set
    End Property

    Public Property MinKa() As Double
        Get
            Return _minKa
        End Get
        Set(ByVal value As Double)
            _minKa = value
        End Set
    End Property

    Public Property MaxKa() As Double
        Get
            Return _maxKa
        End Get
        Set(ByVal value As Double)
            _maxKa = value
        End Set
    End Property

    Public Property MinKd() As Double
        Get
            Return _minKd
        End Get
        Set(ByVal value As Double)
            _minKd = value
        End Set
    End Property

    Public Property MaxKd() As Double
        Get
            Return _maxKd
        End Get
        Set(ByVal value As Double)
            _maxKd = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list, so changes made through it skip the duplicate check in Add; Remove
    ''' swaps in a new list, so a reference taken earlier no longer follows the group.
    ''' </summary>
    Public ReadOnly Property Points() As List(Of Point)
        Get
            Return _points
        End Get
    End Property

#Region " Group data handling methods "

    Public Sub Add(ByVal p As Point)
        ' List.Contains compares X and Y, so a cell already present is ignored; the scan is
        ' linear, so building a group by repeated adds costs time quadratic in its size.
        If Not _points.Contains(p) Then
            _points.Add(p)
        End If
    End Sub

    ''' <summary>
    ''' Merges another group's cells one by one through Add, so shared cells appear once; the other
    ''' group is left unchanged.
    ''' </summary>
    Public Sub Add(ByVal group As PeakGroup)
        For Each p As Point In group.Points
            Me.Add(p)
        Next
    End Sub


    ''' <summary>
    ''' Works on a copy so that a refused removal leaves the group untouched; cells of the other
    ''' group that are not here are ignored. Returns False only when the remaining cells would fall
    ''' apart.
    ''' </summary>
    Public Function Remove(ByVal group As PeakGroup) As Boolean
        Dim removed As Boolean = False

        Dim result As New List(Of Point)(_points)

        For Each GRP As Point In group.Points
            If result.Contains(GRP) Then
                result.Remove(GRP)
            End If
        Next

        '  -- check if result is a consistent group --
        If result.Count > 0 AndAlso Not CheckIntegrity(result) Then
            ' E.g. removing (1,0) from (0,0),(1,0),(2,0) leaves (0,0) and (2,0); the fill from
            ' (0,0) reaches one of the two, so the removal is refused.
            Return False
        End If

        ' Removing every cell is accepted: an empty result skips the check, which needs a first
        ' point, and leaves the group empty.
        _points = result
        Return True

    End Function

#End Region

    Public Function Contains(ByVal kaIndex As Integer, ByVal kdIndex As Integer) As Boolean

        Return _points.Contains(New Point(kaIndex, kdIndex))

    End Function

    Public Function Contains(ByVal point As Point) As Boolean

        Return _points.Contains(point)

    End Function

    ''' <summary>
    ''' True when any cell of this group has a cell of peak at the same position or one step left,
    ''' right, up or down; the sum test drops the four diagonal offsets, whose absolute parts add to
    ''' 2. Two groups sharing a cell therefore also count as adjacent.
    ''' </summary>
    Public Function Adjacent(ByVal peak As PeakGroup) As Boolean
        For Each point As Point In Points
            For dx As Integer = -1 To 1
                For dy As Integer = -1 To 1
                    If Math.Abs(dx) + Math.Abs(dy) <> 2 AndAlso peak.Contains(point.X + dx, point.Y + dy) Then
                        Return True
                    End If
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Appends a new PeakGroup element under parentNode, with every property as an
    ''' invariant-culture attribute and the cells as text, in the form the XmlElement constructor
    ''' parses back; the colour is stored by name.
    ''' </summary>
    Public Sub SaveXML(ByRef parentNode As XmlElement)
        Dim sbpeakNode As New StringBuilder
        Dim peakNode As XmlElement = parentNode.OwnerDocument.CreateElement(_XML_PEAK_NODE)
        parentNode.AppendChild(peakNode)

        '  -- id --
        peakNode.SetAttribute(_XML_ID, _id.ToString(NumberFormatInfo.InvariantInfo))
        ' -- posKa --
        peakNode.SetAttribute(_XML_POS_KA, _posKa.ToString(NumberFormatInfo.InvariantInfo))
        ' -- posKd --
        peakNode.SetAttribute(_XML_POS_KD, _posKd.ToString(NumberFormatInfo.InvariantInfo))
        '  -- weight --
        peakNode.SetAttribute(_XML_WEIGHT, _weight.ToString(NumberFormatInfo.InvariantInfo))

        ' -- kaMin --
        peakNode.SetAttribute(_XML_MIN_KA, _minKa.ToString(NumberFormatInfo.InvariantInfo))
        ' -- kdMIn --
        peakNode.SetAttribute(_XML_MIN_KD, _minKd.ToString(NumberFormatInfo.InvariantInfo))
        '  -- kaMax --
        peakNode.SetAttribute(_XML_MAX_KA, _maxKa.ToString(NumberFormatInfo.InvariantInfo))
        ' -- kdMax --
        peakNode.SetAttribute(_XML_MAX_KD, _maxKd.ToString(NumberFormatInfo.InvariantInfo))

        '  -- color --
        peakNode.SetAttribute(_XML_COLOR, _color.Name)

        '  -- points --
        For Each point As Point In _points
            ' Each pair gets a leading separator, which the Substring below strips: (1,2),(3,4)
            ' builds ";1,2;3,4" and is stored as "1,2;3,4".
            sbpeakNode.Append(";")
            sbpeakNode.Append(point.X.ToString() & "," & point.Y.ToString())
        Next

        If sbpeakNode.Length > 0 Then peakNode.InnerText = sbpeakNode.ToString().Substring(1)
    End Sub

#Region " Integrity checking methods "

    ''' <summary>
    ''' Flood-fills from the first point and compares counts; the group is connected exactly when
    ''' every point was reached. The list must be non-empty, which Remove ensures before calling.
    ''' </summary>
    Private Function CheckIntegrity(ByVal points As List(Of Point)) As Boolean
        Dim connected As New List(Of Point)
        GetConnectedPoints(points(0), points, connected)
        Return connected.Count = points.Count
    End Function

    ''' <summary>
    ''' Depth-first fill over the four orthogonal neighbours, collecting into checkedPoints; cells
    ''' outside pointList end a branch, so diagonal contact does not connect. Recursion depth can
    ''' grow up to the group's size.
    ''' </summary>
    Private Sub GetConnectedPoints(ByVal point As Point, ByVal pointList As List(Of Point), ByRef checkedPoints As List(Of Point))
        If checkedPoints Is Nothing Then
            checkedPoints = New List(Of Point)
        End If

        ' Checking visited cells first stops the fill from bouncing between neighbours forever.
        If checkedPoints.Contains(point) Then
            Return
        End If
        If Not pointList.Contains(point) Then
            Return
        End If
        checkedPoints.Add(point)
        Me.GetConnectedPoints(New Point(point.X, point.Y + 1), pointList, checkedPoints)
        Me.GetConnectedPoints(New Point(point.X + 1, point.Y), pointList, checkedPoints)
        Me.GetConnectedPoints(New Point(point.X, point.Y - 1), pointList, checkedPoints)
        Me.GetConnectedPoints(New Point(point.X - 1, point.Y), pointList, checkedPoints)
    End Sub

#End Region

End Class
