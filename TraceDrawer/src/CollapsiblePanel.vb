Imports System.Drawing
Imports System.ComponentModel

''' <summary>
''' Draws a panel whose top strip serves as a caption with a collapse box, and switches the panel
''' between its remembered full height and a caption-only height. Every state change goes through
''' ToggleState, which raises the Minimizing or Maximizing event, sets Height, turns the children's
''' tab stops off or on, then raises the matching finished event. A mouse-up in the strip, the space
''' key while focused, or assigning isMinimized all lead there. The Resize handler shares the
''' _isToggling flag with ToggleState, so only sizes set from outside a toggle are remembered as the
''' expanded height.
''' </summary>
<ToolboxBitmap(GetType(CollapsiblePanel), "CollapsiblePanel.bmp")> _
Public Class CollapsiblePanel
    Dim _text As String = ""
    Dim _minimized As Boolean
    ''' <summary>
    ''' Height restored on expanding; first taken in InitializeComponent, then updated by the Resize
    ''' handler whenever the panel is sized above the collapsed height outside a toggle.
    ''' </summary>
    Dim _originalHeight As Integer
    ''' <summary>
    ''' Collapsed height, recomputed from the font on every font change and never below 20.
    ''' </summary>
    Dim _minimizedHeight As Integer = 20
    Dim _collapsibility As Boolean = True
    Dim _hasFocus As Boolean
    Dim _highlight As Boolean
    ''' <summary>
    ''' True only while ToggleState runs, so the Resize it causes does not overwrite _originalHeight
    ''' or _minimized.
    ''' </summary>
    Dim _isToggling As Boolean
    ''' <summary>
    ''' Keeps the Resize handler inert while InitializeComponent sets the initial size.
    ''' </summary>
    Dim _initiating As Boolean = True
    Dim _acceptButton As Button


    Public Sub New()
        MyBase.New()
        InitializeComponent()
        _initiating = False
    End Sub

#Region "Collapse/Expand Events"
    Public Event OnMaximizing(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event OnMinimizing(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event OnMaximized(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event OnMinimized(ByVal sender As Object, ByVal e As System.EventArgs)
#End Region

    <Category("Misc"), _
    Description("This button is 'Clicked' when ENTER is pressed.")> _
    Public Property AcceptButton() As Button
        Get
            Return _acceptButton
        End Get
        Set(ByVal value As Button)
            _acceptButton = value
        End Set
    End Property

    <Category("Behavior"), _
    Description("Enabled to collapse or not.")> _
    Public Property EnabledCollapsibility() As Boolean
        Get
            Return _collapsibility
        End Get
        Set(ByVal value As Boolean)
            ' When false, ToggleState returns at once and OnPaint greys the collapse box, so a
            ' repaint is needed to show it.
            _collapsibility = value
            Invalidate()
        End Set
    End Property


    <Category("Appearance")> _
    Overrides Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
            Invalidate()
        End Set
    End Property


    <Category("Appearance"), _
    RefreshProperties(RefreshProperties.All)> _
    Property isMinimized() As Boolean
        Get
            Return _minimized
        End Get
        Set(ByVal Value As Boolean)
            ' Assigning the current value does nothing; any other value goes through ToggleState,
            ' which does nothing while collapsibility is off, so the property can keep its old
            ' value after assignment.
            If _minimized = Value Then Exit Property
            ToggleState()
        End Set
    End Property

    <Category("Appearance")> _
    ReadOnly Property MinimizedHeight() As Integer
        Get
            Return _minimizedHeight
        End Get
    End Property

    <Category("Appearance")> _
    ReadOnly Property MaximizedHeight() As Integer
        Get
            Return _originalHeight
        End Get
    End Property


    ReadOnly Overrides Property DisplayRectangle() As System.Drawing.Rectangle
        Get
            ' Children are laid out below the caption: its height is the measured text height
            ' rounded up, at least 20, with a 3-pixel margin elsewhere. For example, text 15.2
            ' high gives 16, raised to 20, so a 120x100 panel yields (3, 20, 114, 77).
            Dim captionH As Integer = Math.Ceiling(GetHeight())
            If captionH < 20 Then captionH = 20
            Return New Rectangle(3, captionH, Width - 6, Height - captionH - 3)
        End Get

    End Property

    Private Function GetHeight( _
        Optional ByVal g As Graphics = Nothing) As Single
        If g Is Nothing Then
            ' Without a Graphics from a paint event, the screen's is used just to measure: the
            ' control's own would make its window while the form is built, before it has a parent,
            ' and Mono never shows such a window inside a tab page. It is disposed at once: Mono
            ' deletes a Graphics left to the finalizer on that thread, while the form draws on its
            ' own, and now and then that broke the native heap and ended the program.
            Using screen As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                Return screen.MeasureString(_text, Me.Font).Height
            End Using
        End If
        Return g.MeasureString(_text, Me.Font).Height
    End Function

    Private Sub ToggleState()
        Try
            'ToggleState() is THE SINGLE METHOD used to toggle the current state of the control...

            'Additional code mays be wrapped around this method, but should be careful not
            'to subvert this concept.
            If Not _collapsibility Then Exit Sub

            ' Set before any event is raised so the Resize caused by changing Height below is not
            ' taken as a user resize.
            _isToggling = True

            If _minimized Then
                RaiseEvent OnMaximizing(Me, New System.EventArgs)
            Else
                RaiseEvent OnMinimizing(Me, New System.EventArgs)
            End If

            ' Collapsing drops the children from the tab order so focus cannot move into hidden
            ' controls; expanding restores the remembered height and the tab stops.
            If _minimized Then
                _minimized = False
                Me.Height = _originalHeight
                SubControlsTabStop(True)
            Else
                _minimized = True
                Me.Height = _minimizedHeight
                SubControlsTabStop(False)
            End If

            If _minimized Then
                RaiseEvent OnMinimized(Me, New System.EventArgs)
            Else
                RaiseEvent OnMaximized(Me, New System.EventArgs)
            End If
        Finally
            ' Runs even if an event handler throws, so the flag is always cleared and the box
            ' redrawn.
            Me.Invalidate()
            _isToggling = False
        End Try
    End Sub

    Private Sub SubControlsTabStop(ByVal enable As Boolean)
        Dim ctl As Control
        ' Only direct children are changed; nested controls keep their own TabStop.
        For Each ctl In Me.Controls
            ctl.TabStop = enable
        Next
    End Sub

    Private Sub CalculateMinHeight()
        ' Sample text height plus one pixel, rounded up: a height of 13.6 gives 15, then raised to
        ' the floor of 20.
        Using screen As Graphics = Graphics.FromHwnd(IntPtr.Zero)
            _minimizedHeight = Math.Ceiling(screen.MeasureString("AaWw", Me.Font).Height + 1)
        End Using

        If _minimizedHeight < 20 Then _minimizedHeight = 20
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim titleH As Single = GetHeight(e.Graphics)
        ' The caption text is centred on y = 10, clamped at 0; the strip is at least 20 high and
        ' the text starts after a square of that width that holds the collapse box. For example, a
        ' height of 16 gives titleY 2, then titleH 20 and titleX 20.
        Dim titleY As Single = 10 - titleH / 2
        If titleY < 0 Then titleY = 0
        If titleH < 20 Then titleH = 20
        Dim titleX As Single = titleH

        Dim llPen As Pen = Pens.Black
        Dim textBrush As Brush = Brushes.Black
        Dim minimizeBrush As Brush = Brushes.Black
        Dim style As ButtonState = ButtonState.Flat
        ' Enabled and collapsible draws all in black; enabled but fixed greys the box and outline;
        ' disabled greys the text too.
        If Me.Enabled Then
            If Not _collapsibility Then
                llPen = New Pen(Color.FromKnownColor(KnownColor.GrayText))
                minimizeBrush = New SolidBrush(Color.FromKnownColor(KnownColor.GrayText))
                style = ButtonState.Normal
            End If
        Else
            llPen = New Pen(Color.FromKnownColor(KnownColor.GrayText))
            textBrush = New SolidBrush(Color.FromKnownColor(KnownColor.GrayText))
            minimizeBrush = New SolidBrush(Color.FromKnownColor(KnownColor.GrayText))
            style = ButtonState.Normal
        End If

        'draw main light light border
        ControlPaint.DrawBorder(e.Graphics, New Rectangle(1, 1, Me.Width - 1, Me.Height - 1), _
            ControlPaint.LightLight(Me.BackColor), ButtonBorderStyle.Solid)

        'draw main dark border
        ControlPaint.DrawBorder(e.Graphics, New Rectangle(0, 0, Me.Width - 1, CType(titleH, Integer)), _
            ControlPaint.Dark(Me.BackColor, 0.1), ButtonBorderStyle.Solid)

        If _highlight Then
            ' Sunken frame around the caption while the mouse is over it.
            ControlPaint.DrawBorder3D(e.Graphics, New Rectangle(0, 0, Me.Width, CType(titleH, Integer)), Border3DStyle.Sunken, Border3DSide.All)
        End If

        'draw title text
        e.Graphics.DrawString(_text, Me.Font, textBrush, titleX + 2, titleY)

        ' Divider between the collapse box and the caption text.
        e.Graphics.DrawLine(New Pen(ControlPaint.Dark(Me.BackColor, 0.1)), titleH - 1, 1, titleH - 1, titleH - 2)

        'draw expand/collapse box
        If _minimized Then
            ' Collapsed shows an outlined square inset by 0.2·titleH with side 0.6·titleH−1 and a
            ' filled bar 0.2·titleH tall along its top; with titleH 20 that is an 11x11 square at
            ' (4,4) and an 11x4 bar. Expanded draws only the bar plus a border round the whole
            ' panel.
            e.Graphics.DrawRectangle(llPen, CType(titleH * 0.2, Single), CType(titleH * 0.2, Single), _
                CType(titleH * 0.6, Single) - 1.0!, CType(titleH * 0.6, Single) - 1.0!)
            e.Graphics.FillRectangle(minimizeBrush, CType(titleH * 0.2, Single), CType(titleH * 0.2, Single), _
                                CType(titleH * 0.6 - 1.0!, Single), CType(titleH * 0.2, Single))
        Else
            ControlPaint.DrawBorder(e.Graphics, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1), _
                ControlPaint.Dark(Me.BackColor, 0.1), ButtonBorderStyle.Solid)
            e.Graphics.FillRectangle(minimizeBrush, CType(titleH * 0.2, Single), CType(titleH * 0.2, Single), _
                                CType(titleH * 0.6 - 1.0!, Single), CType(titleH * 0.2, Single))
        End If

        If _hasFocus Then
            ControlPaint.DrawFocusRectangle(e.Graphics, New Rectangle(2, 2, Me.Width - 5, CType(titleH, Integer) - 4))
        End If

    End Sub

    Private Sub CollapsiblePanel_Resize(sender As [Object], e As System.EventArgs) Handles MyBase.Resize
        If _initiating Then Exit Sub
        ' A resize from outside a toggle decides the state: taller than the collapsed height means
        ' expanded and becomes the new restore height; otherwise the panel counts as collapsed and
        ' the old restore height is kept.
        If Not _isToggling Then
            If Me.Height > MinimizedHeight Then
                _minimized = False
                _originalHeight = Me.Height
            Else
                _minimized = True
            End If
        End If
        Me.Invalidate()
    End Sub

    Private Sub CollapsiblePanel_FontChanged(sender As [Object], e As System.EventArgs) Handles MyBase.FontChanged
        CalculateMinHeight()
        Me.Invalidate()
    End Sub

    Private Sub CollapsiblePanel_BackColorChanged(sender As [Object], e As System.EventArgs) Handles MyBase.BackColorChanged

        Me.Invalidate()
    End Sub

    Private Sub CollapsiblePanel_MouseUp(sender As [Object], e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' Only releases inside the caption strip, down to the collapsed height, toggle the panel.
        If e.X > Me.Width OrElse e.Y > _minimizedHeight Then Exit Sub

        ToggleState()
    End Sub

    Protected Overrides Sub OnGotFocus(e As System.EventArgs)
        _hasFocus = True

        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As System.EventArgs)
        _hasFocus = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs)

        ' Reassigned on every call before use, it acts as a repaint flag: true only when the
        ' pointer crosses into the strip while unhighlighted or out of it while highlighted, so
        ' plain movement does not repaint.
        Static saveHighlight As Boolean

        If e.X <= Width AndAlso e.Y <= _minimizedHeight Then
            saveHighlight = Not _highlight
            _highlight = True
        Else
            saveHighlight = _highlight
            _highlight = False
        End If

        If saveHighlight Then Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As System.EventArgs)
        _highlight = False

        Invalidate()
    End Sub

    Protected Overrides Sub OnKeyPress(e As System.Windows.Forms.KeyPressEventArgs)

        ' Space toggles only while focused; marking it handled stops further processing of the
        ' key.
        If e.KeyChar.Equals(" "c) AndAlso _hasFocus Then
            ToggleState()
            e.Handled = True
        End If
    End Sub


End Class
