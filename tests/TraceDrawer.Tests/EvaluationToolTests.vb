Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports rmathif
Imports Xunit

''' <summary>
''' Runs the evaluation tools on curves simulated with known constants: the item is created through
''' Tools › Add evaluation…, the tool's own tab page buttons run the fit, and a timer answers the
''' modal dialogs they open.
''' </summary>
Public Class EvaluationToolTests
    Inherits TestStart

    ''' <summary>
    ''' A run of curves simulated by RMath: 100 s baseline, ligand from 100 s to 1100 s, retention
    ''' to 2100 s, one point every 20 s; each curve gets its concentration as LigandConcentration.
    ''' </summary>
    Private Function AddSimulatedRun(target As RMath.targetfcn, args As FitArgument(), ParamArray concentrations() As Double) As Run
        Dim curves As New ArrayList
        For Each c As Double In concentrations
            Dim xyc As New CurveXYC
            For t As Double = 0 To 2100 Step 20
                ' The point just before each change that the fit adds too (Kinetics.CreateFitCurves).
                If t = 100 OrElse t = 1100 Then xyc.Add(t - 0.02, 0, If(t = 100, 0, c))
                xyc.Add(t, 0, If(t >= 100 AndAlso t < 1100, c, 0))
            Next
            curves.Add(xyc)
        Next
        Assert.True(New RMath("").SimulateCurves(args, curves, target))
        Dim run As New Run("Sim", True, [Global]._preferences.ChartFontInfoClone, [Global]._preferences.ChartAxisInfoClone)
        run.DisplayName = "Sim"
        run.XAxisUnit = Run.XAxisUnits.Seconds
        For i As Integer = 0 To curves.Count - 1
            Dim curve As New Curve("C" & i, "", run.ID, Drawing.Color.Blue)
            Dim xyc As CurveXYC = DirectCast(curves(i), CurveXYC)
            Dim kept = Enumerable.Range(0, xyc.x.Length).Where(Function(j) xyc.x(j) Mod 20 = 0).ToArray()
            curve.AppendDataRange(kept.Select(Function(j) xyc.x(j)).ToArray(), kept.Select(Function(j) xyc.y(j)).ToArray())
            curve.LigandConcentration = concentrations(i)
            run.AddCurve(curve)
        Next
        GetType(MainForm).GetMethod("AddRunListToCollection", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, {New ArrayList From {run}})
        Return run
    End Function

    Private Shared Function Local(name As String, count As Integer, value As Double) As FitArgument
        Return New FitArgument(name, FitArgument.FitArgumentType.Local, Enumerable.Repeat(value, count).ToArray(), name = "BI")
    End Function

    ''' <summary>
    ''' Kinetics tab, concentrations step: a change at 100 s taking each curve's own concentration
    ''' ("Use curve property concentrations") and back to zero at 1100 s, then Next.
    ''' </summary>
    Private Sub EnterChanges(page As KineticsTabPageForm)
        page._timeTextBox.Text = "100"
        page._concentrationTextBox.Text = "1"
        Click(page._addConcButton)
        page._concentrationListView.Items(1).Selected = True
        page._enterCurveConMenuItem.PerformClick()
        page._timeTextBox.Text = "1100"
        page._concentrationTextBox.Text = "0"
        Click(page._addConcButton)
        Click(page._nextButton)
    End Sub

    Private Shared Function Value(item As Kinetics, curve As String, name As String) As Double
        Return DirectCast(item.FitResults(curve & " fitted"), ArrayList).Cast(Of Result).First(Function(r) r.Name = name).Value
    End Function

    <Fact>
    Public Sub KineticsOneToOneFitGetsTheSimulatedConstantsBack()
        Start()
        Dim run As Run = AddSimulatedRun(RMath.targetfcn.KineticsOneOne,
                                         {Local("ka", 2, 100000.0), Local("kd", 2, 0.001), Local("Bmax", 2, 100), Local("BI", 2, 0)},
                                         0.00000001, 0.00000003)
        Dim item As Kinetics = DirectCast(AddEvaluation("Kinetics evaluation", run), Kinetics)
        Dim page As KineticsTabPageForm = Field(Of KineticsTabPageForm)(item, "_kineticsForm")
        Click(page._nextButton)
        Click(page._fitButton)
        Click(page._backButton)
        Assert.Contains("At least one non-zero concentration must be defined", Assert.Single(_messages))

        EnterChanges(page)
        Click(page._fitButton)
        Assert.Single(_messages)
        ' From the configured start values the fitter stops near, not at, the simulated constants.
        Assert.Equal(100000.0, Value(item, "C0", "ka"), 15000.0)
        Assert.Equal(0.001, Value(item, "C1", "kd"), 0.00005)
        Assert.Equal(100.0, Value(item, "C1", "Bmax"), 10.0)

        Click(page._finalizeButton)
        Assert.True(item.Finalized)
        Assert.Equal("&Undo 'Finalized " & item.DisplayName & "'", _form._undoMenuItem.Text)
    End Sub

    ''' <summary>Edits the cell in place with the text typed and ends the edit as Enter does.</summary>
    Private Shared Sub Type(grid As SourceGrid2.Grid, row As Integer, column As Integer, text As String)
        grid(row, column).StartEdit(New SourceGrid2.Position(row, column), text)
        Dim combo As ComboBox = Field(Of ComboBox)(grid, "_comboEditor")
        If combo IsNot Nothing AndAlso combo.Visible Then combo.SelectedItem = text
        grid.GetType().GetMethod("EndEdit", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {False})
    End Sub

    ''' <summary>
    ''' The concentration wizard: "Use curve property concentration" on the first curve's 100 s
    ''' change and then Close asks to save, and Yes keeps the curve's own concentration.
    ''' </summary>
    <Fact>
    Public Sub ConcentrationWizardKeepsAConcentrationTakenFromTheCurve()
        Start()
        Dim run As Run = AddSimulatedRun(RMath.targetfcn.KineticsOneOne,
                                         {Local("ka", 2, 100000.0), Local("kd", 2, 0.001), Local("Bmax", 2, 100), Local("BI", 2, 0)},
                                         0.00000001, 0.00000003)
        Dim item As Kinetics = DirectCast(AddEvaluation("Kinetics evaluation", run), Kinetics)
        Dim page As KineticsTabPageForm = Field(Of KineticsTabPageForm)(item, "_kineticsForm")
        page._timeTextBox.Text = "100"
        page._concentrationTextBox.Text = "1"
        Click(page._addConcButton)
        Click(page._wizardButton,
              New Action(Of Form)(Sub(d)
                                      Dim wizard As ConcentrationForm = DirectCast(d, ConcentrationForm)
                                      Dim cell As Drawing.Rectangle = wizard._concentrationListView.Items(0).SubItems(2).Bounds
                                      GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(wizard._concentrationListView, {New MouseEventArgs(MouseButtons.Right, 1, cell.X + 2, cell.Y + 2, 0)})
                                      wizard._enterCurveConMenuItem.PerformClick()
                                      wizard._cancelButton.PerformClick()
                                  End Sub),
              "Yes")
        Assert.Equal({"Do you want to save the changes made?"}, _messages)
        Assert.Equal(0.00000001, DirectCast(item.ConcentrationChanges("C0"), ArrayList).Cast(Of ConcentrationChange).Last().Concentration)
    End Sub

    <Fact>
    Public Sub KineticsSettingsShowTheConfigDefaultsMoveScopesAndTakeTypedValues()
        Start()
        Dim run As Run = AddSimulatedRun(RMath.targetfcn.KineticsOneOne,
                                         {Local("ka", 2, 100000.0), Local("kd", 2, 0.001), Local("Bmax", 2, 100), Local("BI", 2, 0)},
                                         0.00000001, 0.00000003)
        Dim item As Kinetics = DirectCast(AddEvaluation("Kinetics evaluation", run), Kinetics)
        Dim page As KineticsTabPageForm = Field(Of KineticsTabPageForm)(item, "_kineticsForm")
        Dim shown As String = Nothing
        Click(page._nextButton)
        Click(page._fitArgumentsButton,
              New Action(Of Form)(Sub(d)
                                      Dim dialog As FitDialog = DirectCast(d, FitDialog)
                                      shown = dialog._globalGrid(1, 1).GetDisplayText(Nothing)
                                      Type(dialog._globalGrid, 1, 1, "fast")
                                  End Sub),
              "OK",
              New Action(Of Form)(Sub(d)
                                      Dim dialog As FitDialog = DirectCast(d, FitDialog)
                                      Type(dialog._globalGrid, 1, 1, "2e5")
                                      Type(dialog._scopeGrid, 2, 1, "Local")
                                      shown &= "|" & (dialog._globalGrid(2, 1) Is Nothing) & "|" & (dialog._localGrid(2, 1) IsNot Nothing)
                                      dialog._okButton.PerformClick()
                                  End Sub))
        Assert.True(_form.Enabled, "OK must give the main window back")
        Assert.Equal("1.00e5|True|True", shown)
        Assert.Equal({"The value must be numeric."}, _messages)
        Assert.Equal(200000.0, item.FitArguments(0).fitVariable(0))
        Assert.Equal(FitArgument.FitArgumentType.Local, item.FitArguments(1).argumentType)
        Assert.Equal(2, item.FitArguments(1).fitVariable.Length)
    End Sub

    ''' <summary>
    ''' With an evaluation item current, Add evaluation… opens on Summary; choosing Kinetics and the
    ''' other run puts the new item on the run chosen.
    ''' </summary>
    <Fact>
    Public Sub AddEvaluationWithAnItemCurrentUsesTheRunChosen()
        Start(_sample)
        Dim runs As Run() = [Global]._runCollection.GetRuns.Cast(Of Run).Where(Function(r) [Global]._runCollection.GetRunType(r) = RunCollection.DataType.Run).ToArray()
        AddEvaluation("Affinity/EC50", runs(0))
        Dim item As Run = AddEvaluation("Kinetics evaluation", runs(1))
        Assert.Empty(_messages)
        Assert.Equal("Kinetics evaluation: " & runs(1).DisplayName, item.DisplayName)
    End Sub
End Class
