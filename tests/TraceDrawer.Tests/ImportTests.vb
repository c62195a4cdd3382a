' Every file reader is tested the way "Add run…" opens files: the application's format handler
' picks the reader by file extension and returns the items it made. AddRun drives the modal
' dialogs with a timer. A message box has its text recorded and is closed. A preview dialog is
' prepared once and then gets OK, or Cancel if a message box appeared during this call. Licensed
' sets the licence each reader needs and starts from an empty run collection. Most tests read
' hand-made files from data/; two build .sdf files with Stor, and one asks for simulated data
' through its own dialog.
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Storage
Imports Xunit

''' <summary>
''' "Add run…" for every reader: OpenFormatHandler picks the reader by the file's extension, as
''' MainForm.OpenData does, and a timer answers the reader's preview dialog and its message boxes.
''' The sample files in data/ are hand-made in the layout each reader parses.
''' </summary>
Public Class ImportTests
    Inherits TestStart

    ''' <summary>
    ''' Sample files are looked up next to the test assembly, under data/.
    ''' </summary>
    Private Shared Function Data(name As String) As String
        Return Path.Combine(AppContext.BaseDirectory, "data", name)
    End Function

    ''' <summary>
    ''' After the base licence setup, the run collection is replaced with an empty one, so runs left
    ''' by earlier tests cannot trigger the "already added" refusal.
    ''' </summary>
    Private Shared Overloads Sub Licensed(id As LicenseCheck.CompanyIdentification)
        TestStart.Licensed(id)
        [Global]._runCollection = New RunCollection("New", "")
    End Sub

    ''' <summary>
    ''' Opens the file as "Add run…" does. A message box has its text kept in _messages and is
    ''' closed; the preview dialog gets prepare once and then OK, or Cancel once a message box came
    ''' up over it.
    ''' </summary>
    Private Function AddRun(file As String, Optional prepare As Action(Of Form) = Nothing) As ArrayList
        ' Remembers the dialog that last got prepare, so a dialog clicked again on a later tick is
        ' not prepared twice.
        Dim prepared As Form = Nothing
        ' Set while a click is queued, so later ticks do not queue a second click on the same
        ' dialog.
        Dim clicking As Boolean
        ' The baseline count, so only message boxes raised during this call switch the answer to
        ' Cancel.
        Dim messagesBefore As Integer = _messages.Count
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' The last visible modal form is the most recently opened one, so a message box
                ' over the preview is answered before the preview.
                Dim dialog As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                If dialog Is Nothing Then Return
                ' A form with the private message-text field is treated as a message box; preview
                ' dialogs lack the field.
                Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                If text IsNot Nothing Then
                    _messages.Add(CStr(text.GetValue(dialog)))
                    dialog.Close()
                    Return
                End If
                If clicking Then Return
                clicking = True
                ' With _messages at 2 on entry, a warning during the call brings the count to 3,
                ' so the next preview gets Cancel instead of OK.
                Dim button As String = If(_messages.Count > messagesBefore, "_cancelButton", "_okButton")
                ' Clicked after this tick returns: Mono's timer does not tick again while its
                ' handler runs, and a message box may come up from the click.
                dialog.BeginInvoke(
                    Sub()
                        If prepared IsNot dialog AndAlso prepare IsNot Nothing Then prepare(dialog)
                        prepared = dialog
                        ' Searches child controls recursively; indexing (0) throws if the dialog
                        ' has no button of that name.
                        DirectCast(dialog.Controls.Find(button, True)(0), Button).PerformClick()
                        ' Cleared after the click returns, so the next tick can answer another
                        ' dialog.
                        clicking = False
                    End Sub)
            End Sub
        timer.Start()
        Try
            ' The timer is disposed in Finally so it cannot answer dialogs from later tests, even
            ' when OpenFile throws.
            Return [Global]._applicationFormats.OpenFile(New Form, file, False)
        Finally
            timer.Dispose()
        End Try
    End Function

    Private Function AddOneRun(file As String) As Run
        ' Fails unless the reader returned exactly one item, and that item must be a Run.
        Return DirectCast(Assert.Single(AddRun(file)), Run)
    End Function

    Private Shared Function Names(run As Run) As String()
        Return run.Curves.Cast(Of Curve).Select(Function(c) c.Name).ToArray()
    End Function

    <Fact>
    Public Sub LigandTracer2XmlGivesItsCurvesWithTheUserEvent()
        Licensed(LicenseCheck.CompanyIdentification.Gartelor)
        Dim run As Run = AddOneRun(Data("lt2.ltr"))
        Assert.Equal({"A1", "A2"}, Names(run))
        Dim a2 As Curve = run.GetCurve("A2")
        Assert.Equal({0.0, 60, 120}, a2.XArray)
        Assert.Equal({20.0, 25, 31}, a2.YArray)
        Assert.Equal("Ligand added", DirectCast(a2.CurveEvents(0), CurveEvent).Name)
        Assert.Empty(_messages)
    End Sub

    <Fact>
    Public Sub LegacyRmlGivesPeakMinusBackgroundPerBlock()
        Licensed(LicenseCheck.CompanyIdentification.Gartelor)
        Dim run As Run = AddOneRun(Data("legacy.rml"))
        Dim curve As Curve = DirectCast(Assert.Single(run.Curves), Curve)
        Assert.Equal("Max-Min", curve.Name)
        Assert.Equal({0.0, 10, 20}, curve.XArray)
        Assert.Equal({90.0, 140, 170}, curve.YArray)
    End Sub

    <Theory>
    <InlineData("lt_sequential.txt", "A1|A2", "10|12|15")>
    <InlineData("lt_sidebyside.txt", "A|B", "10|12|15")>
    <InlineData("lt_raw.txt", "Position 0|Position 1", "100|101|150|170")>
    <InlineData("scrubber.txt", "Curve1|Curve2", "1|1.5|1.8")>
    <InlineData("clamp.txt", "Conc. 1e-9 (M)|Conc. 2e-9 (M)", "10|11|13")>
    <InlineData("generic.txt", "A|B", "1|1.5|1.8")>
    <InlineData("imap_export.txt", "A|B", "0|5|8")>
    Public Sub TabSeparatedFormsGiveTheirCurves(file As String, curves As String, firstCurveY As String)
        Licensed(LicenseCheck.CompanyIdentification.Gartelor)
        Dim run As Run = AddOneRun(Data(file))
        ' Names are sorted because readers may order curves differently; the expected lists are
        ' already in order, and their first name picks the curve whose Y values are checked.
        Assert.Equal(curves.Split("|"c), Names(run).OrderBy(Function(n) n).ToArray())
        Assert.Equal(firstCurveY.Split("|"c).Select(AddressOf Double.Parse), run.GetCurve(curves.Split("|"c)(0)).YArray)
    End Sub

    <Fact>
    Public Sub BraverixGivesBothChannelsWithTheInjection()
        Licensed(LicenseCheck.CompanyIdentification.Braverix)
        Dim run As Run = AddOneRun(Data("braverix.att"))
        Assert.Equal({"Ch1", "Ch2"}, Names(run))
        ' The dialog's data reduction is on by default and averages each three of the 11 points.
        Assert.Equal({1.0, 4, 7, 9.5}, run.GetCurve("Ch1").XArray)
        Assert.Equal("Lig", DirectCast(run.GetCurve("Ch1").CurveEvents(0), CurveEvent).Name)
    End Sub

    <Theory>
    <InlineData(LicenseCheck.CompanyIdentification.TaldaVex, "sample.bne")>
    <InlineData(LicenseCheck.CompanyIdentification.Garvanor, "sample.trc")>
    Public Sub EncryptedExportsGiveTheirCurves(id As LicenseCheck.CompanyIdentification, file As String)
        Licensed(id)
        Dim run As Run = AddOneRun(Data(file))
        ' Both encrypted formats are expected to give the same two curves.
        Assert.Equal({"Spot1 ch1", "Spot2 ch1"}, Names(run))
        Assert.Equal({3.0, 4.5, 5}, run.GetCurve("Spot2 ch1").YArray)
    End Sub

    <Fact>
    Public Sub LfcGivesOneRunPerTarget()
        Licensed(LicenseCheck.CompanyIdentification.LFC)
        Dim runs As ArrayList = AddRun(Data("sample.lfc"))
        ' Names are flattened across runs; with two runs and two names, each run holds one curve.
        Assert.Equal({"Spot1 ch1", "Spot2 ch1"}, runs.Cast(Of Run).SelectMany(AddressOf Names).ToArray())
        Assert.Equal(2, runs.Count)
    End Sub

    <Fact>
    Public Sub Xpr36AdatIsReadAsTabbedColumns()
        Licensed(LicenseCheck.CompanyIdentification.XPR36)
        Dim run As Run = AddOneRun(Data("xpr36.adat"))
        Assert.Equal({"S1", "S2"}, Names(run).OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub IxsaNiaSdfWrittenWithStorGivesItsChannelsPerCycleAndKeepsThemPastAnAppMessage()
        Licensed(LicenseCheck.CompanyIdentification.Jalsanix)
        AppSettings.gSet.FileName = Path.GetTempFileName()
        Dim stor As New Stor()
        stor.Init({"Ch1", "Ch2"}, {"Spr"}, {"RU"})
        stor.AddSample(New Double(,) {{0, 10}, {0, 20}})
        ' Opens a cycle on channels 0 and 1; the curves come back named by cycle and channel, as
        ' "Cy1 Ch1".
        stor.AddInjectionStartCycle("cycle", {0, 1})
        stor.AddSample(New Double(,) {{1, 12.5}, {1, 19}})
        ' An application message has no channel list: it gets no marker, and the curves stay
        stor.AddAppMessage("pump restarted")
        stor.AddSample(New Double(,) {{2, 15}, {2, 18}})
        Dim file As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".sdf")
        Assert.True(stor.SaveBinaryFile(file))

        Dim runs As ArrayList = AddRun(file)
        Assert.Empty(_messages)
        ' Only the first two names are checked.
        Assert.Equal({"Cy1 Ch1", "Cy1 Ch2"}, runs.Cast(Of Run).SelectMany(AddressOf Names).Take(2).ToArray())
    End Sub

    <Fact>
    Public Sub IxsaNiaSdfWithTwoCycleEndsInARowGivesACycleForEach()
        Licensed(LicenseCheck.CompanyIdentification.Jalsanix)
        AppSettings.gSet.FileName = Path.GetTempFileName()
        Dim stor As New Stor()
        stor.Init({"Ch1", "Ch2"}, {"Spr"}, {"RU"})
        stor.AddSample(New Double(,) {{0, 10}, {0, 20}})
        stor.AddInjectionStartCycle("cycle", {0, 1})
        stor.AddSample(New Double(,) {{1, 12.5}, {1, 19}})
        ' Two stops come in a row with a sample between them; the second must still give a cycle
        ' of its own, Cy2.
        stor.AddInjectionStopCycle("end", {0, 1})
        stor.AddSample(New Double(,) {{2, 15}, {2, 18}})
        stor.AddInjectionStopCycle("end", {0, 1})
        stor.AddSample(New Double(,) {{3, 16}, {3, 17}})
        Dim file As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".sdf")
        Assert.True(stor.SaveBinaryFile(file))

        Dim runs As ArrayList = AddRun(file)
        Assert.Empty(_messages)
        Assert.Contains("Cy2 Ch1", runs.Cast(Of Run).SelectMany(AddressOf Names))
    End Sub

    <Theory>
    <InlineData("imap_export.imp")>
    <InlineData("imap_legacy.imp")>
    Public Sub InteractionMapFileGivesAnEvaluationItem(file As String)
        Licensed(LicenseCheck.CompanyIdentification.InteractionMap)
        Dim tool As InteractionMapTool = DirectCast(Assert.Single(AddRun(Data(file))), InteractionMapTool)
        ' Curves whose names end in "fitted" are left out, so only the read curves are compared.
        Assert.Equal({"A", "B"}, Names(tool).Where(Function(n) Not n.EndsWith("fitted")).ToArray())
    End Sub

    <Fact>
    Public Sub FileWithoutCurvesGivesItsMessage()
        Licensed(LicenseCheck.CompanyIdentification.Gartelor)
        ' A refused file gives a list holding one Nothing, not an empty list.
        Assert.Null(Assert.Single(AddRun(Data("nocurves.txt"))))
        Assert.Contains("do not contain any recognizable curves", Assert.Single(_messages))
    End Sub

    <Fact>
    Public Sub RunAlreadyAddedIsRefused()
        Licensed(LicenseCheck.CompanyIdentification.Gartelor)
        ' The first read is put into the collection, so reading the same file a second time meets
        ' the duplicate check.
        [Global]._runCollection.AddRun(AddOneRun(Data("generic.txt")))
        Assert.Null(Assert.Single(AddRun(Data("generic.txt"))))
        Assert.StartsWith("The run has already been added.", Assert.Single(_messages))
    End Sub

    <Fact>
    Public Sub EveryModelOfAddSimulatedDataGivesSimulatedCurves()
        Licensed(LicenseCheck.CompanyIdentification.Gartelor)
        ' Each model index of the combo is tried; prepare selects it and generates data before the
        ' timer clicks OK.
        For model As Integer = 0 To 3
            Dim run As Run = DirectCast(Assert.Single(AddRun("simulation.simulation",
                Sub(dialog)
                    Dim form As OpenSimulatedDataForm = DirectCast(dialog, OpenSimulatedDataForm)
                    form._modelComboBox.SelectedIndex = model
                    form._generateButton.PerformClick()
                End Sub)), Run)
            Assert.NotEmpty(run.Curves)
            ' Each simulated curve must have more than one point.
            Assert.All(run.Curves.Cast(Of Curve), Sub(c) Assert.True(c.NumberOfPoints > 1))
        Next
        Assert.Empty(_messages)
    End Sub

    <Fact>
    Public Sub SimulatingDataProgressFormHoldsTheElapsedTimeRow()
        ' The progress dialog of the simulated-data job: timed, without an abort button. Measured
        ' before Show: Mono sizes the designed client area without the caption bar and takes the
        ' bar's height out of it once the form is shown.
        Using progress As New ProgressForm("Simulating data", False, True)
            ' The bottoms of both labels of the time row must fall within the client height.
            Assert.InRange(progress._timeLabel.Bottom, 0, progress.ClientSize.Height)
            Assert.InRange(progress._timeNameLabel.Bottom, 0, progress.ClientSize.Height)
        End Using
    End Sub

    <Fact>
    Public Sub OldRawXmlRmlGivesPeakMinusBackgroundPerBlock()
        Licensed(LicenseCheck.CompanyIdentification.Gartelor)
        Dim run As Run = AddOneRun(Data("lt_old.rml"))
        Dim curve As Curve = DirectCast(Assert.Single(run.Curves), Curve)
        Assert.Equal("Max-Min", curve.Name)
        Assert.Equal({0.0, 10, 20}, curve.XArray)
        Assert.Equal({90.0, 148, 180}, curve.YArray)
    End Sub
End Class
