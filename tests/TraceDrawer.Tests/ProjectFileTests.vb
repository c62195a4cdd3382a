' Exercises opening, saving, merging, New and Exit through MainForm's menu items, using the Start,
' Click, Answer and _messages helpers of the TestStart base. Each test starts the application,
' usually on the two-run sample project. It clicks menu items, and the strings after the item are
' the answers given to the dialogs that item opens. It then checks the global run collection, the
' window title, the undo menu text and the collected message texts. Files the tests write go under
' _dir. Copy gives a test its own copy of the sample, so attributes and overwrites never reach the
' shared file.
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports Xunit
Imports ZedGraph

''' <summary>
''' Starts TraceDrawer behind the licence check (with the state a Gartelor key leaves) and runs the
''' project-file jobs through MainForm's own menus. A timer answers the modal dialogs they open.
''' </summary>
Public Class ProjectFileTests
    Inherits TestStart

    ''' <summary>
    ''' Copies the sample into the test folder under a new name. File.Copy throws if that name
    ''' already exists there, so each name can be used once per test.
    ''' </summary>
    Private Function Copy(name As String) As String
        Dim file As String = Path.Combine(_dir, name)
        IO.File.Copy(_sample, file)
        Return file
    End Function

    ''' <summary>
    ''' Serializes the collection into a fresh XmlDocument and keeps only the OuterXml of its Runs
    ''' child. Comparing this string before and after a round trip catches any run data lost or
    ''' changed by save and open.
    ''' </summary>
    Private Shared Function RunsXml(collection As RunCollection) As String
        Return collection.CreateRunCollectionElement(New XmlDocument, False, New ProgressForm("test"))("Runs").OuterXml
    End Function

    ''' <summary>
    ''' Returns the IDs in collection order, so the array asserts also check the order of the runs.
    ''' </summary>
    Private Shared Function RunIds() As String()
        Return [Global]._runCollection.GetRuns.Cast(Of Run).Select(Function(r) r.ID).ToArray()
    End Function

    <Fact>
    Public Sub StartBehindTheCheckOpensTheMainWindowWithTheFirstArgument()
        Start(_sample)

        ' Strips the & accelerator markers, so "&File" compares as "File".
        Dim menus = _form.Menu.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text.Replace("&", "")).ToArray()
        Assert.Contains("File", menus)
        Assert.Contains("Edit", menus)
        Assert.True(_form._toolBar.Buttons.Count >= 7)
        Assert.Equal({"A", "B"}, RunIds())
        Assert.Equal("TraceDrawer - " & _sample, _form.Text)
        ' _chart is a non-public property of MainForm, so it is read by reflection.
        Dim chart = DirectCast(GetType(MainForm).GetProperty("_chart", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_form), ZedGraphControl)
        ' The chart shows run A's two curves, together with its "Start" text object and an arrow,
        ' which is what the started project is expected to draw.
        Assert.Equal({"A1", "A2"}, chart.GraphPane.CurveList.Select(Function(c) c.Label.Text).ToArray())
        Assert.Contains(chart.GraphPane.GraphObjList, Function(o) TypeOf o Is TextObj AndAlso DirectCast(o, TextObj).Text = "Start")
        Assert.Contains(chart.GraphPane.GraphObjList, Function(o) TypeOf o Is ArrowObj)
    End Sub

    <Fact>
    Public Sub NewGivesAnEmptyProject()
        Start(_sample)
        ' No answer is passed, because the sample is unchanged at this point and nothing needs to
        ' be saved.
        Click(_form._newMenuItem)
        Assert.Equal(0, [Global]._runCollection.Count)
        Assert.Equal("New", [Global]._runCollection.FileName)
    End Sub

    <Fact>
    Public Sub SaveAsWritesEncryptedAndOpenReadsItBack()
        Start(_sample)
        Dim saved As String = Path.Combine(_dir, "saved.ltv")
        Dim before As String = RunsXml([Global]._runCollection)

        Click(_form._saveAsMenuItem, saved)
        ' The first byte not being '<' shows the saved file is not plain XML text.
        Assert.NotEqual(AscW("<"c), File.ReadAllBytes(saved)(0))
        ' New empties the collection in between, so anything found after Open must come from the
        ' saved file.
        Click(_form._newMenuItem)
        Click(_form._openMenuItem, saved)

        Assert.Equal(saved, [Global]._runCollection.FileName)
        Assert.Equal({"A", "B"}, RunIds())
        Dim runA As Run = [Global]._runCollection("A")
        Assert.Equal(2, runA.Curves.Count)
        Assert.Single(runA.TextBoxes)
        Assert.Single(runA.Arrows)
        ' The Runs XML matching the snapshot taken before saving is the full round-trip check,
        ' beyond the counts above.
        Assert.Equal(before, RunsXml([Global]._runCollection))
    End Sub

    <Fact>
    Public Sub OpenOfABrokenFileNamesTheFile()
        Start()
        Dim broken As String = Path.Combine(_dir, "broken.ltv")
        ' The XML stops after two open tags, so loading must fail. The single message, closed with
        ' "OK", has to name the file.
        File.WriteAllText(broken, "<RunCollection><Runs>")
        Click(_form._openMenuItem, broken, "OK")
        Assert.Contains("broken.ltv", Assert.Single(_messages))
    End Sub

    <Fact>
    Public Sub OpenReadsAVersion1CurveInterval()
        Start()
        Dim old As String = Path.Combine(_dir, "old.ltv")
        Dim xml As String = File.ReadAllText(_sample)
        ' Swaps the sample's empty CurveIntervals element for one version-1 interval on A1 from 0
        ' to 20. If the sample lacked "<CurveIntervals/>", IndexOf would return -1 and Remove
        ' would throw.
        Dim at As Integer = xml.IndexOf("<CurveIntervals/>")
        File.WriteAllText(old, xml.Remove(at, "<CurveIntervals/>".Length).Insert(at, "<CurveIntervals><CurveInterval Version=""1"" Name=""I"" Start=""0"" End=""20"" Curve=""A1"" Mean=""2"" NumberOfPoints=""3"" BaseInterval=""""/></CurveIntervals>"))
        Click(_form._openMenuItem, old, "OK")
        Assert.Empty(_messages)
        Dim interval As CurveInterval = [Global]._runCollection("A").GetCurve("A1")("I")
        ' The interval attributes carry no minimum or maximum, so 1.0 and 3.5 are derived on
        ' opening from curve A1 over the interval.
        Assert.Equal({1.0, 3.5}, {interval.MinValue, interval.MaxValue})
    End Sub

    <Fact>
    Public Sub MergeRenamesClashingRunsRefusesItselfAndUndoes()
        Start(_sample)
        Dim other As String = Copy("other.ltv")

        ' The first file offered is the open project itself; it is refused with a message closed
        ' by "OK". Then the copy is offered and merged.
        Click(_form._openAndMergeMenuItem, _sample, "OK", other)

        Assert.Equal({"Cannot merge file with itself."}, _messages)
        ' The merged runs clash with A and B, so they get the IDs A(1) and B(1), while the display
        ' name becomes "Run A(2)".
        Assert.Equal({"A", "B", "A(1)", "B(1)"}, RunIds())
        Assert.Equal("Run A(2)", [Global]._runCollection("A(1)").DisplayName)
        Assert.Equal("&Undo 'Merge file " & other & "'", _form._undoMenuItem.Text)
        ' Undo takes the collection back to the two original runs, and redo brings back all four.
        Click(_form._undoMenuItem)
        Assert.Equal({"A", "B"}, RunIds())
        Click(_form._redoMenuItem)
        Assert.Equal(4, [Global]._runCollection.Count)
    End Sub

    <Fact>
    Public Sub ReadOnlyFileBlocksAPlainSave()
        Dim file As String = Copy("readonly.ltv")
        ' The attribute is set before Start, so the project is opened from a file that cannot be
        ' written.
        IO.File.SetAttributes(file, FileAttributes.ReadOnly)
        Start(file)
        Click(_form._saveMenuItem, "OK")
        Assert.Contains("read only", Assert.Single(_messages))
        ' The file text still equals the sample, showing the blocked save wrote nothing.
        Assert.Equal(IO.File.ReadAllText(_sample), IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub NewKeepsTheProjectWhenItsSaveIsBlocked()
        Dim file As String = Copy("readonly.ltv")
        IO.File.SetAttributes(file, FileAttributes.ReadOnly)
        Start(file)
        ' Changing the description makes the project dirty, so New asks to save. "Yes" attempts
        ' the save, which fails on the read-only file, and "OK" closes that message. The runs must
        ' still be there.
        [Global]._runCollection.Description = "changed"
        Click(_form._newMenuItem, "Yes", "OK")
        Assert.Contains("read only", _messages.Last())
        Assert.Equal({"A", "B"}, RunIds())
    End Sub

    <Fact>
    Public Sub ExitChecksDirtyThenSavesTheSessionForTheNextStart()
        Start()
        ' These values are set before exiting; the second Start must restore them from the saved
        ' session.
        _form._leftPanel.Width = 321
        [Global]._workingDirectory = Path.GetTempPath()
        [Global]._runCollection.Description = "changed"

        ' "Cancel" to the save question keeps the window open. "No" discards the change and lets
        ' it close.
        Click(_form._exitMenuItem, "Cancel")
        Assert.False(_form.IsDisposed)
        Click(_form._exitMenuItem, "No")
        Assert.True(_form.IsDisposed)

        ' A second Start in the same test reads the session the exit wrote.
        Start()
        Assert.Equal(321, _form._leftPanel.Width)
        Assert.Equal(Path.GetTempPath(), [Global]._workingDirectory)
    End Sub

    <Fact>
    Public Sub UndoStackSizeOneKeepsOnlyTheLastPoint()
        Start(_sample)
        ' With two undo points, the menu names only the latest one.
        _form.AddUndoPoint("First")
        _form.AddUndoPoint("Second")
        Assert.Equal("&Undo 'Second'", _form._undoMenuItem.Text)

        ' Sets the undo stack combo to index 1 and confirms. "No" answers the question that
        ' follows the dialog.
        Click(_form._preferencesMenuItem,
              New Action(Of Form)(Sub(d)
                                      DirectCast(d, PreferencesDialog)._undoStackComboBox.SelectedIndex = 1
                                      DirectCast(d, PreferencesDialog)._okButton.PerformClick()
                                  End Sub), "No")
        Click(_form._undoMenuItem)
        ' After one undo, nothing remains to undo to, so only the last point was kept.
        Assert.Equal("", [Global]._runCollection.NextUndoStateId)
    End Sub

    ''' <summary>
    ''' A fitted and finalized Kinetics competition item (ligand 1 and 2 from 10 s) comes back from
    ''' Save As and Open with its model, results and finalized state.
    ''' </summary>
    <Fact>
    Public Sub SavedCompetitionItemOpensWithItsModelResultsAndFinalizedState()
        Start(_sample)
        ' Adds the competition item on run A and drives its tab page. Two concentrations, both at
        ' time 10, are entered one per step, then the model is chosen, fitted and finalized.
        Dim item As KineticsCompetition = DirectCast(AddEvaluation("Kinetics competition", [Global]._runCollection("A")), KineticsCompetition)
        Dim page As KineticsCompetitionTabPageForm = Field(Of KineticsCompetitionTabPageForm)(item, "_kineticsForm")
        For Each concentration As String In {"1e-8", "2e-8"}
            page._timeTextBox.Text = "10"
            page._concentrationTextBox.Text = concentration
            Click(page._addConcButton)
            Click(page._nextButton)
        Next
        page._modelComboBox.SelectedItem = "OneOneSelfCompetition"
        Click(page._fitButton)
        Click(page._finalizeButton)
        ' Sorts the result names so Hashtable order cannot matter. Each line is a name followed by
        ' the concatenated save strings of its results.
        Dim results = Function(k As KineticsCompetition) String.Join(vbLf, k.FitResults.Keys.Cast(Of String).OrderBy(Function(n) n).Select(Function(n) n & String.Concat(DirectCast(k.FitResults(n), ArrayList).Cast(Of Result).Select(Function(r) r.GetSaveString))))
        Dim fitted As String = results(item)
        Dim saved As String = Path.Combine(_dir, "saved.ltv")
        Click(_form._saveAsMenuItem, saved)
        Click(_form._newMenuItem)
        Click(_form._openMenuItem, saved)

        Assert.Empty(_messages)
        ' Single fails if opening produced no competition item or more than one.
        Dim back As KineticsCompetition = [Global]._runCollection.GetRuns.OfType(Of KineticsCompetition).Single()
        Assert.Equal({"OneOneSelfCompetition", "True"}, {back.EvaluationType, CStr(back.Finalized)})
        ' Requiring "A1 fitted" ensures the fit produced results, so the equality below is not
        ' between two empty strings.
        Assert.Contains("A1 fitted", fitted)
        Assert.Equal(fitted, results(back))
    End Sub

    ''' <summary>
    ''' A Kinetics competition item made on a run without curves has no fit arguments yet; Save As
    ''' still writes the project.
    ''' </summary>
    <Fact>
    Public Sub SaveAsKeepsACompetitionItemWithoutCurves()
        Start()
        ' The run has no curves and is added through MainForm's non-public AddRunListToCollection.
        ' The competition item is then made on it.
        Dim run As New Run("Empty", True, [Global]._preferences.ChartFontInfoClone, [Global]._preferences.ChartAxisInfoClone)
        GetType(MainForm).GetMethod("AddRunListToCollection", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(_form, {New ArrayList From {run}})
        AddEvaluation("Kinetics competition", run)
        Dim saved As String = Path.Combine(_dir, "saved.ltv")
        Click(_form._saveAsMenuItem, saved, "OK")

        Assert.Empty(_messages)
        ' The file name switching to the new path shows Save As completed.
        Assert.Equal(saved, [Global]._runCollection.FileName)
    End Sub

    ''' <summary>
    ''' With the SOAP preference, a plain save over a longer earlier version of the file leaves none
    ''' of its old bytes behind: the project opens again.
    ''' </summary>
    <Fact>
    Public Sub SoapSaveOverALongerFileOpensAgain()
        ' A separate copy is used because this test overwrites the file twice.
        Dim file As String = Copy("soap.ltv")
        Start(file)
        [Global]._preferences.SOAPFileFormat = True
        ' The 10000-character description makes the first SOAP save long. The second, short save
        ' must truncate the file, otherwise the leftover tail would break the Open below.
        [Global]._runCollection.Description = New String("x"c, 10000)
        Click(_form._saveMenuItem)
        [Global]._runCollection.Description = "short"
        Click(_form._saveMenuItem)
        Click(_form._newMenuItem)
        Click(_form._openMenuItem, file, "OK")

        Assert.Empty(_messages)
        Assert.Equal("short", [Global]._runCollection.Description)
        Assert.Equal({"A", "B"}, RunIds())
    End Sub

    ''' <summary>A save in SOAP or binary format that fails (its folder does not exist) leaves the project dirty.</summary>
    <Theory>
    <InlineData(RunCollection.FileFormat.SOAP)>
    <InlineData(RunCollection.FileFormat.Binary)>
    Public Sub FailedSaveLeavesTheProjectDirty(format As RunCollection.FileFormat)
        Start(_sample)
        [Global]._runCollection.Description = "changed"
        ' The "missing" folder is never created, so writing there fails.
        Dim missing As String = Path.Combine(_dir, "missing", "saved.ltv")
        ' Calls Save directly with the format under test, expecting a RunCollectionException
        ' rather than a dialog.
        Assert.Throws(Of RunCollectionException)(Sub() [Global]._runCollection.Save(missing, format, False, New ProgressForm("test")))
        Assert.True([Global]._runCollection.IsDirty)
    End Sub
End Class
