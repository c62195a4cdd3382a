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
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _messages As New List(Of String)
    Private _form As MainForm

    Public Sub New()
        Directory.CreateDirectory(_dir)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _dir)
        [Global]._companyIds.Clear()
        [Global]._companyIds.Add(LicenseCheck.CompanyIdentification.Gartelor)
        [Global]._preferences = New Preferences(False)
        [Global]._runCollection = Nothing
        FindAllOpenAndEvaluateItems()
        _form = New MainForm(Screen.PrimaryScreen)
        _form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _form.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Clicks the menu item or button. Each modal dialog it opens takes the next answer: a message
    ''' box has its text kept in _messages and the named button clicked, an Action gets the dialog.
    ''' </summary>
    Private Sub Click(item As Object, ParamArray answers() As Object)
        Dim queue As New Queue(Of Object)(answers)
        Dim answered As Form = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim dialog As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                If dialog Is answered Then Return
                answered = dialog
                If dialog Is Nothing Then Return
                Dim answer As Object = If(queue.Count > 0, queue.Dequeue(), "")
                Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                If text IsNot Nothing Then _messages.Add(CStr(text.GetValue(dialog)))
                If TypeOf answer Is Action(Of Form) Then
                    DirectCast(answer, Action(Of Form))(dialog)
                    Return
                End If
                Dim buttons = dialog.Controls.OfType(Of Button)()
                If Not buttons.Any(Function(b) b.Text = CStr(answer)) Then answer = buttons.First().Text
                buttons.First(Function(b) b.Text = CStr(answer)).PerformClick()
            End Sub
        timer.Start()
        If TypeOf item Is MenuItem Then DirectCast(item, MenuItem).PerformClick() Else DirectCast(item, Button).PerformClick()
        timer.Dispose()
    End Sub

    Private Shared Function Field(Of T)(owner As Object, name As String) As T
        Return DirectCast(owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), T)
    End Function

    ''' <summary>
    ''' A run of 1:1 binding curves simulated by RMath (ka 1e6, kd 1e-2, so KD 10 nM; Bmax 100):
    ''' ligand from 100 s to 1100 s, one point every 20 s, with the curve interval "Plateau" at the
    ''' end of the association, where each curve has reached its steady state.
    ''' </summary>
    Private Function AddSimulatedRun(ParamArray concentrations() As Double) As Run
        Dim curves As New ArrayList
        For Each c As Double In concentrations
            Dim xyc As New CurveXYC
            For t As Double = 0 To 1200 Step 20
                If t = 100 OrElse t = 1100 Then xyc.Add(t - 0.02, 0, If(t = 100, 0, c))
                xyc.Add(t, 0, If(t >= 100 AndAlso t < 1100, c, 0))
            Next
            curves.Add(xyc)
        Next
        Dim n As Integer = concentrations.Length
        Dim args As FitArgument() = {New FitArgument("ka", FitArgument.FitArgumentType.Local, Enumerable.Repeat(1000000.0, n).ToArray(), False),
                                     New FitArgument("kd", FitArgument.FitArgumentType.Local, Enumerable.Repeat(0.01, n).ToArray(), False),
                                     New FitArgument("Bmax", FitArgument.FitArgumentType.Local, Enumerable.Repeat(100.0, n).ToArray(), False),
                                     New FitArgument("BI", FitArgument.FitArgumentType.Local, Enumerable.Repeat(0.0, n).ToArray(), True)}
        Assert.True(New RMath("").SimulateCurves(args, curves, RMath.targetfcn.KineticsOneOne))
        Dim run As New Run("Sim", True, [Global]._preferences.ChartFontInfoClone, [Global]._preferences.ChartAxisInfoClone)
        run.DisplayName = "Sim"
        run.XAxisUnit = Run.XAxisUnits.Seconds
        For i As Integer = 0 To n - 1
            Dim curve As New Curve("C" & i, "", run.ID, Drawing.Color.Blue)
            Dim xyc As CurveXYC = DirectCast(curves(i), CurveXYC)
            Dim kept = Enumerable.Range(0, xyc.x.Length).Where(Function(j) xyc.x(j) Mod 20 = 0).ToArray()
            curve.AppendDataRange(kept.Select(Function(j) xyc.x(j)).ToArray(), kept.Select(Function(j) xyc.y(j)).ToArray())
            curve.LigandConcentration = concentrations(i)
            run.AddCurve(curve)
        Next
        Assert.Equal("", run.AddCurveIntervals("Equilibrium", 900, 1090, False, False) & run.AddCurveIntervals("Offrate", 1120, 1200, False, False))
        GetType(MainForm).GetMethod("AddRunListToCollection", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, {New ArrayList From {run}})
        Return run
    End Function

    ''' <summary>Tools › Add evaluation… with the tool chosen on the run; returns the new item.</summary>
    Private Function AddEvaluation(tool As String, run As Run) As Run
        Click(_form._addEvaluationMenuItem,
              New Action(Of Form)(Sub(d)
                                      Dim dialog As AddEvaluationForm = DirectCast(d, AddEvaluationForm)
                                      dialog._evalItemComboBox.SelectedItem = tool
                                      Dim tree As TreeView = dialog._dataTreeView
                                      tree.SelectedNode = tree.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).First(Function(n) n.Tag Is run)
                                      dialog._okButton.PerformClick()
                                  End Sub))
        Assert.True(TypeOf [Global]._runCollection.CurrentRun Is IEvaluationTool, String.Join(vbLf, _messages))
        Return [Global]._runCollection.CurrentRun
    End Function

    <Theory>
    <InlineData("Affinity")>
    <InlineData("AffinityAggregation")>
    <InlineData("AffinityOffset")>
    <InlineData("AffinityOneToTwo")>
    <InlineData("EC50HiLo")>
    <InlineData("EC50LoHi")>
    <InlineData("Linear")>
    Public Sub EveryModelFits(model As String)
        Dim run As Run = AddSimulatedRun(0.000000001, 0.000000003, 0.00000001, 0.00000003, 0.0000001, 0.0000003)
        Dim item As Affinity = DirectCast(AddEvaluation("Affinity/EC50", run), Affinity)
        Dim page As AffinityTabPageForm = Field(Of AffinityTabPageForm)(item, "_affinityForm")
        Click(page._nextButton)
        Click(page._showPlotButton)
        If model = "EC50HiLo" Then page._curveIntervalComboBox.SelectedItem = "Offrate" : page._curveIntervalValueComboBox.SelectedItem = "Slope"
        page._modelComboBox.SelectedItem = model
        Click(page._fitButton)
        Dim results = Field(Of ArrayList)(item, "_affinityResults").Cast(Of Result)().ToArray()
        Assert.True(False, String.Join("|", _messages) & String.Join("|", results.Select(Function(r) r.Name & "=" & r.Value)) & " " & item.Curves.Count)
    End Sub

    ''' <summary>
    ''' Kinetics tab: a change at 100 s taking each curve's own concentration and back to zero at
    ''' 1100 s, then Next, Fit and Finalize.
    ''' </summary>
    Private Function FinalizedKinetics(run As Run) As Kinetics
        Dim item As Kinetics = DirectCast(AddEvaluation("Kinetics evaluation", run), Kinetics)
        Dim page As KineticsTabPageForm = Field(Of KineticsTabPageForm)(item, "_kineticsForm")
        page._timeTextBox.Text = "100"
        page._concentrationTextBox.Text = "1"
        Click(page._addConcButton)
        page._concentrationListView.Items(1).Selected = True
        page._enterCurveConMenuItem.PerformClick()
        page._timeTextBox.Text = "1100"
        page._concentrationTextBox.Text = "0"
        Click(page._addConcButton)
        Click(page._nextButton)
        Click(page._fitButton)
        Click(page._finalizeButton)
        Assert.True(item.Finalized, String.Join(vbLf, _messages))
        Return item
    End Function

    <Fact>
    Public Sub SummaryExplore()
        Dim run As Run = AddSimulatedRun(0.000000001, 0.00000001)
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Dim k1 As Kinetics = FinalizedKinetics(run)
        Dim t1 = sw.ElapsedMilliseconds
        Dim k2 As Kinetics = FinalizedKinetics(run)
        Dim summary As SummaryTool = DirectCast(AddEvaluation("Summary", k1), SummaryTool)
        Dim page As SummaryForm = Field(Of SummaryForm)(summary, "_summaryForm")
        Dim drop As New DataObject(New Hashtable From {{k2.ID, k2}})
        GetType(MainForm).GetMethod("_chart_DragDrop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, {Nothing, New DragEventArgs(drop, 0, 0, 0, DragDropEffects.All, DragDropEffects.All)})
        Dim rows = page._resultListView.Items.Cast(Of ListViewItem).Select(Function(r) String.Join(";", r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(x) x.Text))).ToArray()
        Assert.True(False, t1 & " " & sw.ElapsedMilliseconds & vbLf & String.Join(vbLf, _messages) & vbLf & String.Join(vbLf, rows))
    End Sub
End Class
