Imports System.ComponentModel

Public Class LTPlateControl
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Sets up an empty single-selection plate: 150x150 px, detection spots at 0.2 of the height,
    ''' editing on, ids shown and names hidden.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Height is set first. The Resize handler then copies it into Width, so the control stays
        ' square.
        Me.Height = 150
        Me.Width = 150

        ' With the default 150 px height this gives a 30 px spot diameter in LayoutPositions.
        _relativeSize = 0.2
        _positions = New List(Of LTPlatePosition)
        _editable = True
        ' Single mode is the default, so the ActivePositionId and ReferencePositionId setters keep
        ' only the first id they are given.
        _multiplePositions = False

        _activePosition = New List(Of Integer)
        _referencePosition = New List(Of Integer)

        _showPosName = False
        _showPosId = True

        ' This font is used only for the type letters drawn inside each well. Ids and names use
        ' Control.DefaultFont.
        Me.Font = New Font("Arial black", 14)
        _toolTip.SetToolTip(Me, "Plate positions")
        _toolTipText = "Plate positions"

        ' The plate image is set once as a stretched background. The wells are painted on top of
        ' it in OnPaint.
        DrawPicture()
    End Sub

#Region "Eventhandler"

    ''' <summary>
    ''' Raised on every click, including clicks that miss all wells. In that case the event args
    ''' wrap Nothing.
    ''' </summary>
    Event Clicked(ByVal sender As Object, ByVal e As LTPlatePositionEventArgs)
    ''' <summary>
    ''' Raised only after the edit popup closes and the edited position differs from the stored one.
    ''' </summary>
    Event PositionUpdated(ByVal sender As Object, ByVal e As LTPlatePositionEventArgs)

    ''' <summary>
    ''' All wells are laid out again on every paint. This also refreshes each position's CenterPoint
    ''' and _diameter, which hit-testing depends on.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics = e.Graphics
        LayoutPositions(g)
    End Sub

#End Region

#Region "Properties"

    <Description("Show edit control on position click."), Category("Behavior")> _
    Public Property Editable() As Boolean
        Get
            Return _editable
        End Get
        Set(ByVal value As Boolean)
            _editable = value
        End Set
    End Property

    <Description("Multiple active and reference positions."), Category("Behavior")> _
    Public Property MultiplePositions() As Boolean
        Get
            Return _multiplePositions
        End Get
        Set(ByVal value As Boolean)
            _multiplePositions = value
        End Set
    End Property

    <Description("Show the name of each position."), Category("Appearance")> _
    Public Property ShowPositionName() As Boolean
        Get
            Return _showPosName
        End Get
        Set(ByVal value As Boolean)
            _showPosName = value
        End Set
    End Property

    <Description("Show the id of the positions."), Category("Appearance")> _
    Public Property ShowPositionId() As Boolean
        Get
            Return _showPosId
        End Get
        Set(ByVal value As Boolean)
            _showPosId = value
        End Set
    End Property


    ''' <summary>
    ''' The getter hands out the live list, so callers can change it directly. The designer
    ''' serialises its contents.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Description("Add positions to the plate"), Category("Data")> _
    Public Property Positions() As List(Of LTPlatePosition)
        Get
            Return _positions
        End Get
        Set(ByVal value As List(Of LTPlatePosition))
            ' Ids are renumbered 1..n in list order. UpdatePosition and the drawing angle both
            ' rely on Id matching the list index plus one.
            _positions = value
            If _positions IsNot Nothing Then
                For i As Integer = 0 To _positions.Count - 1
                    _positions.Item(i).SetId(i + 1)
                Next
            End If
            Invalidate()
        End Set
    End Property


    ''' <summary>
    ''' The size of the detection circle relative to the plate diameter
    ''' </summary>
    <Description("The diameter of the detection spot relative to the plate diameter"), Category("Appearance")> _
    Public Property RelativeDetectionDiameter() As Double
        Get
            Return _relativeSize
        End Get
        Set(ByVal value As Double)
            _relativeSize = value
        End Set
    End Property

    ''' <summary>
    ''' Active positions will be marked green
    ''' </summary>
    ''' <remarks>please update please update the id first and afterwards the positions</remarks>
    <Description("Mark the position id as active."), Category("Data")> _
    Public Property ActivePositionId() As List(Of Integer)
        Get
            Return _activePosition
        End Get
        Set(ByVal value As List(Of Integer))
            ' In multiple mode the caller's list is stored as it is. In single mode only value(0)
            ' is copied into the existing list, so later changes to value don't reach the control.
            If _multiplePositions = True Then
                _activePosition = value
            Else
                ' Passing an empty list clears the active position in single mode.
                _activePosition.Clear()
                If value.Count > 0 Then _activePosition.Add(value(0))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reference positions will be marked red
    ''' </summary>
    <Description("Mark the position id as reference."), Category("Data")> _
    Public Property ReferencePositionId() As List(Of Integer)
        Get
            Return _referencePosition
        End Get
        Set(ByVal value As List(Of Integer))
            ' Works the same way as ActivePositionId: the list is shared in multiple mode, and
            ' only the first id is kept in single mode.
            If _multiplePositions = True Then
                _referencePosition = value
            Else
                _referencePosition.Clear()
                If value.Count > 0 Then _referencePosition.Add(value(0))
            End If
        End Set
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' The lists are emptied only in multiple-position mode. In single mode the highlighted ids
    ''' stay as they are.
    ''' </summary>
    Public Sub ClearHighlightedPositions()
        If _multiplePositions = True Then
            _activePosition.Clear()
            _referencePosition.Clear()
        End If
    End Sub

    ''' <summary>
    ''' The returned bitmap is the plate image scaled to imageSize, with the wells drawn in that
    ''' size's coordinates. The caller owns it.
    ''' </summary>
    Public Function GetBitmap(ByVal imageSize As Size) As Bitmap

        Dim b As New Bitmap(My.Resources.PlateCenter, imageSize)

        Dim g As Graphics = Graphics.FromImage(b)
        ' This overwrites _diameter and the stored center points with bitmap coordinates.
        ' Hit-testing uses them until the next paint.
        LayoutPositions(g, imageSize)
        g.Dispose()

        Return b

    End Function

    ''' <summary>
    ''' Returns the id only when exactly one position has this name. Zero matches or duplicate names
    ''' give -1.
    ''' </summary>
    Public Function GetPositionId(ByVal name As String) As Integer
        Dim res As List(Of Integer) = GetAllPositionIDsByName(name)
        If res.Count <> 1 Then
            Return -1
        Else
            Return res.Item(0)
        End If
    End Function

    ''' <summary>
    ''' Highlights a position by name. It returns False without changing anything unless exactly one
    ''' position matches.
    ''' </summary>
    Public Function SetActivePosition(ByVal name As String) As Boolean
        Dim id As List(Of Integer) = GetAllPositionIDsByName(name)
        If id.Count <> 1 Then
            Return False
        End If
        ' In multiple mode the id is appended. The same id can be added twice, which only affects
        ' the list contents and not the drawing.
        If _multiplePositions = True Then
            _activePosition.Add(id.Item(0))
        Else
            _activePosition.Clear()
            _activePosition.Add(id.Item(0))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same matching and return rules as SetActivePosition, applied to the reference list.
    ''' </summary>
    Public Function SetReferencePosition(ByVal name As String) As Boolean
        Dim id As List(Of Integer) = GetAllPositionIDsByName(name)
        If id.Count <> 1 Then
            Return False
        End If
        If _multiplePositions = True Then
            _referencePosition.Add(id.Item(0))
        Else
            _referencePosition.Clear()
            _referencePosition.Add(id.Item(0))
        End If
        Return True
    End Function

    ''' <summary>
    ''' New positions always get the next id, count+1, so they are placed last around the circle.
    ''' </summary>
    Public Sub AddPosition(ByVal position As LTPlatePosition)
        If position.Name.Length = 0 Then
            ' An empty name is replaced by a default. For example, adding to a plate that already
            ' has 4 positions gives "Position 5".
            position.Name = "Position " & (_positions.Count + 1).ToString
        End If
        position.SetId(_positions.Count + 1)
        _positions.Add(position)
        ' Sorting by Id keeps the list index equal to Id-1, which UpdatePosition relies on.
        _positions.Sort(New LTPlatePosition.IndexSorter)
    End Sub

    ''' <summary>
    ''' Removes the position with this id and shifts every higher id down by one. For example,
    ''' removing 3 from ids 1..5 turns 4 into 3 and 5 into 4, so the ids stay contiguous.
    ''' </summary>
    Public Sub RemovePosition(ByVal id As Integer)
        Dim remov As LTPlatePosition = Nothing
        ' Ids above the current count are ignored.
        If Positions.Count < id Then Exit Sub
        Try

            For Each pos As LTPlatePosition In _positions
                If pos.Id = id Then
                    remov = pos
                Else
                    ' Ids are renumbered during the loop. The matching item is only remembered
                    ' here, because removing it from the list mid-enumeration would throw.
                    If pos.Id > id Then pos.Id -= 1
                End If
            Next
        Finally

        End Try

        If Not remov Is Nothing Then _positions.Remove(remov)
        _positions.Sort(New LTPlatePosition.IndexSorter)
    End Sub

    ''' <summary>
    ''' Highlighted ids are not cleared here. They stay in the active and reference lists.
    ''' </summary>
    Public Sub ClearPositions()
        _positions.Clear()
    End Sub

    ''' <summary>
    ''' Update position.
    ''' </summary>
    ''' <param name="pos">id is used to see what position should be updated.</param>
    ''' <returns>true if something changed.</returns>
    Public Function UpdatePosition(ByVal pos As LTPlatePosition) As Boolean
        ' The list slot is found by Id-1. Equals compares id, name and type but not the center
        ' point, so a change to the drawn location alone counts as no change.
        If _positions.Item(pos.Id - 1).Equals(pos) = False Then
            _positions.Item(pos.Id - 1) = pos
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Collects every id whose name matches exactly (case-sensitive String.Equals). The callers use
    ''' the count to reject missing or duplicate names.
    ''' </summary>
    Private Function GetAllPositionIDsByName(ByVal name As String) As List(Of Integer)
        Dim res As New List(Of Integer)
        For Each pos As LTPlatePosition In _positions
            If pos.Name.Equals(name) Then
                res.Add(pos.Id)
            End If
        Next
        Return res
    End Function

