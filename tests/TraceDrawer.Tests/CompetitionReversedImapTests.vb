Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports rmathif
Imports Xunit

''' <summary>
''' Runs the kinetics models, Kinetics competition, Concentration determination and the Interaction
''' Map tool as the program joins them: the item is created through Tools › Add evaluation… (or
''' opened from an .imp file), the tool's own tab page buttons do the work, and a timer answers the
''' modal dialogs they open.
''' </summary>
Public Class CompetitionReversedImapTests
    Inherits TestStart

    ''' <summary>
    ''' A run of curves simulated by RMath: 100 s baseline, ligand (and ligand 2) from 100 s to
    ''' 1100 s, retention to 2100 s, one point every 20 s (or every keep s); each curve gets its
    ''' concentration as LigandConcentration.
    ''' </summary>
    Private Function AddSimulatedRun(target As RMath.targetfcn, args As FitArgument(), concentrations() As Double, Optional ligand2 As Double = 0, Optional keep As Double = 20) As Run
        Dim curves As New ArrayList
        For Each c As Double In concentrations
            Dim xyc As New CurveXYC
            For t As Double = 0 To 2100 Step 20
                ' The point just before each change that the fit adds too (Kinetics.CreateFitCurves).
                If t = 100 OrElse t = 1100 Then xyc.Add(t - 0.02, 0, If(t = 100, 0, c), If(t = 100, 0, ligand2))
                xyc.Add(t, 0, If(t >= 100 AndAlso t < 1100, c, 0), If(t >= 100 AndAlso t < 1100, ligand2, 0))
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
            Dim kept = Enumerable.Range(0, xyc.x.Length).Where(Function(j) xyc.x(j) Mod keep = 0).ToArray()
            curve.AppendDataRange(kept.Select(Function(j) xyc.x(j)).ToArray(), kept.Select(Function(j) xyc.y(j)).ToArray())
            curve.LigandConcentration = concentrations(i)
            run.AddCurve(curve)
        Next
        GetType(MainForm).GetMethod("AddRunListToCollection", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, {New ArrayList From {run}})
        Return run
    End Function

    Private Shared Function Value(results As Hashtable, curve As String, name As String) As Double
        Return DirectCast(results(curve & " fitted"), ArrayList).Cast(Of Result).First(Function(r) r.Name = name).Value
    End Function

    Private Shared Function Constants(text As String) As Dictionary(Of String, Double)
        Return text.Split(" "c).Select(Function(p) p.Split("="c)).ToDictionary(Function(p) p(0), Function(p) Double.Parse(p(1), Globalization.CultureInfo.InvariantCulture))
    End Function

    Private Shared Function Simulation(text As String, Optional curves As Integer = 2) As FitArgument()
        Return Constants(text).Select(Function(k) New FitArgument(k.Key, FitArgument.FitArgumentType.Local, Enumerable.Repeat(k.Value, curves).ToArray(), k.Key = "BI")).ToArray()
    End Function

    ''' <summary>
    ''' The concentrations step of the kinetics tabs: a change at 100 s taking each curve's own
    ''' concentration ("Use curve property concentrations") or the value given, back to zero at
    ''' 1100 s.
    ''' </summary>
    Private Sub EnterChanges(time As TextBox, concentration As TextBox, add As Button, list As ListView, useCurve As MenuItem, Optional value As String = "1")
        time.Text = "100"
        concentration.Text = value
        Click(add)
        list.Items(1).Selected = True
        If useCurve IsNot Nothing Then useCurve.PerformClick()
        time.Text = "1100"
        concentration.Text = "0"
        Click(add)
    End Sub

    Private Function KineticsItem(model As String, target As RMath.targetfcn, simulated As String, Optional keep As Double = 20) As Kinetics
        Dim dissociation As Boolean = model = "DissociationRate"
        Dim concentrations As Double() = If(dissociation, {0.0, 0.0}, If(model = "BivalentInteraction", {0.00000001, 0.00000003, 0.0000001}, {0.00000001, 0.00000003}))
        Dim run As Run = AddSimulatedRun(target, Simulation(simulated, concentrations.Length), concentrations, keep:=keep)
        Dim item As Kinetics = DirectCast(AddEvaluation("Kinetics evaluation", run), Kinetics)
        Dim page As KineticsTabPageForm = Field(Of KineticsTabPageForm)(item, "_kineticsForm")
        If Not dissociation Then EnterChanges(page._timeTextBox, page._concentrationTextBox, page._addConcButton, page._concentrationListView, page._enterCurveConMenuItem)
        Click(page._nextButton)
        page._modelComboBox.SelectedItem = model
        Return item
    End Function

    ''' <summary>
    ''' Kinetics with each model besides OneToOne: two curves simulated with that model's target
    ''' function and known constants, the changes at 100 s (each curve's own concentration) and
    ''' 1100 s, the model chosen, Fit from the config's start values; the checked constants come
    ''' back within 10 % (OneToTwo reports the fast pair as its second set). Bivalent takes a third
    ''' curve at 100 nM: two leave its second step undetermined.
    ''' </summary>
    <Theory>
    <InlineData("OneToOneDiffusionCorrected", 5, "ka=2e5 kd=2e-3 kt=1e8 Bmax=100 BI=0", "ka=2e5 kd=2e-3 Bmax=100")>
    <InlineData("OneToOneDepletionCorrected", 6, "ka=2e5 kd=2e-3 Bmax=100 BI=0 nB=1 vol=1e-4", "ka=2e5 kd=2e-3 Bmax=100")>
    <InlineData("OneToTwo", 15, "ka1=2e5 kd1=2e-3 ka2=2e4 kd2=2e-4 Bmax1=60 Bmax2=40 BI=0", "ka2=2e5 kd2=2e-3 Bmax2=60")>
    <InlineData("DissociationRate", 8, "Bzero=100 kd=2e-3", "Bzero=100 kd=2e-3")>
    <InlineData("OneToOneTwoState", 18, "ka1=2e5 kd1=2e-3 ka2=1e-3 kd2=1e-4 Bmax=100 BI=0", "ka1=2e5 kd1=2e-3")>
    <InlineData("BivalentInteraction", 11, "ka1=2e5 kd1=2e-3 ka2=1e-4 kd2=1e-2 Bmax=100 BI=0", "ka1=2e5 kd1=2e-3 ka2=1e-4 kd2=1e-2 Bmax=100")>
    Public Sub KineticsModelFitGetsTheSimulatedConstantsBack(model As String, target As RMath.targetfcn, simulated As String, checked As String)
        Start()
        Dim item As Kinetics = KineticsItem(model, target, simulated)
        Click(Field(Of KineticsTabPageForm)(item, "_kineticsForm")._fitButton)
        Assert.Empty(_messages)
        For Each known In Constants(checked)
            Assert.InRange(Value(item.FitResults, "C1", known.Key) / known.Value, 0.9, 1.1)
        Next
    End Sub

    ''' <summary>
    ''' Cut data takes the points out of the curves; after a fit Residuals switches the chart to the
    ''' residual curves, Show errors adds the errors, Clear fit drops the results (and Fit works
    ''' again); Stop on the progress form ends a fit early with the results so far.
    ''' </summary>
    <Fact>
    Public Sub KineticsCutResidualsErrorsClearAndStop()
        Start()
        Dim item As Kinetics = KineticsItem("OneToOne", RMath.targetfcn.KineticsOneOne, "ka=2e5 kd=2e-3 Bmax=100 BI=0")
        Dim page As KineticsTabPageForm = Field(Of KineticsTabPageForm)(item, "_kineticsForm")
        Dim before As Integer = item.Curves(True).Cast(Of Curve).First().XArray.Length
        page._cutStartTextBox.Text = "500"
        page._cutEndTextBox.Text = "560"
        Click(page._cutDataButton)
        Assert.Equal(before - 3, item.Curves(True).Cast(Of Curve).First().XArray.Length)

        Click(page._fitButton)
        Click(page._residualsButton)
        Assert.Equal("Curves", page._residualsButton.Text)
        Assert.True(item.ShowResiduals)
        page._showErrorCheckBox.Checked = True
        Assert.Contains(page._resultListView.Items.Cast(Of ListViewItem), Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Any(Function(s) s.Text.Contains("±")))
        Click(page._clearButton)
        Assert.Empty(item.FitResults)

        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   Dim progress As ProgressForm = Application.OpenForms.OfType(Of ProgressForm).FirstOrDefault()
                                   If progress Is Nothing Then Return
                                   timer.Stop()
                                   progress._abortButton.PerformClick()
                               End Sub
        timer.Start()
        Click(page._fitButton)
        Assert.Empty(_messages)
        Assert.NotEmpty(item.FitResults)
    End Sub

    <Fact>
    Public Sub KineticsFitOfTooShortCurvesGivesItsMessage()
        Start()
        Dim item As Kinetics = KineticsItem("OneToOne", RMath.targetfcn.KineticsOneOne, "ka=2e5 kd=2e-3 Bmax=100 BI=0", 2000)
        Click(Field(Of KineticsTabPageForm)(item, "_kineticsForm")._fitButton)
        Assert.Equal({"One or more curves in the fit have too few data points."}, _messages)
    End Sub

    ''' <summary>
    ''' Kinetics competition: ligand 1 at each curve's own concentration and ligand 2 at 2e-8 M,
    ''' both from 100 s to 1100 s, the signal value s2 typed on the ligand 2 step, the model chosen,
    ''' Fit; the rate constants of ligand 1 come back within 10 %. (RMath.SimulateCurves has no
    ''' self-competition target, so that case is simulated as a competition with an unlabelled
    ''' copy of ligand 1.)
    ''' </summary>
    <Theory>
    <InlineData("OneOneCompetition", 7, "ka1=2e5 kd1=2e-3 ka2=5e4 kd2=5e-4 s1=1 s2=0.5 Bmax=100 BI=0", "0.5", "ka1=2e5 kd1=2e-3")>
    <InlineData("OneOneSelfCompetition", 7, "ka1=2e5 kd1=2e-3 ka2=2e5 kd2=2e-3 s1=1 s2=0 Bmax=100 BI=0", "0", "ka=2e5 kd=2e-3")>
    Public Sub KineticsCompetitionFitGetsTheSimulatedConstantsBack(model As String, target As RMath.targetfcn, simulated As String, s2 As String, checked As String)
        Start()
        Dim run As Run = AddSimulatedRun(target, Simulation(simulated), {0.00000001, 0.00000003}, 0.00000002)
        Dim item As KineticsCompetition = DirectCast(AddEvaluation("Kinetics competition", run), KineticsCompetition)
        Dim page As KineticsCompetitionTabPageForm = Field(Of KineticsCompetitionTabPageForm)(item, "_kineticsForm")
        EnterChanges(page._timeTextBox, page._concentrationTextBox, page._addConcButton, page._concentrationListView, page._enterCurveConMenuItem)
        Click(page._nextButton)
        EnterChanges(page._timeTextBox, page._concentrationTextBox, page._addConcButton, page._concentrationListView, Nothing, "2e-8")
        page._signalPropertyValueTextBoxEx.Text = s2
        Click(page._nextButton)
        page._modelComboBox.SelectedItem = model
        Click(page._fitButton)
        Assert.Empty(_messages)
        For Each known In Constants(checked)
            Assert.InRange(Value(item.FitResults, "C1", known.Key) / known.Value, 0.9, 1.1)
        Next
    End Sub

    ''' <summary>
    ''' Concentration determination: factor 1 from 100 s to 1100 s, the known ka and kd typed, Fit
    ''' gives each curve's concentration; the constants are stored as a named set in
    ''' reversedKinetics.data, opened back into the boxes and removed.
    ''' </summary>
    <Fact>
    Public Sub ConcentrationDeterminationFitsTheConcentrationsAndKeepsNamedParameterSets()
        Start(LicenseCheck.CompanyIdentification.ReversedKinetics)
        ' RMath.SimulateCurves has no reversed target; the 1:1 curves at 1e-8 and 3e-8 M are the same.
        Dim run As Run = AddSimulatedRun(RMath.targetfcn.KineticsOneOne, Simulation("ka=2e5 kd=2e-3 Bmax=100 BI=0"), {0.00000001, 0.00000003})
        Dim item As ReversedKinetics = DirectCast(AddEvaluation("Concentration determination", run), ReversedKinetics)
        Dim page As ReversedKineticsTabPageForm = Field(Of ReversedKineticsTabPageForm)(item, "_reversedKineticsForm")
        EnterChanges(page._timeTextBox, page._concentrationTextBox, page._addConcButton, page._concentrationListView, Nothing)
        Click(page._nextButton)
        page._kaTextBoxEx.Text = "2e5"
        page._kdTextBoxEx.Text = "2e-3"
        page._savedParametersComboBox.Text = "known"
        Click(page._storeButton)
        Assert.True(New KineticParameters().ValueDictionary.ContainsKey("known"))
        page._kaTextBoxEx.Text = ""
        Click(page._openButton)
        Assert.Equal(200000.0, StringToDouble(page._kaTextBoxEx.Text))

        Click(page._next2Button)
        Click(page._fitButton)
        Assert.Empty(_messages)
        Assert.InRange(Value(item.FitResults, "C1", "conc") / 0.00000003, 0.9, 1.1)

        page._savedParametersComboBox.Text = "known"
        page._removeToolStripMenuItem.PerformClick()
        Assert.Empty(New KineticParameters().ValueDictionary)
    End Sub

    ''' <summary>
    ''' Concentration determination fits each curve on its own: after a single-value (global)
    ''' argument, a per-curve argument still starts the second curve from its own value.
    ''' </summary>
    <Fact>
    Public Sub ConcentrationDeterminationStartsEachCurveFromItsOwnValue()
        Start(LicenseCheck.CompanyIdentification.ReversedKinetics)
        Dim args As FitArgument() = {New FitArgument("ka", FitArgument.FitArgumentType.Global, {200000.0}, False),
                                     New FitArgument("conc", FitArgument.FitArgumentType.Local, {0.00000001, 0.00000003}, False)}
        Dim copy As FitArgument() = New ReversedKinetics().CopyFitArguments(args, 1)
        Assert.Equal({200000.0, 0.00000003}, copy.Select(Function(a) a.fitVariable.Single()).ToArray())
    End Sub

    ''' <summary>
    ''' The Interaction Map tool from imap_export.imp (behind the InteractionMap id): colour scale,
    ''' grayscale and log values, an automatic and a manual peak group clicked on the map, copy and
    ''' paste of the groups, and the "Open 3D viewer..." hand-over, which writes IMAP.imp to the temp
    ''' folder and starts the im3DViewer program with it and the colour scale.
    ''' </summary>
    <Fact>
    Public Sub InteractionMapToolPeakGroupsAndThe3DViewerHandOver()
        Start(LicenseCheck.CompanyIdentification.InteractionMap)
        Click(New Action(Sub() GetType(MainForm).GetMethod("OpenRunWithProgressForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, {Path.Combine(AppContext.BaseDirectory, "data", "imap_export.imp")})))
        ' Selecting the item in the overview shows its tab page.
        GetType(MainForm).GetMethod("UpdateGUIForCurrentRunChange", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, Nothing)
        Dim tool As InteractionMapTool = DirectCast([Global]._runCollection.CurrentRun, InteractionMapTool)
        Dim page As ImapToolForm = Field(Of ImapToolForm)(tool, "_imapForm")
        ' The map shows: the chart's window sits in the page's window (under Mono it stays apart
        ' when the page gets its window before it is shown).
        Assert.Equal(page._imapTabPage.Handle, NativeParent(page._chart))
        page._colorScaleTrackBar.Value = 5
        page._grayScaleCheckBox.Checked = True
        page._logValuesCheckBox.Checked = True
        Assert.Equal({5, 1, 1}, {tool.ColorScale, CInt(tool.GrayScale) * -1, CInt(tool.LogValues) * -1})

        Dim map As ZedGraph.GraphPane = page._chart.MasterPane.PaneList(1)
        Dim clickAt = Sub(x As Integer, y As Integer) GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(page._chart, {New MouseEventArgs(MouseButtons.Left, 1, CInt(map.Chart.Rect.X) + x, CInt(map.Chart.Rect.Y) + y, 0)})
        page._peakAutoRadioButton.Checked = True
        clickAt(15, 15)
        page._peakManualRadioButton.Checked = True
        clickAt(35, 35)
        Assert.Equal(2, tool.PeakGroups.Count)
        Click(page._copyPeakGroupsButton)
        Click(page._clearGroupsButton)
        Assert.Empty(tool.PeakGroups)
        Click(page._pastePeakGroupsButton)
        Assert.Equal(2, tool.PeakGroups.Count)

        ' The setting names ImapViewer.exe beside the program; the test host runs a shadow copy of
        ' TraceDrawer.exe, so the path is pointed back at the test folder, where the viewer is too.
        Dim viewer As FieldInfo = GetType(ImapToolForm).GetField("_im3DViewerPath", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.Equal("ImapViewer.exe", Path.GetFileName(CStr(viewer.GetValue(page))))
        viewer.SetValue(page, Path.Combine(AppContext.BaseDirectory, "ImapViewer.exe"))
        File.Delete(Path.Combine(Path.GetTempPath(), "IMAP.imp"))
        For Each name As String In {"OnMouseDown", "OnMouseUp"}
            GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(page._chart, {New MouseEventArgs(MouseButtons.Right, 1, 20, 20, 0)})
        Next
        Cursor.Position = page._chart.PointToScreen(New Drawing.Point(20, 20))
        page._chart.ContextMenuStrip.Show(page._chart, New Drawing.Point(20, 20))
        Dim item As ToolStripItem = page._chart.ContextMenuStrip.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "&Open 3D viewer...")
        page._chart.ContextMenuStrip.Close()
        Click(item)
        Dim xml As New Xml.XmlDocument()
        xml.Load(Path.Combine(Path.GetTempPath(), "IMAP.imp"))
        Assert.Equal(tool.kaValues.Length, xml.SelectSingleNode("interactionMapData/ka").InnerText.Split(";"c).Count(Function(v) v.Trim() <> ""))
        Assert.Empty(_messages)
    End Sub

    ''' <summary>
    ''' With twelve peak groups, removing group 1 keeps the curves of groups 10 and 11, which move
    ''' down to ids 9 and 10.
    ''' </summary>
    <Fact>
    Public Sub RemovingAPeakGroupRenumbersTheTwoDigitGroups()
        Start(LicenseCheck.CompanyIdentification.InteractionMap)
        Click(New Action(Sub() GetType(MainForm).GetMethod("OpenRunWithProgressForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, {Path.Combine(AppContext.BaseDirectory, "data", "imap_export.imp")})))
        Dim tool As InteractionMapTool = DirectCast([Global]._runCollection.CurrentRun, InteractionMapTool)
        For i As Integer = 0 To 11
            tool.CreatePeakGroupManual(i * 2, 0, 0)
        Next
        tool.RemovePeakGroup(1)
        Assert.Equal({"A: Peak group 9", "B: Peak group 9", "A: Peak group 10", "B: Peak group 10"}, tool.GetPeakCurves("9").Concat(tool.GetPeakCurves("10")).Select(Function(c) c.Name))
    End Sub
End Class
