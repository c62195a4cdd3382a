''' <summary>
''' Edits a chart's title, axis, axis label and legend fonts in a modal dialog, working on a clone
''' of the caller's ChartFontInfo. ShowDialog clones the input, PopulateControls loads each font
''' into its FontColorSelector, and only when the result is OK does CollectData read the selectors
''' back into the clone and hand it to the caller through the ByRef parameter. On Cancel the
''' caller's object and variable stay untouched. The copy-to-preferences button asks for
''' confirmation, then collects the current selector values and stores a further clone in
''' _preferences before calling Save, whatever button closes the dialog later.
''' </summary>
Public Class ChartFontsForm
    Private _chartFontInfo As ChartFontInfo

    Public Sub New()
        InitializeComponent()
        Initialize()
    End Sub

    ''' <summary>
    ''' Retrieves options from user
    ''' </summary>
    ''' <param name="owner">Parent form.</param>
    ''' <param name="chartFontInfo">On input has the current options and copied with user
    ''' supplied data on output</param>
    ''' <returns>DialogResult</returns>
    Public Overloads Function ShowDialog(ByVal owner As Form, ByRef chartFontInfo As ChartFontInfo) As DialogResult
        ' Working on a clone keeps the caller's object unchanged until OK.
        _chartFontInfo = DirectCast(chartFontInfo.Clone, ChartFontInfo)
        PopulateControls()
        ShowDialog(owner)
        If DialogResult = Windows.Forms.DialogResult.OK Then
            CollectData()
            ' Only the caller's variable is repointed; other references to the old ChartFontInfo
            ' still see the old fonts.
            chartFontInfo = _chartFontInfo
        End If
        Return DialogResult
    End Function
    ''' <summary>
    ''' Empty; called once from the constructor after InitializeComponent.
    ''' </summary>
    Private Sub Initialize()
    End Sub
    Private Sub CollectData()
        _chartFontInfo.TitleFont = _titleFontColorSelector.FontInfo
        _chartFontInfo.XAxisLabelFont = _xAxisLabelFontColorSelector.FontInfo
        _chartFontInfo.XAxisFont = _xAxisFontColorSelector.FontInfo
        _chartFontInfo.YAxisLabelFont = _yAxisLabelFontColorSelector.FontInfo
        _chartFontInfo.YAxisFont = _yAxisFontColorSelector.FontInfo
        _chartFontInfo.LegendFont = _legendFontColorSelector.FontInfo
    End Sub
    Private Sub PopulateControls()
        _titleFontColorSelector.FontInfo = _chartFontInfo.TitleFont
        _xAxisLabelFontColorSelector.FontInfo = _chartFontInfo.XAxisLabelFont
        _xAxisFontColorSelector.FontInfo = _chartFontInfo.XAxisFont
        _yAxisLabelFontColorSelector.FontInfo = _chartFontInfo.YAxisLabelFont
        _yAxisFontColorSelector.FontInfo = _chartFontInfo.YAxisFont
        _legendFontColorSelector.FontInfo = _chartFontInfo.LegendFont
    End Sub

    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Try
            DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        Try
            DialogResult = Windows.Forms.DialogResult.Cancel
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _copyToPreferencesButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _copyToPreferencesButton.Click
        Try
            ' Nothing is collected or saved unless the user confirms with OK.
            If (MsgBox("This will overwrite the current font preferences.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Information, "TraceDrawer") = MsgBoxResult.Ok) Then
                CollectData()
                ' The clone keeps later edits in this dialog from changing the stored preferences.
                _preferences.ChartFontInfo = DirectCast(_chartFontInfo.Clone, ChartFontInfo)
                _preferences.Save()
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

End Class