#End Region

#Region "Private"


    ''' <summary>
    ''' Kept sorted by Id, with Ids running 1..n, by the Positions setter, AddPosition,
    ''' RemovePosition and GetPosition.
    ''' </summary>
    Private _positions As List(Of LTPlatePosition)
    ''' <summary>
    ''' The last tooltip text set. MouseMove compares against it so the tooltip is only reset when
    ''' the hovered position changes.
    ''' </summary>
    Private _toolTipText As String

    Private _relativeSize As Double
    ''' <summary>
    ''' Spot diameter in pixels, set by the most recent layout call. GetPosition uses half of it as
    ''' the hit radius.
    ''' </summary>
    Private _diameter As Integer
    ''' <summary>
    ''' Ids drawn with a green ring. The reference list gets red.
    ''' </summary>
    Private _activePosition As List(Of Integer)
    Private _referencePosition As List(Of Integer)
    Private _showPosName As Boolean
    Private _showPosId As Boolean

    Private _editable As Boolean
    Private _multiplePositions As Boolean

    ''' <summary>
    ''' The type decides the letter drawn in each well: T, B, C+, C- or nothing for NotUsed.
    ''' </summary>
    Public Enum PlatePositionType As Integer
        Target = 0
        Background = 1
        PositiveControl = 2
        NegativeControl = 3
        NotUsed = 4
    End Enum

