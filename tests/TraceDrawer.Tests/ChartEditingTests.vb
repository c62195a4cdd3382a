' Drives the main form's chart by invoking the control's protected mouse handlers through
' reflection, so presses, drags and right clicks take the same path as real input, and context
' menu items are picked by their exact caption. Answer runs a UI action while a 100 ms timer finds
' the newest visible modal form and answers it from a queue, so blocking dialogs return without a
' person. Start must come first in every test: it resets the shared global state, builds and shows
' the form, and loads the sample project. The tests then assert on the chart's pane, the current
' run of the global collection and menu captions.
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports ZedGraph

''' <summary>
''' Starts TraceDrawer behind the licence check on project.ltv (run A, curves A1 and A2) and works
''' the chart as a user does: presses, drags and right clicks go through the chart's own mouse
''' events, the items of the menu the right click builds are clicked, and a timer answers the modal
''' dialogs they open.
''' </summary>
Public MustInherit Class ChartTestBase
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random temporary folder, so settings written by one test are
    ''' not seen by another.
    ''' </summary>
    Protected ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Message box texts in the order Answer met them; an empty list shows that no message was
    ''' raised.
    ''' </summary>
    Protected ReadOnly _messages As New List(Of String)
    Friend _form As MainForm

    Public Sub New()
        Directory.CreateDirectory(_dir)
        ' Points the per-user configuration folder at the temporary folder, so settings the
        ' program reads or writes stay out of the user's own.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _dir)
        ' The file dialogs start on the desktop folder, which must exist.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", _dir)
    End Sub

    ''' <summary>
    ''' Only the form is released; the temporary folder is left on disk.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _form IsNot Nothing Then _form.Dispose()
    End Sub

    ''' <summary>What Global.main does once the licence check has passed.</summary>
    Protected Sub Start(ParamArray ids() As LicenseCheck.CompanyIdentification)
        ' The id list is rebuilt from scratch, so ids added by an earlier test do not carry over,
        ' and the first id is present in every test.
        [Global]._companyIds.Clear()
        [Global]._companyIds.Add(LicenseCheck.CompanyIdentification.Gartelor)
        [Global]._companyIds.AddRange(ids)
        ' Preferences and the run collection are shared static state, reset here so a previous
        ' test's changes do not leak in.
        [Global]._preferences = New Preferences(False)
        [Global]._runCollection = Nothing
        ' A second Start in the same test first releases the earlier form.
        If _form IsNot Nothing Then _form.Dispose()
        FindAllOpenAndEvaluateItems()
        ' A fixed size keeps the pixel positions of scale values the same from run to run.
        _form = New MainForm(Screen.PrimaryScreen) With {.Size = New Size(1200, 900)}
        _form.Show()
        _form.LoadFile(Path.Combine(AppContext.BaseDirectory, "data", "project.ltv"))
    End Sub

    Protected ReadOnly Property Chart As ZedGraphControl
        Get
            ' Returns the live control, so zoom and object changes are visible at once through its
            ' GraphPane.
            Return DirectCast(GetType(MainForm).GetProperty("_chart", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_form), ZedGraphControl)
        End Get
    End Property

    Protected Shared Function Field(Of T)(owner As Object, name As String) As T
        ' Looks up an instance field on the owner's runtime type; a wrong name makes GetValue fail
        ' on Nothing, and a wrong T makes DirectCast throw.
        Return DirectCast(owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(owner), T)
    End Function

    ''' <summary>The chart pixel of a point in scale values.</summary>
    Protected Function Pixel(x As Double, y As Double) As PointF
        ' The transform uses the axis ranges as they are now, so a pixel taken before a zoom
        ' points somewhere else after it.
        Return Chart.GraphPane.GeneralTransform(x, y, CoordType.AxisXYScale)
    End Function

    ''' <summary>Raises the chart's OnMouseDown, OnMouseMove or OnMouseUp at the pixel.</summary>
    Protected Sub Mouse(name As String, button As MouseButtons, p As PointF)
        ' Control's protected On... methods are overridden by the chart, so its own zoom, drag and
        ' menu logic runs; CInt rounds the coordinates to whole pixels.
        GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Chart, {New MouseEventArgs(button, 1, CInt(p.X), CInt(p.Y), 0)})
    End Sub

    Protected Sub Drag(from As PointF, [to] As PointF)
        ' A single move between press and release is enough for a zoom rectangle or a cursor drag
        ' to end at the target.
        Mouse("OnMouseDown", MouseButtons.Left, from)
        Mouse("OnMouseMove", MouseButtons.Left, [to])
        Mouse("OnMouseUp", MouseButtons.Left, [to])
    End Sub

    ''' <summary>Right click at the pixel: the items of the context menu it builds.</summary>
    Protected Function Menu(p As PointF) As ToolStripItem()
        Mouse("OnMouseDown", MouseButtons.Right, p)
        Mouse("OnMouseUp", MouseButtons.Right, p)
        ' The cursor is put on the same point so that any code reading the screen mouse position
        ' while the menu opens sees the clicked point.
        Cursor.Position = Chart.PointToScreen(Point.Round(p))
        ' Showing the strip raises its opening logic, which fills Items for the clicked spot; the
        ' items are copied to an array before Close.
        Chart.ContextMenuStrip.Show(Chart, Point.Round(p))
        Dim items = Chart.ContextMenuStrip.Items.Cast(Of ToolStripItem).ToArray()
        Chart.ContextMenuStrip.Close()
        Return items
    End Function

    ''' <summary>Right click at the pixel, then the item with that caption.</summary>
    Protected Sub Choose(p As PointF, text As String, ParamArray answers() As Object)
        ' First throws if no item has exactly this caption, including its & mnemonic.
        Dim item As ToolStripItem = Menu(p).First(Function(i) i.Text = text)
        ' The click goes through Answer, so any dialog its handler opens is answered.
        Answer(AddressOf item.PerformClick, answers)
    End Sub

    ''' <summary>
    ''' Runs the action. Each modal dialog it opens takes the next answer: a file dialog gets the
    ''' path typed in, a message box has its text kept in _messages and the named button clicked, an
    ''' Action gets the dialog (dialogs it opens need an Answer of their own). Without answers left,
    ''' "Cancel".
    ''' </summary>
    Protected Sub Answer(action As Action, ParamArray answers() As Object)
        ' Answers are used in order, one for each new dialog.
        Dim queue As New Queue(Of Object)(answers)
        ' Dialogs already answered, so one still visible on the next tick is not answered twice.
        Dim answered As New List(Of Form)
        ' True while an Action(Of Form) runs inside a tick; dialogs opened meanwhile must not take
        ' queued answers.
        Dim busy As Boolean
        ' A Windows Forms timer ticks on the UI thread through the message loop a modal dialog
        ' runs, which is how ticks arrive while action() is blocked.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                answered.RemoveAll(Function(f) Not f.Visible)
                ' The last visible modal form is the innermost dialog, the one awaiting input.
                Dim dialog As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                If dialog Is Nothing OrElse answered.Contains(dialog) Then Return
                ' A non-public msgbox_text field marks the form as a message box; for any other
                ' form it is Nothing.
                Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                ' While an Action runs, only a message box it raises is answered (kept, first button)
                If busy AndAlso text Is Nothing Then Return
                answered.Add(dialog)
                Dim answer As Object = If(queue.Count > 0 AndAlso Not busy, queue.Dequeue(), "Cancel")
                If text IsNot Nothing Then _messages.Add(CStr(text.GetValue(dialog)))
                ' The handler works the dialog itself, so the tick returns without clicking any
                ' button.
                If TypeOf answer Is Action(Of Form) Then
                    busy = True
                    Try
                        ' An exception thrown by the handler leaves the tick, but busy is reset
                        ' first.
                        DirectCast(answer, Action(Of Form))(dialog)
                    Finally
                        busy = False
                    End Try
                    Return
                End If
                Dim buttons = dialog.Controls.OfType(Of Button)()
                ' A drop-down style combo box marks a file dialog's file name box.
                Dim fileName As ComboBox = dialog.Controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                ' A file dialog with a path typed in is confirmed with Open or Save; "Cancel"
                ' takes the button branch instead.
                If fileName IsNot Nothing AndAlso CStr(answer) <> "Cancel" Then
                    fileName.Text = CStr(answer)
                    buttons.First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
                Else
                    ' An unknown caption falls back to the dialog's first button.
                    If Not buttons.Any(Function(b) b.Text = CStr(answer)) Then answer = buttons.First().Text
                    buttons.First(Function(b) b.Text = CStr(answer)).PerformClick()
                End If
            End Sub
        timer.Start()
        ' The timer runs only while the action runs; disposing it afterwards also stops it.
        action()
        timer.Dispose()
    End Sub

    Protected Shared Function CurrentRun() As Run
        Return [Global]._runCollection.CurrentRun
    End Function
End Class

Public Class ChartEditingTests
    Inherits ChartTestBase

    <Fact>
    Public Sub DragZoomsDoubleClickStepsBackUnZoomAndZoomToExtents()
        Start()
        Dim pane As GraphPane = Chart.GraphPane
        ' Dragging the box (5, 4) to (25, 1) zooms to it; the ranges allow for pixel rounding.
        Drag(Pixel(5, 4), Pixel(25, 1))
        Assert.InRange(pane.XAxis.Scale.Min, 4.8, 5.2)
        Assert.InRange(pane.YAxis.Scale.Max, 3.9, 4.1)
        ' A second zoom is stacked on the first, one ZoomStack entry per zoom.
        Drag(Pixel(10, 3), Pixel(20, 2))
        Assert.Equal(2, pane.ZoomStack.Count)

        ' A double click pops one level and restores the first zoom's x minimum of about 5.
        GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Chart, {EventArgs.Empty})
        Assert.Equal(1, pane.ZoomStack.Count)
        Assert.InRange(pane.XAxis.Scale.Min, 4.8, 5.2)

        ' The pixel is taken at the zoomed scale; Un-Zoom clears the whole stack.
        Choose(Pixel(15, 2), "Un-Zoom")
        Assert.False(pane.IsZoomed)
        Drag(Pixel(5, 4), Pixel(25, 1))
        Choose(Pixel(15, 2), "&Zoom to extents")
        Assert.False(pane.IsZoomed)
        ' After Zoom to extents the x axis starts at the data's minimum, 0 here.
        Assert.Equal(0, pane.XAxis.Scale.Min)
    End Sub

    <Fact>
    Public Sub AxisSettingsFromARightClickOnTheAxisSetAndLockTheScale()
        Start()
        Dim yAxis As PointF = Pixel(0, 2.5)
        ' Ten pixels left of the y axis lands on its labels, where the menu offers axis settings.
        yAxis.X -= 10
        Choose(yAxis, "&Axis settings",
               New Action(Of Form)(Sub(d)
                                       Dim axisForm = DirectCast(d, ChartAxisForm)
                                       axisForm._yMaxTextBox.Text = "10"
                                       axisForm._yLockScaleCheckBox.Checked = True
                                       axisForm._yLogCheckBox.Checked = True
                                       axisForm._axisWidthTextBox.Text = "3"
                                       axisForm._okButton.PerformClick()
                                   End Sub))
        Assert.Equal(10, Chart.GraphPane.YAxis.Scale.Max)
        Assert.True(CurrentRun().AxisInfo.YAxisInfo.LockScale)
        Assert.Equal(ZedGraph.AxisType.Log, Chart.GraphPane.YAxis.Type)
        Assert.Equal(3, Chart.GraphPane.YAxis.MajorTic.PenWidth)
        ' The undo caption shows that the change was recorded as one undoable step.
        Assert.Equal("&Undo 'Edit axis settings'", _form._undoMenuItem.Text)
    End Sub

    <Fact>
    Public Sub FontSettingsFromARightClickOnTheAxisChangeTheTitle()
        Start()
        Dim xAxis As PointF = Pixel(15, 0)
        ' Ten pixels below the x axis lands on its labels.
        xAxis.Y += 10
        Choose(xAxis, "&Font settings",
               New Action(Of Form)(Sub(d)
                                       Dim title As Control = DirectCast(d, ChartFontsForm)._titleFontColorSelector
                                       ' Find searches nested controls by name; index 0 throws if
                                       ' the box is missing.
                                       title.Controls.Find("_angleTextBox", True)(0).Text = "10"
                                       DirectCast(d, ChartFontsForm)._okButton.PerformClick()
                                   End Sub))
        Assert.Equal(10, Chart.GraphPane.Title.FontSpec.Angle)
        Assert.Equal(10, CurrentRun().ChartFonts.TitleFont.Angle)
    End Sub

    <Fact>
    Public Sub TextBoxIsAddedAtTheClickedPointEditedAndRemoved()
        Start()
        ' The loaded project may already have text boxes, so the count is taken first.
        Dim count As Integer = CurrentRun().TextBoxes.Count
        Choose(Pixel(25, 1), "Add &textbox",
               New Action(Of Form)(Sub(d)
                                       DirectCast(d, CreateTextForm)._textTextBox.Text = "Note"
                                       DirectCast(d, CreateTextForm)._okButton.PerformClick()
                                   End Sub))
        Dim box As ChartTextBox = CurrentRun().TextBoxes.Cast(Of ChartTextBox).Last()
        Assert.Equal(count + 1, CurrentRun().TextBoxes.Count)
        Assert.Equal("Note", box.Text)
        ' The box is stored in scale values at the clicked point.
        Assert.InRange(box.X, 24.8, 25.2)
        Assert.InRange(box.Y, 0.95, 1.05)

        ' The text stands above and right of its point
        Dim onText As PointF = Pixel(25, 1)
        onText.X += 8
        ' Eight pixels right and six up, since screen y grows downward, lands on the text.
        onText.Y -= 6
        Choose(onText, "Edit &textbox",
               New Action(Of Form)(Sub(d)
                                       DirectCast(d, CreateTextForm)._textTextBox.Text = "Edited"
                                       DirectCast(d, CreateTextForm)._okButton.PerformClick()
                                   End Sub))
        Assert.Contains(Chart.GraphPane.GraphObjList, Function(o) TypeOf o Is TextObj AndAlso DirectCast(o, TextObj).Text = "Edited")
        Assert.Equal(count + 1, CurrentRun().TextBoxes.Count)

        ' Remove opens no dialog, so no answer is given.
        Choose(onText, "Remove &textbox")
        Assert.Equal(count, CurrentRun().TextBoxes.Count)
        Assert.DoesNotContain(Chart.GraphPane.GraphObjList, Function(o) TypeOf o Is TextObj AndAlso DirectCast(o, TextObj).Text = "Edited")
    End Sub

    <Fact>
    Public Sub RemovingTheSavedTextBoxLeavesTheProjectToBeSaved()
        Start()
        Assert.False([Global]._runCollection.IsDirty)
        ' The "Start" text of project.ltv, at (12, 3)
        Dim onText As PointF = Pixel(12, 3)
        onText.X += 8
        onText.Y -= 6
        Choose(onText, "Remove &textbox")
        ' An empty list after one removal means the loaded run held just that text box.
        Assert.Empty(CurrentRun().TextBoxes)
        Assert.True([Global]._runCollection.IsDirty)
    End Sub

    <Fact>
    Public Sub ArrowIsAddedWithATenthOfTheSpanEditedAndRemoved()
        Start()
        Dim count As Integer = CurrentRun().Arrows.Count
        Choose(Pixel(25, 1), "Add &line/arrow", New Action(Of Form)(Sub(d) DirectCast(d, CreateArrowForm)._okButton.PerformClick()))
        Dim arrow As ChartArrow = CurrentRun().Arrows.Cast(Of ChartArrow).Last()
        Assert.Equal(count + 1, CurrentRun().Arrows.Count)
        ' It points at the clicked point, its tail a tenth of each axis span away
        Assert.InRange(arrow.EndX, 24.8, 25.2)
        ' A tenth of each axis span: the tail lies about 3.5 units right of and 0.5 above the
        ' head.
        Assert.InRange(arrow.StartX - arrow.EndX, 3.4, 3.6)
        Assert.InRange(arrow.StartY - arrow.EndY, 0.45, 0.55)

        ' The midpoint in scale values lies on the line itself, where the arrow's menu appears.
        Dim middle As PointF = Pixel((arrow.StartX + arrow.EndX) / 2, (arrow.StartY + arrow.EndY) / 2)
        Choose(middle, "Edit &line/arrow",
               New Action(Of Form)(Sub(d)
                                       DirectCast(d, CreateArrowForm)._lineWidthTextBox.Text = "3"
                                       DirectCast(d, CreateArrowForm)._okButton.PerformClick()
                                   End Sub))
        Assert.Equal(3, CurrentRun().Arrows.Cast(Of ChartArrow).Last().LineWidth)

        Choose(middle, "Remove &line/arrow")
        Assert.Equal(count, CurrentRun().Arrows.Count)
    End Sub

    <Fact>
    Public Sub CursorDragMovesItsLabelAndTheIntervalStart()
        Start()
        _form._toolsTabControl.SelectedTab = _form._curveIntervalsTab
        ' The object read here is the one the chart draws, so its Location changes with the drag.
        Dim cursor As LineObj = Field(Of LineObj)(_form, "_cursor1")
        Dim x As Double = cursor.Location.X
        ' Dragging along y = 2 from the cursor's x moves it 5 scale units right.
        Drag(Pixel(x, 2), Pixel(x + 5, 2))
        Assert.InRange(cursor.Location.X, x + 4.8, x + 5.2)
        Assert.Equal(cursor.Location.X, Field(Of TextObj)(_form, "_cursor1Name").Location.X)
        ' The start box holds the new x formatted with the preference's number format.
        Assert.Equal(cursor.Location.X.ToString([Global]._preferences.NumberFormat), _form._intervalStartTextBox.Text)
    End Sub

    <Fact>
    Public Sub LegendPositionMovesTheLegend()
        Start()
        ' Choosing a position checks its item and unchecks the others.
        _form._legendLeftMenuItem.PerformClick()
        Assert.Equal(LegendPos.Left, Chart.GraphPane.Legend.Position)
        Assert.True(_form._legendLeftMenuItem.Checked)
        Assert.False(_form._legendTopMenuItem.Checked)
    End Sub
End Class
