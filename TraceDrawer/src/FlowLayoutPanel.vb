Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing

''' <summary>
''' Extends the standard Panel to provide autoarrange and autoscroll of contained panels.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(FlowLayoutPanel), "FlowLayoutPanel.bmp")> _
Public Class FlowLayoutPanel
    Inherits System.Windows.Forms.Panel

    ''' <summary>
    ''' Layout direction flags read by Reposition. A false value measures that axis from the right
    ''' or bottom edge instead of the left or top.
    ''' </summary>
    Private _topToBottom As Boolean
    Private _leftToRight As Boolean
    ''' <summary>
    ''' Left at the enum's zero value, Row, because Initialize does not assign it.
    ''' </summary>
    Private _orientation As FlowLayoutPanel.Orientation
    ''' <summary>
    ''' Extra pixels placed on both sides of each child along the flow, and between wrapped rows or
    ''' columns. It is zero by default.
    ''' </summary>
    Private _padding As Integer
    ''' <summary>
    ''' Gates both the MouseMove and DragOver scroll handlers and the cursor reset in Leave. It is
    ''' false by default.
    ''' </summary>
    Private _autoScrollEnabled As Boolean
    Private _autoScrollMode As FlowLayoutPanel.AutoScrollMode
    ''' <summary>
    ''' Height in pixels of the band along the top and bottom edges where the pointer triggers a
    ''' scroll step. Initialize sets it to 20.
    ''' </summary>
    Private _autoScrollMargin As Integer
    ''' <summary>
    ''' Pixels moved per MouseMove or DragOver event while the pointer is in a band. Initialize sets
    ''' it to 5.
    ''' </summary>
    Private _autoScrollSize As Integer
    ''' <summary>
    ''' When false, Row children all share one top offset and Column children one left offset, so
    ''' nothing starts a new line and overflow is clipped.
    ''' </summary>
    Private _wrap As Boolean

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Sets defaults after the designer setup and lays out any children already present.
        Me.Initialize()
    End Sub

    ''' <summary>
    ''' Enabling/disabling of wrap (true) or clip at the bottom/right.
    ''' </summary>
    <DefaultValue(True), Category("Behavior"), Description("Wrap contents or clip at control boundary.")> _
    Public Property WrapContents() As Boolean
        Get
            Return _wrap
        End Get
        Set(ByVal Value As Boolean)
            ' Unlike the Fill properties, this setter does not call Reposition, so the new mode
            ' applies on the next layout, resize or explicit Reposition.
            _wrap = Value
        End Set
    End Property

    ''' <summary>
    ''' Enabling/disabling of mouse controlled scroll
    ''' </summary>
    <Category("Behavior"), DefaultValue(False), Description("Enable/disable mouse controlled scroll on MouseMove/DragOver")> _
    Public Property MouseAutoScrollEnabled() As Boolean
        Get
            Return _autoScrollEnabled
        End Get
        Set(ByVal Value As Boolean)
            _autoScrollEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Determine the way the mouse control scroll works.
    ''' </summary>
    <Category("Behavior"), DefaultValue(False), Description("Mode of mouse controlled scroll, MouseMove, DragOver or both")> _
    Public Property MouseAutoScrollMode() As FlowLayoutPanel.AutoScrollMode
        Get
            Return _autoScrollMode
        End Get
        Set(ByVal Value As FlowLayoutPanel.AutoScrollMode)
            _autoScrollMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Set margin in pixels in top/bottom that enable mouse controlled scroll
    ''' </summary>
    <Category("Behavior"), DefaultValue(20), Description("Top/bottom margin in pixels where the mouse start scrolling the control.")> _
    Public Property MouseAutoScrollMargin() As Integer
        Get
            Return _autoScrollMargin
        End Get
        Set(ByVal Value As Integer)
            _autoScrollMargin = Value
        End Set
    End Property

    ''' <summary>
    ''' Set the number of pixels to scroll on MouseMove/DragOver
    ''' </summary>
    <DefaultValue(5), Description("The number of pixels to scroll on MouseMove/DragOver(scroll speed)"), Category("Behavior")> _
    Public Property MouseAutoScrollSize() As Integer
        Get
            Return _autoScrollSize
        End Get
        Set(ByVal Value As Integer)
            _autoScrollSize = Value
        End Set
    End Property


    ''' <summary>
    ''' The additional distance between elements.
    ''' </summary>
    <Category("Behavior"), DefaultValue(0)> _
    Public Property FillPadding() As Integer
        Get
            Return _padding
        End Get
        Set(ByVal value As Integer)
            _padding = value
            ' Each layout setter re-runs Reposition so the children move as soon as the value
            ' changes.
            Reposition()
        End Set
    End Property

    ''' <summary>
    ''' Place the elements from the left (true) or right (false) to left/right.
    ''' </summary>
    <Category("Behavior"), DefaultValue(True)> _
    Public Property FillLeftToRight() As Boolean
        Get
            Return _leftToRight
        End Get
        Set(ByVal Value As Boolean)
            _leftToRight = Value
            Reposition()
        End Set
    End Property

    ''' <summary>
    ''' Place the elements from the top (true) or bottom (false) to top/bottom
    ''' </summary>
    <Category("Behavior"), DefaultValue(True)> _
    Public Property FillTopToBottom() As Boolean
        Get
            Return _topToBottom
        End Get
        Set(ByVal Value As Boolean)
            _topToBottom = Value
            Reposition()
        End Set
    End Property

    ''' <summary>
    ''' Types of direction layout
    ''' </summary>
    <DefaultValue(FlowLayoutPanel.Orientation.Row), Category("Behavior")> _
    Public Property FillOrientation() As Orientation
        Get
            Return _orientation
        End Get
        Set(ByVal Value As Orientation)
            _orientation = Value
            Reposition()
        End Set
    End Property

    ''' <summary>
    ''' Possible orientations of layout.
    ''' </summary>
    Enum Orientation
        ''' <summary>
        ''' Row fills horizontally and wraps down to new rows; Column stacks vertically and wraps
        ''' into new columns.
        ''' </summary>
        Row
        Column
    End Enum

    ''' <summary>Possible modes of mouse controlled scroll.</summary>
    Public Enum AutoScrollMode
        ''' <summary>
        ''' OnMouseDragOver lets only the DragOver handler scroll, OnMouseMove only the MouseMove
        ''' handler, and Both lets either of them scroll.
        ''' </summary>
        OnMouseDragOver
        OnMouseMove
        Both
    End Enum

    ''' <summary>
    ''' Scrolls the FlowLayoutPanel to display the given Control.
    ''' </summary>
    Public Sub EnsureVisible(ByVal control As Control)
        Dim selectedControlExtent As Rectangle

        ' Child Left and Top are client coordinates already shifted by the current scroll, so they
        ' compare directly with the window built below.
        selectedControlExtent = New Rectangle(control.Left, control.Top, control.Width, control.Height)

        ' Return if the control is not a child of the FlowLayoutPanel.
        If Not Controls.Contains(control) Then
            ' A control hosted elsewhere leaves the scroll position untouched.
            Return
        End If

        ' The virtual visible part
        Dim visiblePart As Rectangle
        visiblePart = New Rectangle(0, 0, Me.Width, Me.Height)

        ' Compensate for the scrollbars.
        If (Me.VScroll) Then
            ' Takes off the system scrollbar thickness, so a child hidden under a visible bar is
            ' not counted as shown.
            visiblePart.Width -= SystemInformation.VerticalScrollBarWidth
        End If
        If (Me.HScroll) Then
            visiblePart.Height -= SystemInformation.HorizontalScrollBarHeight
        End If

        ' Return if the control is visible, explicitly higher than the view and width.
        If visiblePart.Size.Height > selectedControlExtent.Size.Height AndAlso visiblePart.Size.Width > selectedControlExtent.Size.Width Then
            ' Example: window 300x200 and child at (10,150) sized 50x40, whose bottom is 190, so
            ' it is fully contained and nothing scrolls.
            If visiblePart.Contains(selectedControlExtent) Then
                Return
            End If
        Else
            ' Or if the bottom right corner is visible in a non-wrapping mode.
            Dim cornerRectangle As New Rectangle(control.Left + control.Width - 1, control.Top + control.Height - 1, 1, 1)
            ' A child as large as the window on either axis can never be contained. Only its
            ' bottom-right pixel is tested, and if that pixel shows the method returns.
            If visiblePart.IntersectsWith(cornerRectangle) Then
                Return
            End If
        End If

        ' Set the position of the scrollbars so that
        ' they fall just within the bounds of the control.

        ' Get the current ScrollPosition as a Point.
        Dim newScrollPosition As System.Drawing.Point
        ' AutoScrollPosition reads back as non-positive coordinates, while assigning it takes
        ' positive distances into the scrollable area.
        newScrollPosition = Me.AutoScrollPosition

        Dim newX As Integer
        ' When the read X is left of the child's left edge, the target aligns the child's right edge
        ' with the right of the visible part, otherwise it uses the child's left edge. Example:
        ' read 0, Left 120, Width 80, visible width 150 gives newX 50.
        If (newScrollPosition.X < control.Left) Then
            newX = -(Me.DisplayRectangle.X) + control.Left + control.Width - visiblePart.Width
        Else
            newX = control.Left
        End If

        Dim newY As Integer
        If (newScrollPosition.Y < control.Top) Then
            ' -DisplayRectangle.Y is the current vertical scroll distance. It turns the child's
            ' client bottom into a distance from the top of the content, and the visible height is
            ' taken off so the child ends at the bottom of the view. Example: scrolled 100,
            ' Top 250, Height 40, visible height 200 gives newY 190.
            newY = -(Me.DisplayRectangle.Y) + control.Top + control.Height - visiblePart.Height
        Else
            newY = control.Top
        End If

        ' Set the new ScrollPosition.
        Me.AutoScrollPosition = New System.Drawing.Point(newX, newY)
    End Sub 'EnsureVisible


    Private Sub Initialize()
        ' Double buffering, with all painting done in WM_PAINT, cuts flicker while edge scrolling
        ' calls Refresh repeatedly.
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        ' These values match the DefaultValue attributes on the matching properties.
        Me._topToBottom = True
        Me._leftToRight = True
        Me._autoScrollMargin = 20
        Me._autoScrollSize = 5
        Me._wrap = True
        Me.Reposition()
    End Sub

    Public Sub Reposition()
        ' Passing Nothing starts the layout cursor at the current scroll offset.
        Reposition(Nothing)
    End Sub

    ''' <summary>
    ''' Walks Controls in collection order with a cursor (hPos, vPos) measured from the chosen start
    ''' edges, and sets each child's Left and Top. Child sizes and the panel's own size are never
    ''' changed.
    ''' </summary>
    Public Sub Reposition(ByVal visibleControl As Control)

        Dim c As Control
        Dim newLine As Boolean = True
        Dim hPos As Integer
        Dim vPos As Integer
        Dim base As System.Drawing.Point
        Dim currentRowHeight As Integer
        Dim maxColumnWidth As Integer

        ' For now just set the upper left corner.
        If visibleControl Is Nothing Then
            ' A scrolled panel reads back a negative offset, so every child shifts up or left by
            ' the scroll distance and stays in client coordinates.
            base = Me.AutoScrollPosition
            hPos = base.X
            vPos = base.Y
        Else
            ' With a control given, focus moves to it and the cursor starts at (0,0) rather than
            ' at the scroll offset.
            visibleControl.Focus()
        End If
        ' The start offsets are restored on each wrap: topHPos for a new column, leftHPos for a
        ' new row.
        Dim topHPos As Integer = vPos
        Dim leftHPos As Integer = hPos

        For Each c In Controls
            If _orientation = FlowLayoutPanel.Orientation.Row Then
                ' Wraps when the child plus padding on both sides would pass Width minus 4 and the
                ' row already holds a child. Example: Width 200, padding 5, hPos 150, child 50
                ' gives 210 > 196, so it wraps.
                If hPos + _padding + c.Width + _padding > (Me.Width - 4) AndAlso newLine = False Then
                    hPos = leftHPos
                    vPos = vPos + currentRowHeight + _padding
                    newLine = True
                    ' The child that opens a row seeds that row's height.
                    currentRowHeight = c.Height
                End If

                If _leftToRight Then
                    c.Left = hPos + _padding
                    hPos = hPos + c.Width + _padding
                Else
                    ' Mirrors hPos from the right edge. Example: Width 200, hPos 0, child 50,
                    ' padding 5 gives Left 145.
                    c.Left = Me.Width - hPos - c.Width - _padding
                    hPos = hPos + c.Width + _padding
                End If

                If _topToBottom Then
                    If _wrap Then
                        c.Top = vPos + _padding
                    Else
                        ' Without wrapping every child sits at the top padding on one row, and
                        ' those past the right edge are clipped.
                        c.Top = _padding
                    End If
                Else
                    If _wrap Then
                        ' Mirrors vPos from the bottom edge, so the first row sits lowest.
                        c.Top = Me.Height - vPos - c.Height - _padding
                    Else
                        c.Top = Me.Height - c.Height - _padding
                    End If
                End If
                ' The row advance uses the tallest child, so the next row clears all of them.
                currentRowHeight = System.Math.Max(currentRowHeight, c.Height)
                If _wrap Then
                    ' Once a wrapped row holds a child, the wrap test can fire. With wrapping off,
                    ' newLine stays True and no wrap ever happens.
                    newLine = False
                End If
            Else
                ' The column wrap test compares against the full Height, with no 4-pixel
                ' allowance.
                If vPos + _padding + c.Height + _padding > Me.Height AndAlso newLine = False Then
                    vPos = topHPos
                    ' The next column starts just past the widest child of the column that has
                    ' filled.
                    hPos = hPos + maxColumnWidth + _padding
                    newLine = True
                    maxColumnWidth = c.Width
                End If

                If _leftToRight Then
                    If _wrap Then
                        c.Left = hPos + _padding
                    Else
                        ' Without wrapping every child shares the left padding and the column
                        ' simply runs past the bottom edge.
                        c.Left = _padding
                    End If
                Else
                    If _wrap Then
                        c.Left = Me.Width - hPos - c.Width - _padding
                    Else
                        c.Left = Me.Width - c.Width - _padding
                    End If
                End If

                If _topToBottom Then
                    c.Top = vPos + _padding
                    vPos = vPos + c.Height + _padding
                Else
                    c.Top = Me.Height - vPos - c.Height - _padding
                    vPos = vPos + c.Height + _padding
                End If

                ' Tracks the widest child so the next column clears it.
                maxColumnWidth = System.Math.Max(maxColumnWidth, c.Width)
                If _wrap Then
                    newLine = False
                End If
            End If
        Next
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Only the base Panel drawing happens; no custom painting is done.
        MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
        ' Re-flows before base layout, so adding, removing or resizing children repositions
        ' everything.
        Reposition()
        MyBase.OnLayout(levent)
    End Sub

    Private Sub FlowLayoutPanel_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Reposition()
        ' Clears a pan cursor that edge scrolling may have left behind.
        Me.Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    ' Handle MouseMove auto scrolling and cursor change
    Private Sub FlowLayoutPanel_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Try
            If Not _autoScrollEnabled Then Exit Sub
            If _autoScrollMode = AutoScrollMode.OnMouseDragOver Then Exit Sub

            ' Without a vertical scrollbar there is nothing to scroll, so the cursor is left
            ' unchanged.
            If Not Me.VScroll Then Exit Sub

            Dim currentScrollPosition As System.Drawing.Point = Me.AutoScrollPosition
            Dim mouseY As Integer

            If sender Is Me Then
                mouseY = e.Y
            Else
                ' Child events report coordinates relative to the child, so adding its Top
                ' converts them to panel client Y.
                mouseY = DirectCast(sender, Control).Top + e.Y ' consider sender top
            End If

            Dim borderOffset As Integer
            If Me.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D Then
                ' The allowance for border thickness is used in the bottom stop and clamp: 4 for
                ' Fixed3D, 2 for FixedSingle, 1 otherwise.
                borderOffset = 4
            ElseIf Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle Then
                borderOffset = 2
            Else
                borderOffset = 1
            End If

            If mouseY <= _autoScrollMargin Then
                ' The content is already at the top, so there is nothing to scroll up.
                If Me.AutoScrollPosition.Y = 0 Then
                    Me.Cursor = System.Windows.Forms.Cursors.Default
                    Exit Sub
                Else
                    ' The offset read back is non-positive. Adding the step and taking Abs gives
                    ' the positive distance the setter expects. Example: -30 + 5 gives 25; -3 + 5
                    ' clamps to 0.
                    If currentScrollPosition.Y + _autoScrollSize > 0 Then
                        currentScrollPosition.Y = 0
                    Else
                        currentScrollPosition.Y = System.Math.Abs(currentScrollPosition.Y + _autoScrollSize)
                    End If

                    Me.Cursor = System.Windows.Forms.Cursors.PanNorth
                End If
            ElseIf mouseY >= Me.Height - _autoScrollMargin Then
                ' Stops when the content bottom already sits within the border allowance of the
                ' visible bottom.
                If Me.AutoScrollPosition.Y + Me.DisplayRectangle.Height < Me.Height - borderOffset Then
                    Me.Cursor = System.Windows.Forms.Cursors.Default
                    Exit Sub
                Else
                    ' Clamps at the content end. Example: DisplayRectangle height 500, Height 200,
                    ' border 2: a read of -298 goes past -300, so the value is set to 302; a read
                    ' of -100 gives 105.
                    If currentScrollPosition.Y - _autoScrollSize <= (Me.Height - Me.DisplayRectangle.Height) Then
                        currentScrollPosition.Y = Me.DisplayRectangle.Height - Me.Height + borderOffset
                    Else
                        currentScrollPosition.Y = System.Math.Abs(currentScrollPosition.Y - _autoScrollSize)
                    End If

                    Me.Cursor = System.Windows.Forms.Cursors.PanSouth
                End If
            Else
                ' Outside both bands, the cursor resets and no scroll happens.
                Me.Cursor = System.Windows.Forms.Cursors.Default
                Exit Sub
            End If

            Me.AutoScrollPosition = currentScrollPosition
            ' Repainting immediately keeps up with the rapid run of scroll steps.
            Me.Refresh() ' avoid painting artefacts
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub FlowLayoutPanel_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Leave
        ' The cursor is only reset when mouse auto scroll is enabled.
        If Not _autoScrollEnabled Then Exit Sub

        Me.Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    ' ** this code supersaturate me.autoscrollposition
    ' ** however, it's usefull to catch dragover when mouse leave control
    Private Sub FlowLayoutPanel_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragOver
        Try
            If Not _autoScrollEnabled Then Exit Sub
            If _autoScrollMode = AutoScrollMode.OnMouseMove Then Exit Sub

            If Not Me.VScroll Then Exit Sub

            Dim mousePoint As System.Drawing.Point
            ' DragEventArgs reports screen coordinates, so PointToClient gives panel Y whether the
            ' event came from the panel or from a child. No sender offset is needed.
            mousePoint = Me.PointToClient(New System.Drawing.Point(e.X, e.Y))
            Dim superPosition As System.Drawing.Point = Me.AutoScrollPosition

            Dim borderOffset As Integer
            If Me.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D Then
                borderOffset = 4
            ElseIf Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle Then
                borderOffset = 2
            Else
                borderOffset = 1
            End If

            If mousePoint.Y <= _autoScrollMargin Then
                ' The top band logic matches MouseMove: no movement at offset 0, otherwise step
                ' toward 0.
                If Me.AutoScrollPosition.Y = 0 Then
                    Me.Cursor = System.Windows.Forms.Cursors.Default
                    Exit Sub
                Else
                    If superPosition.Y + _autoScrollSize > 0 Then
                        superPosition.Y = 0
                    Else
                        superPosition.Y = System.Math.Abs(superPosition.Y + _autoScrollSize)
                    End If

                    Me.Cursor = System.Windows.Forms.Cursors.PanNorth
                End If
            ElseIf mousePoint.Y >= Me.Height - _autoScrollMargin Then
                ' The stop test uses the full Height with no border allowance, unlike MouseMove,
                ' while the clamp below still adds borderOffset.
                If Me.AutoScrollPosition.Y + Me.DisplayRectangle.Height <= Me.Height Then
                    Me.Cursor = System.Windows.Forms.Cursors.Default
                    Exit Sub
                Else
                    If superPosition.Y - _autoScrollSize <= (Me.Height - Me.DisplayRectangle.Height) Then
                        superPosition.Y = Me.DisplayRectangle.Height - Me.Height + borderOffset
                    Else
                        superPosition.Y = System.Math.Abs(superPosition.Y - _autoScrollSize)
                    End If

                    Me.Cursor = System.Windows.Forms.Cursors.PanSouth
                End If
            Else
                Me.Cursor = System.Windows.Forms.Cursors.Default
                Exit Sub
            End If

            ' The scroll is applied during the drag, so the user can reach hidden drop targets.
            Me.AutoScrollPosition = superPosition
            Me.Refresh() ' avoid painting artefacts
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub FlowLayoutPanel_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles MyBase.ControlAdded
        ' handle mousemove and dragover on childen (and children's children if necessary)
        AddHandler e.Control.MouseMove, AddressOf FlowLayoutPanel_MouseMove
        ' Hooking direct children lets the pointer over a child still drive edge scrolling.
        ' Children of those children are not hooked.
        AddHandler e.Control.DragOver, AddressOf FlowLayoutPanel_DragOver
    End Sub

    Private Sub FlowLayoutPanel_ControlRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles MyBase.ControlRemoved
        ' remove childen's events (and children's children if necessary)
        RemoveHandler e.Control.MouseMove, AddressOf FlowLayoutPanel_MouseMove
        ' Unhooking means a removed child no longer scrolls this panel.
        RemoveHandler e.Control.DragOver, AddressOf FlowLayoutPanel_DragOver
    End Sub
End Class