#Region "Drawing"

    Private Sub DrawPicture()
        Me.BackgroundImageLayout = ImageLayout.Stretch
        Me.BackgroundImage = My.Resources.PlateCenter
    End Sub

    ''' <summary>
    ''' Draws every well on the control's own graphics, sized from Height only. The control is kept
    ''' square, so Height also stands for Width.
    ''' </summary>
    Private Sub LayoutPositions(ByVal g As Graphics)
        Dim angle As Integer = 0
        Dim pen As Brush = Nothing
        Dim posSep As Double
        Dim currPos As LTPlatePosition
        Dim showCount As Integer
        Dim r As Double
        Dim txt As String = ""
        Dim hightlight As Boolean
        showCount = 1

        ' Spot diameter as a fraction of the height. For example, 150 px at 0.2 gives 30 px.
        _diameter = CInt(Height * _relativeSize)
        ' Radius of the circle the well centers sit on: half the height, minus half a well, minus
        ' a 1/16 margin. At 150 px: 75 - 15 - 9.375 = 50.625.
        r = Height / 2 - _diameter / 2 - Height / 16

        ' Equal angular spacing. For example, 8 positions are 45 degrees apart.
        posSep = 360 / _positions.Count

        For Each currPos In _positions

            ' Id 1 sits at 0 degrees. With 8 positions, id 3 gets (3-1)*45 = 90 degrees.
            angle = CInt(Math.Round((currPos.Id - 1) * posSep))
            Dim x As Double
            Dim y As Double
            ' The angle is measured clockwise from the top of the circle; see GetCoordsFromCenter.
            GetCoordsFromCenter(angle, r, x, y)
            Dim xpos As Integer = CInt(x)
            Dim ypos As Integer = CInt(y)
            ' The drawn center is stored on the position so that GetPosition can hit-test mouse
            ' coordinates against it later.
            currPos.SetPoint(New Point(x, y))

            ' The highlight disc is 3 px larger on each side than the well. The well is painted
            ' over it afterwards, so only a 3 px green ring stays visible.
            If _activePosition.Contains(currPos.Id) = True Then
                g.FillEllipse(System.Drawing.Brushes.Green, CInt(xpos - _diameter / 2) - 3, CInt(ypos - _diameter / 2) - 3, _diameter + 6, _diameter + 6)
                hightlight = True
            Else
                hightlight = False
            End If

            If _referencePosition.Contains(currPos.Id) = True Then
                If hightlight = True Then
                    ' When the position is both active and reference, FillPie from 0 to 180
                    ' degrees (GDI+ sweeps clockwise from the x-axis) paints red over the lower
                    ' half. The ring ends up green on top and red below.
                    g.FillPie(System.Drawing.Brushes.Red, CInt(xpos - _diameter / 2) - 3, CInt(ypos - _diameter / 2) - 3, _diameter + 6, _diameter + 6, 0, 180)
                Else
                    g.FillEllipse(System.Drawing.Brushes.Red, CInt(xpos - _diameter / 2) - 3, CInt(ypos - _diameter / 2) - 3, _diameter + 6, _diameter + 6)
                End If
            End If

            'draws well
            g.FillEllipse(System.Drawing.Brushes.SkyBlue, CInt(xpos - _diameter / 2), CInt(ypos - _diameter / 2), _diameter, _diameter)

            ' Type values outside the enum, for example an integer cast to PlatePositionType,
            ' reach Case Else and abort the paint with an exception.
            Select Case currPos.Type
                Case PlatePositionType.Target
                    txt = "T"
                Case PlatePositionType.Background
                    txt = "B"
                Case PlatePositionType.PositiveControl
                    txt = "C+"
                Case PlatePositionType.NegativeControl
                    txt = "C-"
                Case PlatePositionType.NotUsed
                    txt = ""
                Case Else
                    Throw New Exception("Unknown position type: " & currPos.Type.ToString)
            End Select

            ' The type letter is drawn in the lightest tint of SkyBlue, centered on the well using
            ' its measured size.
            pen = New SolidBrush(ControlPaint.LightLight(Color.SkyBlue))
            Dim size As SizeF
            size = g.MeasureString(txt, Me.Font)
            g.DrawString(txt, Me.Font, pen, xpos - CInt(size.Width / 2), ypos - size.Height / 2)
            pen.Dispose()

            If _showPosId = True Then
                'draw index
                If _positions.Count >= 10 Then showCount = 2
                ' With 10 or more positions showCount is 2, so only odd ids (1, 3, 5 ...) get a
                ' label, to avoid crowding. With fewer positions every id is labelled.
                If (currPos.Id + 1) Mod showCount = 0 Then
                    size = g.MeasureString(currPos.Id.ToString, Control.DefaultFont)
                    ' The id is placed on the same angle but further inward, just inside the
                    ' well's inner edge, with a 2 px gap.
                    GetCoordsFromCenter(angle, r - _diameter / 2 - size.Height / 2 - 2, x, y)
                    g.DrawString(currPos.Id.ToString, Control.DefaultFont, System.Drawing.Brushes.Black, CInt(x - size.Width / 2), CInt(y - size.Height / 2))
                End If
            End If

        Next

        ' Names are drawn in a second pass, after all the wells, so a neighbouring well can't
        ' paint over a name.
        If _showPosName = True Then
            For Each currPos In _positions
                angle = CInt(Math.Round((currPos.Id - 1) * posSep))

                Dim x As Double
                Dim y As Double
                GetCoordsFromCenter(angle, r, x, y)
                Dim xpos As Integer = CInt(x)
                Dim ypos As Integer = CInt(y)

                'draw name
                Dim size2 As SizeF = g.MeasureString(currPos.Name, Control.DefaultFont)

                ' Wells in the lower part of the plate (between 112.5 and 247.5 degrees) get their
                ' name below the well. All others get it above.
                If angle > 112.5 AndAlso angle < 247.5 Then
                    g.DrawString(currPos.Name, Control.DefaultFont, System.Drawing.Brushes.Black, CInt(xpos - size2.Width / 2), CInt(ypos + (_diameter / 2)))
                Else
                    g.DrawString(currPos.Name, Control.DefaultFont, System.Drawing.Brushes.Black, CInt(xpos - size2.Width / 2), CInt(ypos - (_diameter / 2) - size2.Height))
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Same layout as the paint version, but it uses ctrlSize for the radius, the diameter and the
    ''' circle center, so it can draw into a bitmap of any size. Here a position that is both active
    ''' and reference gets a red ring 1 px wide inside a 2 px green ring.
    ''' </summary>
    Private Sub LayoutPositions(ByVal g As Graphics, ByVal ctrlSize As Size)
        Dim angle As Integer = 0
        Dim pen As Brush = Nothing
        Dim posSep As Double
        Dim currPos As LTPlatePosition
        Dim showCount As Integer
        Dim r As Double
        Dim txt As String = ""
        Dim hightlight As Boolean
        showCount = 1

        _diameter = CInt(ctrlSize.Height * _relativeSize)
        r = ctrlSize.Height / 2 - _diameter / 2 - ctrlSize.Height / 16

        posSep = 360 / _positions.Count

        For Each currPos In _positions

            angle = CInt(Math.Round((currPos.Id - 1) * posSep))
            Dim x As Double
            Dim y As Double
            GetCoordsFromCenter(ctrlSize, angle, r, x, y)
            Dim xpos As Integer = CInt(x)
            Dim ypos As Integer = CInt(y)
            currPos.SetPoint(New Point(x, y))

            If _activePosition.Contains(currPos.Id) = True Then
                g.FillEllipse(System.Drawing.Brushes.Green, CInt(xpos - _diameter / 2) - 3, CInt(ypos - _diameter / 2) - 3, _diameter + 6, _diameter + 6)
                hightlight = True
            Else
                hightlight = False
            End If

            If _referencePosition.Contains(currPos.Id) = True Then
                If hightlight = True Then
                    ' The red disc reaches only 1 px past the well, leaving the outer 2 px of the
                    ' green disc visible.
                    g.FillEllipse(System.Drawing.Brushes.Red, CInt(xpos - _diameter / 2) - 1, CInt(ypos - _diameter / 2) - 1, _diameter + 2, _diameter + 2)
                Else
                    g.FillEllipse(System.Drawing.Brushes.Red, CInt(xpos - _diameter / 2) - 3, CInt(ypos - _diameter / 2) - 3, _diameter + 6, _diameter + 6)
                End If
            End If

            'draws well
            g.FillEllipse(System.Drawing.Brushes.SkyBlue, CInt(xpos - _diameter / 2), CInt(ypos - _diameter / 2), _diameter, _diameter)

            Select Case currPos.Type
                Case PlatePositionType.Target
                    txt = "T"
                Case PlatePositionType.Background
                    txt = "B"
                Case PlatePositionType.PositiveControl
                    txt = "C+"
                Case PlatePositionType.NegativeControl
                    txt = "C-"
                Case PlatePositionType.NotUsed
                    txt = ""
                Case Else
                    Throw New Exception("Unknown position type: " & currPos.Type.ToString)
            End Select

            pen = New SolidBrush(ControlPaint.LightLight(Color.SkyBlue))
            Dim size As SizeF
            size = g.MeasureString(txt, Me.Font)
            g.DrawString(txt, Me.Font, pen, xpos - CInt(size.Width / 2), ypos - size.Height / 2)
            pen.Dispose()

            If _showPosId = True Then
                'draw index
                If _positions.Count >= 10 Then showCount = 2
                If (currPos.Id + 1) Mod showCount = 0 Then
                    size = g.MeasureString(currPos.Id.ToString, Control.DefaultFont)
                    GetCoordsFromCenter(ctrlSize, angle, r - _diameter / 2 - size.Height / 2 - 2, x, y)
                    g.DrawString(currPos.Id.ToString, Control.DefaultFont, System.Drawing.Brushes.Black, CInt(x - size.Width / 2), CInt(y - size.Height / 2))
                End If
            End If

        Next

        If _showPosName = True Then
            For Each currPos In _positions
                angle = CInt(Math.Round((currPos.Id - 1) * posSep))

                Dim x As Double
                Dim y As Double
                GetCoordsFromCenter(ctrlSize, angle, r, x, y)
                Dim xpos As Integer = CInt(x)
                Dim ypos As Integer = CInt(y)

                'draw name
                Dim size2 As SizeF = g.MeasureString(currPos.Name, Control.DefaultFont)

                If angle > 112.5 AndAlso angle < 247.5 Then
                    g.DrawString(currPos.Name, Control.DefaultFont, System.Drawing.Brushes.Black, CInt(xpos - size2.Width / 2), CInt(ypos + (_diameter / 2)))
                Else
                    g.DrawString(currPos.Name, Control.DefaultFont, System.Drawing.Brushes.Black, CInt(xpos - size2.Width / 2), CInt(ypos - (_diameter / 2) - size2.Height))
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Turns a clockwise-from-north angle and a radius into control pixel coordinates, centered on
    ''' the control.
    ''' </summary>
    Private Sub GetCoordsFromCenter(ByVal angle As Double, ByVal radius As Double, ByRef x As Double, ByRef y As Double)

        ' Subtracting from 90 converts a compass angle into a math angle. Angle 0 becomes 90
        ' degrees (straight up), and angle 90 becomes 0 (right).
        Dim realAngle As Double = (90 - angle) * Math.PI / 180
        Dim chartX As Double = radius * Math.Cos(realAngle)
        Dim chartY As Double = radius * Math.Sin(realAngle)

        ' Screen y grows downward, so the y offset is subtracted from the center. For example,
        ' angle 0 with r = 50 at size 150 gives x = 75, y = 25.
        x = chartX + Me.Width / 2
        y = Me.Height / 2 - chartY
    End Sub

    ''' <summary>
    ''' Same conversion as the other overload, but centered on an explicit size rather than on the
    ''' control.
    ''' </summary>
    Private Sub GetCoordsFromCenter(ByVal ctrlSize As Size, ByVal angle As Double, ByVal radius As Double, ByRef x As Double, ByRef y As Double)

        Dim realAngle As Double = (90 - angle) * Math.PI / 180
        Dim chartX As Double = radius * Math.Cos(realAngle)
        Dim chartY As Double = radius * Math.Sin(realAngle)

        x = chartX + ctrlSize.Width / 2
        y = ctrlSize.Height / 2 - chartY
    End Sub

#End Region

    ''' <summary>
    ''' Returns the position item at the given coordinates. If no position return empty position.
    ''' </summary>
    ''' <param name="x">relative cordinate</param>
    ''' <param name="y">relative coordinate</param>
    Private Function GetPosition(ByVal x As Integer, ByVal y As Integer) As LTPlatePosition
        ' Hit-tests using the center points and _diameter stored by the last layout call. Before
        ' the first layout, every center is (0,0).
        Dim dist As Double
        Dim pos As LTPlatePosition = Nothing
        'current coordiate absoluteX,absoluteY

        'running from outside so the inner positions takes priority
        _positions.Reverse()

        ' The list is reversed above, so positions are tried from the highest id down. The first
        ' one within range wins.
        For Each pos In _positions
            dist = Math.Sqrt((x - pos.CenterPoint.X) * (x - pos.CenterPoint.X) + (y - pos.CenterPoint.Y) * (y - pos.CenterPoint.Y))
            ' A point counts as a hit only strictly inside the spot radius. For example, with a 30
            ' px diameter it must be less than 15 px from the center.
            If dist < _diameter / 2 Then
                ' Sorting by Id restores the normal order before returning, on both the hit and
                ' the miss path.
                _positions.Sort(New LTPlatePosition.IndexSorter)
                Return pos
            End If
        Next

        _positions.Sort(New LTPlatePosition.IndexSorter)
        Return Nothing
    End Function

    Private Sub LTPlateControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click

        'lage en edit kontroll og popup som tar opp i klikk posisjonen.

        Dim mousePos As System.Drawing.Point = MousePosition
        ' MousePosition is in screen coordinates. It is converted so it can be compared with the
        ' stored client-space centers.
        Dim relPos As System.Drawing.Point = Me.PointToClient(mousePos)

        Dim pos As LTPlatePosition
        pos = GetPosition(relPos.X, relPos.Y)

        ' The event fires before the popup opens, whether or not a position was hit.
        RaiseEvent Clicked(Me, New LTPlatePositionEventArgs(pos))

        If pos IsNot Nothing AndAlso _editable = True Then

            If _popup IsNot Nothing Then _popup.Dispose()
            _platePosEditControl = New LTPlatePositionEditControl
            ' The editor gets a clone, so the stored position changes only through UpdatePosition
            ' when the popup closes.
            _platePosEditControl.PlatePosition = pos.Clone
            _popup = New ToolStripDropDown
            _popup.Margin = Padding.Empty
            _popup.Padding = Padding.Empty
            Dim host As New ToolStripControlHost(_platePosEditControl)
            host.Margin = Padding.Empty
            host.Padding = Padding.Empty
            _popup.Items.Add(host)
            ' The popup opens at the click point. Its Closed handler reads the edited copy back
            ' from _platePosEditControl.
            _popup.Show(Me, relPos)

        End If
    End Sub

    ''' <summary>
    ''' Keeps the tooltip in the form: id "name" (type). It is empty when the mouse is not over any
    ''' position.
    ''' </summary>
    Private Sub LTPlateControl_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim pos As LTPlatePosition
        pos = GetPosition(e.X, e.Y)

        'creates the tooltip text. Position id, Position name, Position type
        Dim txt As String
        If pos Is Nothing Then
            txt = ""
        Else
            txt = String.Format("{0} ""{1}"" ({2})", pos.Id, pos.Name, pos.Type.ToString)
        End If

        ' The tooltip is set only when the text actually changes, so moving within one well
        ' doesn't keep resetting it.
        If txt.Equals(_toolTipText) = False Then
            _toolTip.SetToolTip(Me, txt)
            _toolTipText = txt
        End If

    End Sub

    ''' <summary>
    ''' Both fields are replaced on each click that opens an editor. WithEvents moves the Closed
    ''' handler to each new popup.
    ''' </summary>
    Private WithEvents _popup As ToolStripDropDown
    Private WithEvents _platePosEditControl As LTPlatePositionEditControl

    Private Sub _popup_Closed(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripDropDownClosedEventArgs) Handles _popup.Closed

        ' The edited clone still carries its original Id, and UpdatePosition uses that Id to find
        ' the slot to replace.
        Dim pos As LTPlatePosition = _platePosEditControl.PlatePosition

        ' Nothing is repainted or raised when the id, name and type are all unchanged.
        If UpdatePosition(pos) = False Then
            Return
            'nothing have changed
        End If
        Invalidate()

        ' The args carry the edited clone, which is now the instance stored in the list.
        RaiseEvent PositionUpdated(Me, New LTPlatePositionEventArgs(pos))

    End Sub

    ''' <summary>
    ''' Keeps the control square. LayoutPositions sizes everything from Height and centers on both
    ''' dimensions.
    ''' </summary>
    Private Sub LTPlateControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        'Force the height to the same as the width.
        Me.Width = Height
    End Sub

