' The tests build runs from RMath-simulated 1:1 curves through AddSimulatedRun and evaluate them
' through FittedAffinity or FittedKinetics. Private MainForm members are reached by reflection.
' Results are read from the items' private fields, the chart pane and the undo menu text.
' _messages holds the messages the tools reported, so a test can check both fitted values and
' exact refusals.
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports rmathif
Imports Xunit

''' <summary>
''' Runs the Affinity/EC50 and Summary tools through their tab pages on curves simulated by RMath
''' with known constants. Items are created through Tools › Add evaluation…, and a timer answers the
''' modal dialogs the buttons open.
''' </summary>
Public Class AffinitySummaryTests
    Inherits TestStart

    ''' <summary>
    ''' Each test has its own instance, so Start runs once per test.
    ''' </summary>
    Public Sub New()
        Start()
    End Sub

    ''' <summary>
    ''' A run of 1:1 binding curves simulated by RMath (ka 1e6, kd 1e-2, so KD 10 nM; Bmax 100):
    ''' ligand from 100 s to 1100 s, one point every 20 s, with the curve interval "Equilibrium" at the
    ''' end of the association, where each curve has reached its steady state.
    ''' </summary>
    Private Function AddSimulatedRun(ParamArray concentrations() As Double) As Run
        Return AddSimulatedRun(False, concentrations)
    End Function

    ''' <summary>Falling gives 100 minus each signal, as from an inhibition assay.</summary>
    Private Function AddSimulatedRun(falling As Boolean, ParamArray concentrations() As Double) As Run
        Dim curves As New ArrayList
        For Each c As Double In concentrations
            Dim xyc As New CurveXYC
            ' The loop runs from 0 to 1200 in steps of 20, giving 61 points. The y of 0 is a
            ' placeholder, since SimulateCurves replaces each entry by its model curve.
            For t As Double = 0 To 1200 Step 20
                ' At 100 s and 1100 s an extra point 0.02 s earlier keeps the old concentration: 0
                ' before the ligand arrives, and c before it is removed. This places the step
                ' between two close points instead of across a 20 s gap.
                If t = 100 OrElse t = 1100 Then xyc.Add(t - 0.02, 0, If(t = 100, 0, c))
                xyc.Add(t, 0, If(t >= 100 AndAlso t < 1100, c, 0))
            Next
            curves.Add(xyc)
        Next
        Dim n As Integer = concentrations.Length
        ' Every argument is Local with one equal value per curve, and only BI may be negative. KD
        ' = kd / ka = 1e-2 / 1e6 = 1e-8 M, which is the 0.00000001 the theory expects.
        Dim args As FitArgument() = {New FitArgument("ka", FitArgument.FitArgumentType.Local, Enumerable.Repeat(1000000.0, n).ToArray(), False),
                                     New FitArgument("kd", FitArgument.FitArgumentType.Local, Enumerable.Repeat(0.01, n).ToArray(), False),
                                     New FitArgument("Bmax", FitArgument.FitArgumentType.Local, Enumerable.Repeat(100.0, n).ToArray(), False),
                                     New FitArgument("BI", FitArgument.FitArgumentType.Local, Enumerable.Repeat(0.0, n).ToArray(), True)}
        Assert.True(New RMath("").SimulateCurves(args, curves, RMath.targetfcn.KineticsOneOne))
        ' Counting the collection gives Sim0, Sim1 and so on as runs are added, so IDs differ
        ' within a test.
        Dim run As New Run("Sim" & [Global]._runCollection.Count, True, [Global]._preferences.ChartFontInfoClone, [Global]._preferences.ChartAxisInfoClone)
        run.DisplayName = run.ID
        run.XAxisUnit = Run.XAxisUnits.Seconds
        For i As Integer = 0 To n - 1
            Dim curve As New Curve("C" & i, "", run.ID, Drawing.Color.Blue)
            Dim xyc As CurveXYC = DirectCast(curves(i), CurveXYC)
            ' Only x values that are multiples of 20 are kept. This drops the extra step points at
            ' 99.98 and 1099.98, since Mod 20 gives 19.98 for both.
            Dim kept = Enumerable.Range(0, xyc.x.Length).Where(Function(j) xyc.x(j) Mod 20 = 0).ToArray()
            ' For a falling run a level of 100 becomes 0, and 0 becomes 100.
            curve.AppendDataRange(kept.Select(Function(j) xyc.x(j)).ToArray(), kept.Select(Function(j) If(falling, 100 - xyc.y(j), xyc.y(j))).ToArray())
            curve.LigandConcentration = concentrations(i)
            run.AddCurve(curve)
        Next
        ' Appending "" turns a Nothing result into "", so either one passes as no error. The
        ' interval of 900–1090 s ends before the ligand is removed at 1100 s.
        Assert.Equal("", run.AddCurveIntervals("Equilibrium", 900, 1090, False, False) & "")
        ' AddRunListToCollection is private, so the run is added through reflection.
        GetType(MainForm).GetMethod("AddRunListToCollection", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, {New ArrayList From {run}})
        Return run
    End Function

    Private Function Chart() As ZedGraph.ZedGraphControl
        Return DirectCast(GetType(MainForm).GetProperty("_chart", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_form), ZedGraph.ZedGraphControl)
    End Function

    Private Shared Function Value(item As Affinity, name As String) As Double
        ' First throws when the fit produced no result of that name, which fails the test.
        Return Field(Of ArrayList)(item, "_affinityResults").Cast(Of Result)().First(Function(r) r.Name = name).Value
    End Function

    ''' <summary>
    ''' Affinity tab: Next, Show plot of the interval value against concentration, the model, Fit.
    ''' </summary>
    Private Function FittedAffinity(run As Run, model As String, interval As String, valueType As String) As Affinity
        Dim item As Affinity = DirectCast(AddEvaluation("Affinity/EC50", run), Affinity)
        Dim page As AffinityTabPageForm = Field(Of AffinityTabPageForm)(item, "_affinityForm")
        Click(page._nextButton)
        Click(page._showPlotButton)
        ' These choices make each plotted point the curve's average over "Equilibrium" against its
        ' ligand concentration.
        page._curveIntervalComboBox.SelectedItem = interval
        page._curveIntervalValueComboBox.SelectedItem = valueType
        page._modelComboBox.SelectedItem = model
        Click(page._fitButton)
        Return item
    End Function

    ''' <summary>
    ''' Each model fits the steady-state levels (falling ones for EC50HiLo) and draws its fit on the
    ''' concentration axis; the value named comes back within 5 %: the KD, and for Linear the slope
    ''' of the least-squares line through the six levels. The EC50 models' Top comes back at 100.
    ''' </summary>
    <Theory>
    <InlineData("Affinity", "KD", 0.00000001)>
    <InlineData("AffinityAggregation", "KD", 0.00000001)>
    <InlineData("AffinityOffset", "KD", 0.00000001)>
    <InlineData("AffinityOneToTwo", "KD1", 0.00000001)>
    <InlineData("EC50LoHi", "EC50", 0.00000001)>
    <InlineData("EC50HiLo", "EC50", 0.00000001)>
    <InlineData("Linear", "k", 226435800.0)>
    Public Sub AffinityModelsFitTheConcentrationPlot(model As String, argument As String, expected As Double)
        ' Only EC50HiLo gets the falling run. The six concentrations, from 1 nM to 300 nM, span
        ' the KD of 10 nM.
        Dim run As Run = AddSimulatedRun(model = "EC50HiLo", 0.000000001, 0.000000003, 0.00000001, 0.00000003, 0.0000001, 0.0000003)
        Dim item As Affinity = FittedAffinity(run, model, "Equilibrium", "Average")
        Assert.Empty(_messages)
        Assert.InRange(Value(item, argument) / expected, 0.95, 1.05)
        If model.StartsWith("EC50") Then Assert.InRange(Value(item, "Top"), 99.0, 101.0)
        Dim pane As ZedGraph.GraphPane = Chart().GraphPane
        Assert.Equal("Concentration (M)", pane.XAxis.Title.Text)
        ' The fit curve is labelled with the model name plus " fit". More than 10 points means it
        ' is drawn along the axis, not only at the six concentrations.
        Assert.True(pane.CurveList.Any(Function(c) c.Label.Text = model & " fit" AndAlso c.Points.Count > 10))
    End Sub

    <Fact>
    Public Sub AffinityFitOfOnePointSaysTooFewPoints()
        ' One concentration gives a single point on the concentration plot, too few for the fit.
        Dim run As Run = AddSimulatedRun(0.00000001)
        FittedAffinity(run, "Affinity", "Equilibrium", "Average")
        Assert.Equal({"There are too few data points for a fit."}, _messages)
    End Sub

    <Fact>
    Public Sub FinalizedAffinityRecordsItsUndoPointSavesAndOpensWithItsResults()
        Dim run As Run = AddSimulatedRun(0.000000001, 0.000000003, 0.00000001, 0.00000003, 0.0000001, 0.0000003)
        Dim item As Affinity = FittedAffinity(run, "Affinity", "Equilibrium", "Average")
        Dim kd As Double = Value(item, "KD")
        Click(Field(Of AffinityTabPageForm)(item, "_affinityForm")._finalizeButton)
        Assert.True(item.Finalized)
        Assert.Equal("&Undo 'Finalized " & item.DisplayName & "'", _form._undoMenuItem.Text)

        Dim saved As String = Path.Combine(_dir, "affinity.ltv")
        ' The path answers the file dialog that the menu item opens.
        Click(_form._saveAsMenuItem, saved)
        ' New empties the collection, so after Open the single Affinity is the one read from the
        ' file.
        Click(_form._newMenuItem)
        Click(_form._openMenuItem, saved)
        Dim opened As Affinity = [Global]._runCollection.GetRuns.OfType(Of Affinity).Single()
        Assert.True(opened.Finalized)
        ' KD must survive the save and reopen to within 1e-12.
        Assert.Equal(kd, Value(opened, "KD"), 0.000000000001)
        Assert.Equal({"Affinity fit", "Concentration plot"}, opened.EvaluationCurves.Cast(Of Curve).Select(Function(c) c.Name))
        Assert.Empty(_messages)
    End Sub

    ''' <summary>
    ''' Kinetics tab: a change at 100 s taking each curve's own concentration and back to zero at
    ''' 1100 s for all curves, then Next and Fit, and Finalize when asked.
    ''' </summary>
    Private Function FittedKinetics(run As Run, finalize As Boolean) As Kinetics
        Dim item As Kinetics = DirectCast(AddEvaluation("Kinetics evaluation", run), Kinetics)
        Dim page As KineticsTabPageForm = Field(Of KineticsTabPageForm)(item, "_kineticsForm")
        ' All curves are selected, so the concentration steps apply to each of them.
        GetType(MainForm).GetMethod("SelectAllCurves", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, Nothing)
        page._timeTextBox.Text = "100"
        page._concentrationTextBox.Text = "1"
        Click(page._addConcButton)
        ' Items(1) is the 100 s row just added. The menu item gives it each curve's own
        ' concentration instead of 1.
        page._concentrationListView.Items(1).Selected = True
        page._enterCurveConMenuItem.PerformClick()
        page._timeTextBox.Text = "1100"
        page._concentrationTextBox.Text = "0"
        Click(page._addConcButton)
        Click(page._nextButton)
        Click(page._fitButton)
        If finalize Then Click(page._finalizeButton)
        Return item
    End Function

    Private Function Finalized(item As Kinetics) As Kinetics
        ' The item is made current first, so the Finalize button clicked next belongs to its
        ' visible tab page.
        GetType(MainForm).GetMethod("SetRunAsCurrentRun", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, {item, True})
        Click(Field(Of KineticsTabPageForm)(item, "_kineticsForm")._finalizeButton)
        Return item
    End Function

    ''' <summary>Drops the item on the chart of the current (summary) item.</summary>
    Private Sub Drop(item As Run)
        ' The data object carries a Hashtable from item ID to item, the form the drop handler
        ' reads.
        Dim data As New DataObject(New Hashtable From {{item.ID, item}})
        ' The handler runs inside Click, so the message dialogs it opens get answered.
        Click(New Action(Sub() GetType(MainForm).GetMethod("_chart_DragDrop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, {Nothing, New DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.All)})))
    End Sub

    Private Shared Function Rows(page As SummaryForm) As String()
        Return page._resultListView.Items.Cast(Of ListViewItem).Select(Function(r) r.Text).ToArray()
    End Function

    <Fact>
    Public Sub SummaryComparesFinalizedKineticsItemsAndTakesOnOffRateData()
        ' The original stays unfinalized for the refusal check. Duplicating the current item twice
        ' gives the two copies that get finalized.
        Dim open As Kinetics = FittedKinetics(AddSimulatedRun(0.000000001, 0.00000001), False)
        Click(_form._duplicateMenuItem)
        Click(_form._duplicateMenuItem)
        Dim copies = [Global]._runCollection.GetRuns.OfType(Of Kinetics).Where(Function(k) k IsNot open).ToArray()
        ' Both copies are named "<name> clone"; the on/off rate map keys its points by name.
        copies(1).DisplayName &= " 2"
        Dim first As Kinetics = Finalized(copies(0))
        Dim second As Kinetics = Finalized(copies(1))
        Dim affinity As Affinity = FittedAffinity(AddSimulatedRun(0.000000001, 0.000000003, 0.00000001, 0.00000003, 0.0000001, 0.0000003), "Affinity", "Equilibrium", "Average")
        ' The summary is made from first, so first is its first row and sets the evaluation type
        ' the other items must match.
        Dim summary As SummaryTool = DirectCast(AddEvaluation("Summary", first), SummaryTool)
        Dim page As SummaryForm = Field(Of SummaryForm)(summary, "_summaryForm")
        Drop(second)
        Drop(open)
        Drop(affinity)
        ' Only second joins. open breaks the finalized rule and affinity breaks the same-type
        ' rule, and each refusal adds one message but no row.
        Assert.Equal({first.DisplayName, second.DisplayName}, Rows(page))
        Assert.Equal(2, _messages.Count)
        Assert.Contains(open.DisplayName & " - Only finalized evaluation items are allowed in a summary.", _messages(0))
        Assert.Contains(affinity.DisplayName & " - Only the same type of evaluation items are allowed in a summary.", _messages(1))

        ' The map puts Log kd on x. The ka maximum is read back as ScaleYMax, so ka runs on y.
        Click(page._onOffRateMapButton)
        Assert.True(summary.ShowOnOffRateMap)
        Assert.Equal("Log kd", Chart().GraphPane.XAxis.Title.Text)
        page._kaMaxComboBox.SelectedItem = "1e7"
        Assert.Equal("1e7", summary.ScaleYMax)

        ' The lambda fills the dialog that the button opens and presses OK. The new user row is
        ' Reference, with ka 2e5 and kd 1e-3, so KD = 1e-3 / 2e5 = 5e-9 M.
        Click(page._addRowButton,
              New Action(Of Form)(Sub(d)
                                      Dim dialog As AddOnOffDataForm = DirectCast(d, AddOnOffDataForm)
                                      dialog._nameTextBox.Text = "Reference"
                                      dialog._kaTextBox.Text = "2e5"
                                      dialog._kdTextBox.Text = "1e-3"
                                      dialog._okButton.PerformClick()
                                  End Sub))
        Assert.Equal({first.DisplayName, second.DisplayName, "Reference"}, Rows(page))
        Assert.Equal("&Undo 'Add on/off rate data point'", _form._undoMenuItem.Text)

        ' Row 0 comes from an evaluation item, so removing it is refused with the third message.
        page._resultListView.Items(0).Selected = True
        Click(page._removeRowButton)
        Assert.Equal("It is only possible to remove user added rows.", _messages.Last())
        ' Row 0 is deselected, so only the user row is selected when Remove is pressed.
        page._resultListView.Items(0).Selected = False
        page._resultListView.Items(2).Selected = True
        Click(page._removeRowButton)
        Assert.Equal({first.DisplayName, second.DisplayName}, Rows(page))
        ' Removing a user row adds no message, so the count stays at three.
        Assert.Equal(3, _messages.Count)
    End Sub
End Class
