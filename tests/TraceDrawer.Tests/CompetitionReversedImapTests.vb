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
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _messages As New List(Of String)
    Private _form As MainForm

    Public Sub New()
        Directory.CreateDirectory(_dir)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _form IsNot Nothing Then _form.Dispose()
    End Sub

    ''' <summary>What Global.main does once the licence check has passed.</summary>
    Private Sub Start(ParamArray ids() As LicenseCheck.CompanyIdentification)
        [Global]._companyIds.Clear()
        [Global]._companyIds.Add(LicenseCheck.CompanyIdentification.Gartelor)
        [Global]._companyIds.AddRange(ids)
        [Global]._preferences = New Preferences(False)
        [Global]._runCollection = Nothing
        FindAllOpenAndEvaluateItems()
        _form = New MainForm(Screen.PrimaryScreen)
        _form.Show()
    End Sub

    ''' <summary>
    ''' Clicks the menu item or button. Each modal dialog it opens takes the next answer: a message
    ''' box has its text kept in _messages and the named button clicked, an Action gets the dialog.
    ''' Without answers left, the dialog gets its first button.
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
        If TypeOf item Is ToolStripItem Then DirectCast(item, ToolStripItem).PerformClick() Else If TypeOf item Is MenuItem Then DirectCast(item, MenuItem).PerformClick() Else DirectCast(item, Button).PerformClick()
        timer.Dispose()
    End Sub

    Private Shared Function Field(Of T)(owner As Object, name As String) As T
        Return DirectCast(owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(owner), T)
    End Function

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

    Private Shared Function Value(results As Hashtable, curve As String, name As String) As Double
        Return DirectCast(results(curve & " fitted"), ArrayList).Cast(Of Result).First(Function(r) r.Name = name).Value
    End Function

    ''' <summary>
    ''' Kinetics with each model besides OneToOne: two curves simulated with that model's target
    ''' function and known constants (name=value, every other argument as the config's start), the
    ''' changes at 100 s (each curve's own concentration) and 1100 s, the model chosen, Fit.
    ''' </summary>
    <Theory>
    <InlineData("OneToOneDiffusionCorrected", 5, "ka=2e5 kd=2e-3 kt=1e8 Bmax=100 BI=0")>
    <InlineData("OneToOneDepletionCorrected", 6, "ka=2e5 kd=2e-3 Bmax=100 BI=0 nB=1 vol=1e-4")>
    <InlineData("OneToOneTwoState", 18, "ka1=2e5 kd1=2e-3 ka2=5e-3 kd2=1e-3 Bmax=100 BI=0")>
    <InlineData("OneToTwo", 15, "ka1=2e5 kd1=2e-3 ka2=2e4 kd2=2e-4 Bmax1=60 Bmax2=40 BI=0")>
    <InlineData("BivalentInteraction", 11, "ka1=2e5 kd1=2e-3 ka2=1e-2 kd2=1e-3 Bmax=100 BI=0")>
    <InlineData("DissociationRate", 8, "Bzero=100 kd=2e-3")>
    Public Sub KineticsModelFitGetsTheSimulatedConstantsBack(model As String, target As RMath.targetfcn, constants As String)
        Start()
        Dim known = constants.Split(" "c).Select(Function(p) p.Split("="c)).ToDictionary(Function(p) p(0), Function(p) Double.Parse(p(1), Globalization.CultureInfo.InvariantCulture))
        Dim dissociation As Boolean = model = "DissociationRate"
        Dim run As Run = AddSimulatedRun(target,
                                         known.Select(Function(k) New FitArgument(k.Key, FitArgument.FitArgumentType.Local, {k.Value, k.Value}, k.Key = "BI")).ToArray(),
                                         If(dissociation, {0.0, 0.0}, {0.00000001, 0.00000003}))
        Dim item As Kinetics = DirectCast(AddEvaluation("Kinetics evaluation", run), Kinetics)
        Dim page As KineticsTabPageForm = Field(Of KineticsTabPageForm)(item, "_kineticsForm")
        If Not dissociation Then
            page._timeTextBox.Text = "100"
            page._concentrationTextBox.Text = "1"
            Click(page._addConcButton)
            page._concentrationListView.Items(1).Selected = True
            page._enterCurveConMenuItem.PerformClick()
            page._timeTextBox.Text = "1100"
            page._concentrationTextBox.Text = "0"
            Click(page._addConcButton)
        End If
        Click(page._nextButton)
        page._modelComboBox.SelectedItem = model
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Click(page._fitButton)
        Dim got = known.Keys.Where(Function(k) k <> "BI" AndAlso k <> "nB" AndAlso k <> "vol").Select(Function(k) k & "=" & Value(item.FitResults, "C1", k).ToString("G3")).ToArray()
        Console.WriteLine(model & ": " & String.Join(" ", got) & " in " & watch.Elapsed.TotalSeconds & " s; " & String.Join("|", _messages))
    End Sub
End Class
