''' <summary>
''' Check box standing for one curve of a run, acting as both drag source and drop target for
''' reordering that run's curves. A left-button drag that starts outside the check glyph puts the
''' single curve, or all selected curves, into a Hashtable, builds semi-transparent cursors from a
''' capture of the control and calls DoDragDrop, after which GiveFeedback shows those cursors. As a
''' target, DragEnter and DragOver accept only Hashtables whose values are all curves of the same
''' run, set an above or below flag from the pointer's half, and OnPaint draws the matching bar.
''' DragDrop passes that flag to the run's MoveCurves, raises CurveOrderChanged and clears the
''' flags, while setting Text resizes the control to fit the measured text.
''' </summary>
Public Class CurveCheckBox

    Private Const _STANDARD_HEIGHT As Integer = 12
    Private Const _POPUP_HEIGHT As Integer = 10
    Private Const _FLAT_HEIGHT As Integer = 10
    Private Const _SYSTEM_HEIGHT As Integer = 12
    Private Const _PADDING As Integer = 2

    Private _checkable As Boolean
    Private _fixedWidth As Boolean
    ''' <summary>
    ''' Run that owns this curve; only curves it contains are accepted as drops, and it performs the
    ''' actual reordering.
    ''' </summary>
    Private _run As Run
    Private _curve As Curve
    ''' <summary>
    ''' Cast to MainForm wherever it is used, so it must be that type for dragging, selection lookup
    ''' and cursor creation to work.
    ''' </summary>
    Private _mainForm As Form
    ''' <summary>
    ''' When set, a click toggles Checked here in OnClick, and mouse moves never start a drag.
    ''' </summary>
    Private _checkBoxHit As Boolean
    Private _hitBox As Rectangle
    ''' <summary>
    ''' Last above state for which DragOver repainted, so a repaint happens only when the pointer
    ''' crosses between the halves rather than on every move.
    ''' </summary>
    Private _lastDragMoveAboveValue As Boolean 'Dirty hack, no clue why this is not working
    ''' <summary>
    ''' Press point that MouseMove measures drag distance from.
    ''' </summary>
    Private _muoseDownPosition As Point
    ''' <summary>
    ''' At most one of these two is True; they pick which insert bar OnPaint draws and whether
    ''' dropped curves go before or after this curve.
    ''' </summary>
    Private _dragMoveAbove As Boolean
    Private _dragMoveBelow As Boolean
    ''' <summary>
    ''' Built by DrawPictureCursor before each drag and shown by SetCursorFeedback.
    ''' </summary>
    Private _moveCursor As Cursor
    Private _nodropCursor As Cursor

    Public Sub New(ByVal curve As Curve, ByVal run As Run, ByVal mainForm As Form)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        _mainForm = mainForm
        _curve = curve
        _run = run
        _checkable = True
        _fixedWidth = False
        ' Initialize runs again on every resize, so it is not only a one-time setup step.
        Initialize()

        AddHandler Me.MouseDown, AddressOf CurveCheckBox_MouseDown
    End Sub

#Region "Events"
    ''' <summary>
    ''' Raised only after a drop has been passed to the run's MoveCurves, so listeners can refresh
    ''' the displayed curve order.
    ''' </summary>
    Public Event CurveOrderChanged(ByVal sender As Object, ByVal e As EventArgs)
#End Region

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            MyBase.Text = Value

            ' In fixed-width mode the height steps with the number of lines the text needs,
            ' reserving 20 pixels of the width; e.g. at width 120 the text gets 100, so text
            ' measured at 150 gives height 32, and text over 200 gives 48. The text is measured as
            ' the check box draws it (TextRenderer); Graphics.MeasureString gives less under Mono.
            Dim textSize As SizeF = TextRenderer.MeasureText(MyBase.Text(), MyBase.Font)
            If _fixedWidth Then
                If textSize.Width > (2 * (Me.Width - 20)) Then
                    Me.Height = 48
                ElseIf textSize.Width > (Me.Width - 20) Then
                    Me.Height = 32
                Else
                    Me.Height = 24
                End If
            Else
                ' Otherwise the control keeps one line and widens to the text plus the same 20
                ' pixels.
                Me.Height = 24
                Me.Width = textSize.Width + 20
            End If
        End Set
    End Property
    ''' <summary>
    ''' When False, clicks on the box fall through to the base handling and OnPaint covers _hitBox
    ''' with a wash of the back colour.
    ''' </summary>
    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(True), System.ComponentModel.Description("Checkbox enabled/disabled")> _
    Public Property Checkable() As Boolean
        Get
            Return _checkable
        End Get
        Set(ByVal Value As Boolean)
            _checkable = Value
        End Set
    End Property
    ''' <summary>
    ''' Read only when Text is set, so changing it alone does not resize the control until Text is
    ''' assigned again.
    ''' </summary>
    <System.ComponentModel.Description("Width is fixed and hight depends on text."), _
    System.ComponentModel.DefaultValue(False), System.ComponentModel.Category("Behavior")> _
    Public Property FixedWidth() As Boolean
        Get
            Return _fixedWidth
        End Get
        Set(ByVal Value As Boolean)
            _fixedWidth = Value
        End Set
    End Property

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        ' A click on the box of a checkable control flips Checked directly and skips the base
        ' handling, so no Click event is raised for it; any other click behaves like a normal
        ' CheckBox.
        If Not _checkBoxHit OrElse Not _checkable Then
            MyBase.OnClick(e)
        Else
            Me.Checked = Not Me.Checked
        End If
    End Sub

    Private Sub CurveCheckBox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Initialize()
        Me.Invalidate()
    End Sub
    Private Sub CurveCheckBox_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragEnter
        Try
            _dragMoveAbove = False
            _dragMoveBelow = False

            ' Drag data must be a Hashtable; anything else is refused without repainting.
            Dim curveList As Hashtable = CType(e.Data.GetData(GetType(Hashtable)), Hashtable)
            If curveList Is Nothing Then
                e.Effect = DragDropEffects.None
                Return
            End If
            'Check if dragged objects are curves.
            Dim dataPair As DictionaryEntry
            ' Every value must be a Curve belonging to this run, otherwise the whole drag is
            ' refused; an empty table passes this check.
            For Each dataPair In curveList
                If TypeOf dataPair.Value Is Curve Then
                    If Not _run.ContainsCurve(CType(dataPair.Value, Curve)) Then
                        e.Effect = DragDropEffects.None
                        Me.Invalidate()
                        Return
                    End If
                Else
                    e.Effect = DragDropEffects.None
                    Me.Invalidate()
                    Return
                End If
            Next dataPair

            Dim p As Point = Me.PointToClient(New Point(e.X, e.Y))

            ' Upper half means insert above, lower half means insert below; e.g. with height 24, Y
            ' = 12 is above and Y = 13 is below.
            If p.Y <= (Me.Height / 2) Then
                _dragMoveAbove = True
                ' Masking with AllowedEffect yields None when the source did not offer Move.
                e.Effect = e.AllowedEffect And DragDropEffects.Move
            ElseIf p.Y > (Me.Height / 2) Then
                _dragMoveBelow = True
                e.Effect = e.AllowedEffect And DragDropEffects.Move
            End If
            Me.Invalidate()
        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Same checks as DragEnter, repeated on each move because the pointer may change halves.
    ''' </summary>
    Private Sub CurveCheckBox_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragOver
        Try
            _dragMoveAbove = False
            _dragMoveBelow = False

            Dim curveList As Hashtable = CType(e.Data.GetData(GetType(Hashtable)), Hashtable)

            If curveList Is Nothing Then
                e.Effect = DragDropEffects.None
                Return
            End If
            'Check if dragged objects are curves.
            Dim dataPair As DictionaryEntry
            For Each dataPair In curveList
                If TypeOf dataPair.Value Is Curve Then
                    If Not _run.ContainsCurve(CType(dataPair.Value, Curve)) Then
                        e.Effect = DragDropEffects.None
                        Me.Invalidate()
                        Return
                    End If
                Else
                    e.Effect = DragDropEffects.None
                    Me.Invalidate()
                    Return
                End If
            Next dataPair

            Dim p As Point = Me.PointToClient(New Point(e.X, e.Y))

            If p.Y <= (Me.Height / 2) Then
                _dragMoveAbove = True
                e.Effect = e.AllowedEffect And DragDropEffects.Move
            ElseIf p.Y > (Me.Height / 2) Then
                _dragMoveBelow = True
                e.Effect = e.AllowedEffect And DragDropEffects.Move
            End If
            ' Repaints only when the half changes, which keeps the insert bar current without
            ' redrawing on every mouse move.
            If _lastDragMoveAboveValue <> _dragMoveAbove Then
                _lastDragMoveAboveValue = _dragMoveAbove
                Me.Invalidate()
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub CurveCheckBox_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop
        Try
            Dim curveList As Hashtable = CType(e.Data.GetData(GetType(Hashtable)), Hashtable)

            If curveList Is Nothing Then
                Return
            End If

            ' Uses the half seen by the last DragOver to decide whether the dragged curves go
            ' above or below this curve.
            _run.MoveCurves(curveList, _curve, _dragMoveAbove)
            RaiseEvent CurveOrderChanged(Me, New EventArgs())
            ' Reuses the leave handler to clear both flags and remove the insert bar.
            CurveCheckBox_DragLeave(Me, New EventArgs())
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub CurveCheckBox_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DragLeave
        _dragMoveBelow = False
        _dragMoveAbove = False
        Me.Invalidate()
    End Sub
    Private Sub CurveCheckBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Dim dataObject As New DataObject()

        Try

            ' A drag starts only with the left button held and only when the press was not on the
            ' check box itself.
            If Not _checkBoxHit AndAlso e.Button = MouseButtons.Left Then
                Dim dragSize As Rectangle = New Rectangle(_muoseDownPosition, SystemInformation.DragSize())

                ' Centres the system drag rectangle on the press point; e.g. a 4 by 4 size and a
                ' press at (50,10) give a rectangle covering X 48 to 51 and Y 8 to 11, so moving
                ' to X 52 starts the drag.
                dragSize.X -= CInt(SystemInformation.DragSize().Width / 2)
                dragSize.Y -= CInt(SystemInformation.DragSize().Height / 2)

                If Not dragSize.Contains(e.X, e.Y) Then
                    Dim curves As Hashtable
                    ' A curve selected in the chart drags the main form's whole selection;
                    ' otherwise only this curve is sent, keyed by its name.
                    If _curve.ZedGraphSelected Then
                        curves = CType(_mainForm, MainForm).SelectedCurves
                    Else
                        curves = New Hashtable()
                        curves.Add(_curve.Name, _curve)
                    End If
                    dataObject.SetData(curves)
                    ' Cursors must be built before DoDragDrop, because GiveFeedback starts using
                    ' them as soon as the drag begins.
                    DrawPictureCursor(curves.Count > 1)
                    ' DoDragDrop blocks until the drop or cancel completes.
                    If Me.DoDragDrop(dataObject, DragDropEffects.Move) = DragDropEffects.None Then
                        Return
                    End If
                End If
            End If

        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub
    Private Sub DrawPictureCursor(ByVal multipleDragObjects As Boolean)
        Dim scaledImage As Image
        Dim bitmapImage As Image
        Dim bitmap As Bitmap
        Dim attributes As Imaging.ImageAttributes
        Dim whiteOut As New Imaging.ColorMap()
        Dim curveRemap As New Imaging.ColorMap()

        attributes = New Imaging.ImageAttributes()

        ' The remap table turns the back colour and black into half-transparent versions (alpha
        ' 128), so the cursor image is see-through.
        whiteOut.OldColor = Me.BackColor
        whiteOut.NewColor = Color.FromArgb(128, Me.BackColor)
        curveRemap.OldColor = Color.Black
        curveRemap.NewColor = Color.FromArgb(128, Color.Black)
        attributes.SetRemapTable(New Imaging.ColorMap() {whiteOut, curveRemap})
        scaledImage = CType(_mainForm, MainForm).GetBitmapGdi(Me)
        ' Scales the capture to 80 percent; e.g. 100 by 24 becomes 80 by 19.
        scaledImage = New Bitmap(scaledImage, CInt(scaledImage.Width / 1.25), CInt(scaledImage.Height / 1.25))

        ' For several curves, three copies are drawn at offsets 10, 5 and 0 on a canvas 10 pixels
        ' larger each way, giving a stacked look with the last copy on top.
        If multipleDragObjects Then
            bitmapImage = New Bitmap(scaledImage.Width + 10, scaledImage.Height + 10, Imaging.PixelFormat.Format32bppPArgb)
            Graphics.FromImage(bitmapImage).DrawImage(scaledImage, New Point() {New Point(10, 10), New Point(scaledImage.Width + 10, 10), New Point(10, scaledImage.Height + 10)}, New Rectangle(0, 0, scaledImage.Width, scaledImage.Height), GraphicsUnit.Pixel, attributes)
            Graphics.FromImage(bitmapImage).DrawImage(scaledImage, New Point() {New Point(5, 5), New Point(scaledImage.Width + 5, 5), New Point(5, scaledImage.Height + 5)}, New Rectangle(0, 0, scaledImage.Width, scaledImage.Height), GraphicsUnit.Pixel, attributes)
            Graphics.FromImage(bitmapImage).DrawImage(scaledImage, New Point() {New Point(0, 0), New Point(scaledImage.Width, 0), New Point(0, scaledImage.Height)}, New Rectangle(0, 0, scaledImage.Width, scaledImage.Height), GraphicsUnit.Pixel, attributes)
        Else
            bitmapImage = New Bitmap(scaledImage.Width, scaledImage.Height, Imaging.PixelFormat.Format32bppArgb)
            Graphics.FromImage(bitmapImage).DrawImage(scaledImage, New Point() {New Point(0, 0), New Point(bitmapImage.Width, 0), New Point(0, bitmapImage.Height)}, New Rectangle(0, 0, bitmapImage.Width, bitmapImage.Height), GraphicsUnit.Pixel, attributes)
        End If

        ' Each cursor gets its own clone of the finished image.
        bitmap = CType(bitmapImage.Clone(), Bitmap)
        _moveCursor = CType(_mainForm, MainForm).MakeMoveCursor(bitmap)

        bitmap = CType(bitmapImage.Clone(), Bitmap)
        _nodropCursor = CType(_mainForm, MainForm).MakeNoDropCursor(bitmap)

        scaledImage.Dispose()
        bitmapImage.Dispose()
        bitmap.Dispose()
    End Sub
    Private Sub SetCursorFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles MyBase.GiveFeedback
        ' Replaces the system drag cursors; effects other than Move and None leave the current
        ' cursor unchanged.
        e.UseDefaultCursors = False
        Select Case e.Effect
            Case DragDropEffects.Move
                Cursor.Current = _moveCursor
            Case DragDropEffects.None
                Cursor.Current = _nodropCursor
        End Select
    End Sub
    Protected Overrides Sub OnPaint(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(pevent)
        If Not _checkable Then
            pevent.Graphics.FillRectangle(New SolidBrush(Color.FromArgb(200, Me.BackColor)), _hitBox)
        End If
        If _dragMoveAbove Then
            ' Insert markers are 3-pixel black bars along the top or bottom edge.
            pevent.Graphics.FillRectangle(Brushes.Black, New Rectangle(0, 0, Me.Width, 3))
        ElseIf _dragMoveBelow Then
            pevent.Graphics.FillRectangle(Brushes.Black, New Rectangle(0, Me.Height - 3, Me.Width, 3))
        End If
    End Sub
End Class
