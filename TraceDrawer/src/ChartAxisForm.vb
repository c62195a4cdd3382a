Imports System.Windows.Forms

''' <summary>
''' Modal editor for a chart's X and Y axis settings. ShowDialog clones the caller's ChartAxisInfo,
''' PopulateControls fills the controls from that clone and the live chart, and the OK button runs
''' VerifyInput and then SaveSettings before closing. The caller's reference is replaced only when
''' the result is OK.
''' </summary>
Public Class ChartAxisForm

    ''' <summary>
    ''' Working copy that the controls read from and write to. It is handed back to the caller on OK
    ''' and cloned into the preferences by the copy button.
    ''' </summary>
    Private _chartAxisInfo As ChartAxisInfo
    ''' <summary>
    ''' While True, the min/max TextChanged handlers return at once, so filling the boxes in code
    ''' does not trigger the live numeric checks.
    ''' </summary>
    Private _initializing As Boolean

    Public Sub New()

        ' The flag is set before InitializeComponent because the designer assigns Text to the
        ' min/max boxes, which raises TextChanged.
        _initializing = True

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        _initializing = False

    End Sub

    ''' <summary>
    ''' Shadows the base ShowDialog so that it also takes the axis settings ByRef and the chart
    ''' whose current scale seeds the non-locked limits. It blocks until the dialog closes.
    ''' </summary>
    Public Shadows Function ShowDialog(ByVal parentForm As Form, ByRef chartAxisInfo As ChartAxisInfo, ByVal chart As ZedGraph.ZedGraphControl) As DialogResult

        ' Raised again because PopulateControls rewrites every text box.
        _initializing = True

        ' store the owner form
        Owner = parentForm

        ' save a copy of the incoming values
        _chartAxisInfo = CType(chartAxisInfo.Clone, ChartAxisInfo)

        ' The clone must exist before this call, since PopulateControls reads it and also writes
        ' auto tick distances into it.
        PopulateControls(chart)

        _initializing = False

        MyBase.ShowDialog(parentForm)

        If DialogResult = Windows.Forms.DialogResult.OK Then
            ' Only on OK does the caller's variable receive the edited copy. On Cancel it keeps
            ' the object it passed in.
            chartAxisInfo = _chartAxisInfo
        End If

        Return Me.DialogResult

    End Function

    ''' <summary>
    ''' The line width and top/right flag are read only from XAxisInfo. SaveSettings writes the same
    ''' value to both axes, so X is taken as the source.
    ''' </summary>
    Private Sub PopulateControls(ByVal chart As ZedGraph.ZedGraphControl)

        _showRightTopAxisCheckBox.Checked = _chartAxisInfo.XAxisInfo.ShowTopRightAxises
        _axisWidthTextBox.Text = _chartAxisInfo.XAxisInfo.AxisLineWidht.ToString

        ' ------------------------------------------------------------------------------------------------ x plot limits

        _xLockScaleCheckBox.Checked = _chartAxisInfo.XAxisInfo.LockScale

        ' A locked axis shows its stored limits. An unlocked one shows whatever range the chart is
        ' currently displaying, so saving an unlocked axis stores the chart's present range.
        If _chartAxisInfo.XAxisInfo.LockScale Then
            ' The X limits use the scientific format and the Y limits the plain format.
            _xMinTextBox.Text = _chartAxisInfo.XAxisInfo.AxisMin.ToString(_preferences.NumberFormatScientific)
            _xMaxTextBox.Text = _chartAxisInfo.XAxisInfo.AxisMax.ToString(_preferences.NumberFormatScientific)
        Else
            _xMinTextBox.Text = chart.GraphPane.XAxis.Scale.Min.ToString(_preferences.NumberFormatScientific)
            _xMaxTextBox.Text = chart.GraphPane.XAxis.Scale.Max.ToString(_preferences.NumberFormatScientific)
        End If

        _xLogCheckBox.Checked = _chartAxisInfo.XAxisInfo.LogScale

        ' ------------------------------------------------------------------------------------------------ x major tick stuff

        ' case where major tick distance was auto set by zedgraph control
        If _chartAxisInfo.XAxisInfo.MajorTickInfo.AutoDistance Then
            ' With automatic spacing, the chart's computed major step is copied in so the tick
            ' control shows the step actually drawn instead of a stale stored value.
            _chartAxisInfo.XAxisInfo.MajorTickInfo.Distance = chart.GraphPane.XAxis.Scale.MajorStep
        End If
        ' The tick control receives the tick info after the distance is filled in, so it displays
        ' the updated value.
        _xMajorChartTickControl.TickInfo = _chartAxisInfo.XAxisInfo.MajorTickInfo

        ' case where minor tick distance was auto set by zedgraph control
        If _chartAxisInfo.XAxisInfo.MinorTickInfo.AutoDistance Then
            _chartAxisInfo.XAxisInfo.MinorTickInfo.Distance = chart.GraphPane.XAxis.Scale.MinorStep
        End If
        _xMinorChartTickControl.TickInfo = _chartAxisInfo.XAxisInfo.MinorTickInfo

        ' ------------------------------------------------------------------------------------------------ y plot limits

        _yLockScaleCheckBox.Checked = _chartAxisInfo.YAxisInfo.LockScale

        ' Same locked/unlocked rule as the X axis.
        If _chartAxisInfo.YAxisInfo.LockScale Then
            _yMinTextBox.Text = _chartAxisInfo.YAxisInfo.AxisMin.ToString(_preferences.NumberFormat)
            _yMaxTextBox.Text = _chartAxisInfo.YAxisInfo.AxisMax.ToString(_preferences.NumberFormat)
        Else
            _yMinTextBox.Text = chart.GraphPane.YAxis.Scale.Min.ToString(_preferences.NumberFormat)
            _yMaxTextBox.Text = chart.GraphPane.YAxis.Scale.Max.ToString(_preferences.NumberFormat)
        End If

        _yLogCheckBox.Checked = _chartAxisInfo.YAxisInfo.LogScale

        ' ------------------------------------------------------------------------------------------------ y major tick stuff

        ' case where major tick distance was auto set by zedgraph control
        If _chartAxisInfo.YAxisInfo.MajorTickInfo.AutoDistance Then
            ' Same as the X axis: the chart's computed step replaces the stored distance when
            ' spacing is automatic.
            _chartAxisInfo.YAxisInfo.MajorTickInfo.Distance = chart.GraphPane.YAxis.Scale.MajorStep
        End If
        _yMajorChartTickControl.TickInfo = _chartAxisInfo.YAxisInfo.MajorTickInfo

        ' case where minor tick distance was auto set by zedgraph control
        If _chartAxisInfo.YAxisInfo.MinorTickInfo.AutoDistance Then
            _chartAxisInfo.YAxisInfo.MinorTickInfo.Distance = chart.GraphPane.YAxis.Scale.MinorStep
        End If
        _yMinorChartTickControl.TickInfo = _chartAxisInfo.YAxisInfo.MinorTickInfo

    End Sub

    ''' <summary>
    ''' Copies every control back into _chartAxisInfo. Callers run VerifyInput first, because
    ''' StringToInteger and StringToDouble are fed the raw text.
    ''' </summary>
    Private Sub SaveSettings()

        ' One text box serves both axes, so X and Y always end up with equal line widths.
        _chartAxisInfo.XAxisInfo.AxisLineWidht = StringToInteger(_axisWidthTextBox.Text)
        _chartAxisInfo.YAxisInfo.AxisLineWidht = StringToInteger(_axisWidthTextBox.Text)

        ' Likewise one check box drives both axes.
        _chartAxisInfo.XAxisInfo.ShowTopRightAxises = _showRightTopAxisCheckBox.Checked
        _chartAxisInfo.YAxisInfo.ShowTopRightAxises = _showRightTopAxisCheckBox.Checked

        _chartAxisInfo.XAxisInfo.LockScale = _xLockScaleCheckBox.Checked
        _chartAxisInfo.XAxisInfo.AxisMin = StringToDouble(_xMinTextBox.Text)
        _chartAxisInfo.XAxisInfo.AxisMax = StringToDouble(_xMaxTextBox.Text)
        _chartAxisInfo.XAxisInfo.LogScale = _xLogCheckBox.Checked
        ' The tick infos are taken back from the controls, which carry any edits the user made
        ' there.
        _chartAxisInfo.XAxisInfo.MajorTickInfo = _xMajorChartTickControl.TickInfo
        _chartAxisInfo.XAxisInfo.MinorTickInfo = _xMinorChartTickControl.TickInfo

        _chartAxisInfo.YAxisInfo.LockScale = _yLockScaleCheckBox.Checked
        _chartAxisInfo.YAxisInfo.AxisMin = StringToDouble(_yMinTextBox.Text)
        _chartAxisInfo.YAxisInfo.AxisMax = StringToDouble(_yMaxTextBox.Text)
        _chartAxisInfo.YAxisInfo.LogScale = _yLogCheckBox.Checked
        _chartAxisInfo.YAxisInfo.MajorTickInfo = _yMajorChartTickControl.TickInfo
        _chartAxisInfo.YAxisInfo.MinorTickInfo = _yMinorChartTickControl.TickInfo

    End Sub

    ''' <summary>
    ''' Runs every check without stopping early, so invalidControl ends up as the last failing
    ''' control in the order x min, x max, y min, y max, width, then the tick controls. For example,
    ''' if x min and y max are both bad, y max gets focus.
    ''' </summary>
    Private Function VerifyInput(ByRef invalidControl As Control) As Boolean

        Dim ret As Boolean = True

        ' Default wording for the message. It changes to "integer" only when the width check
        ' fails.
        Dim dataType As String = "number"
        Dim number As Double

        ' verify x min
        If _xMinTextBox.Text = "" OrElse Not CheckNumericInput(_xMinTextBox, number) Then
            _xMinTextBox.SelectAll()
            invalidControl = _xMinTextBox
            ret = False
        End If

        ' verify x max 
        If _xMaxTextBox.Text = "" OrElse Not CheckNumericInput(_xMaxTextBox, number) Then
            _xMaxTextBox.SelectAll()
            invalidControl = _xMaxTextBox
            ret = False
        End If

        ' verify y min
        If _yMinTextBox.Text = "" OrElse Not CheckNumericInput(_yMinTextBox, number) Then
            _yMinTextBox.SelectAll()
            invalidControl = _yMinTextBox
            ret = False
        End If

        ' verify y max
        If _yMaxTextBox.Text = "" OrElse Not CheckNumericInput(_yMaxTextBox, number) Then
            _yMaxTextBox.SelectAll()
            invalidControl = _yMaxTextBox
            ret = False
        End If

        ' --------------------------------------------------------------------- c checks
        ' used to check and the pass by reference functions below
        '    the int will automatically force a decimal to an integer and thus cause problems
        Dim tempInt As Integer
        Dim nonZero As Boolean
        Dim positive As Boolean
        Dim [integer] As Boolean

        ' verify axis width
        If Not StringToInteger(_axisWidthTextBox.Text, tempInt) OrElse tempInt <= 0 Then
            _axisWidthTextBox.SelectAll()
            invalidControl = _axisWidthTextBox
            ret = False
            ' These flags are set only on a width failure, and they select the message wording
            ' below.
            nonZero = True
            positive = True
            [integer] = True
        End If
        ' --------------------------------------------------------------------- end c check

        ' verify X major ticks
        If Not _xMajorChartTickControl.ValidInput(positive, nonZero) Then
            invalidControl = _xMajorChartTickControl
            ret = False
        End If

        ' verify X minor ticks
        If Not _xMinorChartTickControl.ValidInput(positive, nonZero) Then
            invalidControl = _xMinorChartTickControl
            ret = False
        End If

        ' verify Y major ticks
        If Not _yMajorChartTickControl.ValidInput(positive, nonZero) Then
            invalidControl = _yMajorChartTickControl
            ret = False
        End If

        ' verify Y minor ticks
        If Not _yMinorChartTickControl.ValidInput(positive, nonZero) Then
            invalidControl = _yMinorChartTickControl
            ret = False
        End If

        If Not ret Then

            invalidControl.Focus()

            If [integer] Then dataType = "integer"

            ' Example: a width of "0" sets all three flags and gives "Input must be a positive
            ' non-zero integer".
            If positive AndAlso nonZero Then
                MsgBox("Input must be a positive non-zero " + dataType, MsgBoxStyle.Information, "TraceDrawer")
            ElseIf positive Then
                MsgBox("Input must be a positive " + dataType, MsgBoxStyle.Information, "TraceDrawer")
            ElseIf nonZero Then
                MsgBox("Input must be a non-zero " + dataType, MsgBoxStyle.Information, "TraceDrawer")
            Else
                MsgBox("Input must be an " + dataType, MsgBoxStyle.Information, "TraceDrawer")
            End If

            Return False

        Else

            Return ret

        End If

    End Function

    ''' <summary>
    ''' Live check on each edit, skipped while the form fills itself. Exceptions go to OnException
    ''' instead of escaping the event.
    ''' </summary>
    Private Sub _xMinTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _xMinTextBox.TextChanged

        Try

            If _initializing Then Return

            Dim number As Double
            CheckNumericInput(_xMinTextBox, number)

        Catch ex As Exception

            OnException(ex)

        End Try

    End Sub

    Private Sub _xMaxTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _xMaxTextBox.TextChanged

        Try

            If _initializing Then Return

            Dim number As Double
            CheckNumericInput(_xMaxTextBox, number)

        Catch ex As Exception

            OnException(ex)

        End Try

    End Sub

    Private Sub _yMinTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _yMinTextBox.TextChanged

        Try

            If _initializing Then Return

            Dim number As Double
            CheckNumericInput(_yMinTextBox, number)

        Catch ex As Exception

            OnException(ex)

        End Try

    End Sub

    Private Sub _yMaxTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _yMaxTextBox.TextChanged

        Try

            If _initializing Then Return

            Dim number As Double
            CheckNumericInput(_yMaxTextBox, number)

        Catch ex As Exception

            OnException(ex)

        End Try

    End Sub

    Private Sub _axisWidthTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _axisWidthTextBox.TextChanged
        Try

            ' Runs on every change, including the designer assignment in InitializeComponent.
            CheckIntegerInput(_axisWidthTextBox, 0)

        Catch ex As Exception

            OnException(ex)

        End Try
    End Sub

    Private Sub _okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _okButton.Click

        ' Placeholder so the variable is never Nothing. VerifyInput assigns the failing control
        ' whenever it returns False.
        Dim invalidControl As New Control

        Try

            If Not VerifyInput(invalidControl) Then

                invalidControl.Focus()
                Return

            End If

            ' Settings are written only after all fields pass.
            SaveSettings()

            ' Setting DialogResult closes the modal dialog, and ShowDialog then returns the edited
            ' copy to the caller.
            DialogResult = DialogResult.OK

        Catch ex As Exception

            OnException(ex)

        End Try

    End Sub

    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click

        Try

            ' used in the show dialog to determine the result of the dialog
            DialogResult = DialogResult.Cancel

        Catch ex As Exception

            OnException(ex)

        End Try

    End Sub

    Private Sub _copyToPreferencesButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _copyToPreferencesButton.Click

        Dim invalidControl As New Control

        Try

            ' Nothing happens unless the user confirms the overwrite.
            If MsgBox("This will overwrite the current axis preferences.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Information, "TraceDrawer") = MsgBoxResult.Ok Then

                If Not VerifyInput(invalidControl) Then

                    invalidControl.Focus()

                    Return

                End If

                ' This also updates _chartAxisInfo, but the dialog stays open, and the caller
                ' still receives it only on OK.
                SaveSettings()

                ' A clone is stored, so the preferences hold a different instance from the one the
                ' dialog keeps editing.
                _preferences.ChartAxisInfo = CType(_chartAxisInfo.Clone, ChartAxisInfo)
                ' The new defaults are persisted immediately, independent of whether the dialog
                ' later ends with OK or Cancel.
                _preferences.Save()

            End If

        Catch ex As Exception

            OnException(ex)

        End Try

    End Sub

    Private Sub ChartAxisFormORG_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

    End Sub
End Class