#End Region


End Class


''' <summary>
''' One plate position: its name, type, 1-based id and the last drawn center point.
''' </summary>
<Serializable()> _
Public Class LTPlatePosition
    Private _name As String
    Private _type As LTPlateControl.PlatePositionType
    ''' <summary>
    ''' The 1-based id. It sets both the angle on the plate and the list slot Id-1.
    ''' </summary>
    Private _index As Integer
    Private _position As System.Drawing.Point

    ''' <summary>
    ''' Orders positions by ascending Id. The control sorts with it to keep list order matching Ids.
    ''' </summary>
    Public Class IndexSorter
        Implements System.Collections.Generic.IComparer(Of LTPlatePosition)
        Public Function Compare(ByVal x As LTPlatePosition, ByVal y As LTPlatePosition) As Integer Implements System.Collections.Generic.IComparer(Of LTPlatePosition).Compare
            Return x.Id - y.Id
        End Function
    End Class

    ''' <summary>
    ''' Defaults to an unnamed, unused position with id 1. The control renumbers it when it is
    ''' added.
    ''' </summary>
    Public Sub New()
        _name = ""
        _type = LTPlateControl.PlatePositionType.NotUsed
        _index = 1
        _position = New System.Drawing.Point
    End Sub

    Public Sub New(ByVal name As String, ByVal type As LTPlateControl.PlatePositionType)
        _name = name
        _type = type
        _index = 1
        _position = New System.Drawing.Point
    End Sub

    ''' <summary>
    ''' The id given here is kept only until the position goes through AddPosition or the Positions
    ''' setter, which both assign a new id.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal name As String, ByVal type As LTPlateControl.PlatePositionType)
        Me.New(name, type)
        _index = id
        _position = New System.Drawing.Point
    End Sub

    <Description("Name (content) of the position"), Category("Design")> _
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    <Description("The usage of the position."), Category("Design")> _
    Public Property Type() As LTPlateControl.PlatePositionType
        Get
            Return _type
        End Get
        Set(ByVal value As LTPlateControl.PlatePositionType)
            _type = value
        End Set
    End Property

    ''' <summary>
    ''' Center point of object, relative to position control
    ''' </summary>
    <Description("The center point of the position"), Category("Layout")> _
    Public ReadOnly Property CenterPoint() As Point
        Get
            ' Stays (0,0) until the control lays the position out.
            Return _position
        End Get
    End Property

    <Description("Id of the position, first id is placed 'north' in the control."), Category("Layout")> _
    Public Property Id() As Integer
        Get
            Return _index
        End Get
        Set(ByVal value As Integer)
            _index = value
        End Set
    End Property

    ''' <summary>
    ''' Copies all four fields, including the center point.
    ''' </summary>
    Public Function Clone() As LTPlatePosition
        Dim p As New LTPlatePosition
        p._index = _index
        p._name = _name
        p._position = _position
        p._type = _type
        Return p
    End Function

    ''' <summary>
    ''' Center point is left out of the comparison, so two positions drawn at different places still
    ''' compare equal.
    ''' </summary>
    Public Overloads Function Equals(ByVal pos As LTPlatePosition) As Boolean
        If _index <> pos._index Then Return False
        If _name <> pos._name Then Return False
        If _type <> pos._type Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Friend, so only code in this assembly can renumber positions.
    ''' </summary>
    Friend Sub SetId(ByVal index As Integer)
        _index = index
    End Sub

    ''' <summary>
    ''' Called during layout to record where the well was drawn.
    ''' </summary>
    Friend Sub SetPoint(ByVal point As System.Drawing.Point)
        _position = point
    End Sub


End Class
