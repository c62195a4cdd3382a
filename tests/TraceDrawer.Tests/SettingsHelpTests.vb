' Tests the preferences, help, licence key, about and factory menus of the main form, started
' through TestStart with the shared Global state. The help tests do not click in-process.
' RunBesideTheDocuments launches this same assembly under mono, where the Launcher module clicks
' one menu item or opens one file and presses the modal dialog's help button. The test then reads
' the log left in the temporary folder by the xdg-open on the child's PATH. The factory-tool tests
' first write a copy of the sample project with a NaN point and one curve event.
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports ZedGraph

''' <summary>
''' Preferences, help, licence key and factory menus, behind the licence check. The help documents
''' are looked up beside the executable (Application.StartupPath), which for the test host is the
''' SDK's folder: those tests run this assembly as a program from the output folder (Launcher) and
''' read what the opener's stand-in (stubs/bin/xdg-open) logged.
''' </summary>
Public Class SettingsHelpTests
    Inherits TestStart

    ''' <summary>
    ''' Returns the opener's log text, or an empty string if no log appears within 50 polls of 100
    ''' ms (about 5 s). The empty string then fails the caller's Assert.Matches.
    ''' </summary>
    Private Function RunBesideTheDocuments(ParamArray args() As String) As String
        ' The command is "mono" followed by the quoted path of this assembly in the output folder
        ' and each quoted argument, so a path containing spaces stays one argument.
        Dim start As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(AppContext.BaseDirectory, Path.GetFileName(Assembly.GetExecutingAssembly().Location))}.Concat(args).Select(Function(a) """" & a & """")))
        start.UseShellExecute = False
        ' The stubs/bin folder is appended to the inherited PATH, five levels up from the output
        ' folder, so the child process can find an xdg-open there.
        start.EnvironmentVariables("PATH") &= ":" & Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../../stubs/bin"))
        ' The log is read from _dir below, so the child's cache folder is pointed at the same
        ' per-test temporary folder.
        start.EnvironmentVariables("XDG_CACHE_HOME") = _dir
        Using launcher As Process = Process.Start(start)
            launcher.WaitForExit()
        End Using
        Dim log As String = Path.Combine(_dir, "xdg-open.log")
        ' The opener runs on its own after the hand-over.
        For i As Integer = 1 To 50
            If File.Exists(log) Then Return File.ReadAllText(log)
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

    <Fact>
    Public Sub PreferencesOkSavesTheFileTheNextStartReadsItAndNewRunsAndTheChartFollow()
        Start(_sample)
        ' The first modal dialog, the preferences dialog, gets the action. The message box that OK
        ' opens gets "No", so the runs already loaded are not updated.
        Click(_form._preferencesMenuItem,
              New Action(Of Form)(Sub(d)
                                      Dim preferencesD = DirectCast(d, PreferencesDialog)
                                      preferencesD._numberFormatTextbox.Text = "4"
                                      preferencesD._maximizeOpenDialogCheckBox.Checked = True
                                      preferencesD._xLogCheckBox.Checked = True
                                      preferencesD._okButton.PerformClick()
                                  End Sub), "No")

        ' Only message boxes add to _messages, so the preferences dialog itself contributes
        ' nothing here.
        Assert.Equal({"These preferences will apply to all new items." & vbNewLine & "Update all current items with these preferences as well?"}, _messages)
        ' The file lands under _dir because TestStart's constructor points XDG_CONFIG_HOME there.
        Assert.True(File.Exists(Path.Combine(_dir, "Gartelor Instruments AB", "TraceDrawer", "TraceDrawer.preferences")))
        ' A fresh Preferences(False) reads the saved file the way the next start would.
        Dim nextStart As New Preferences(False)
        Assert.Equal(4, nextStart.NumberOfDecimals)
        Assert.True(nextStart.MaximizedOpenDialog)
        Assert.True(nextStart.ChartAxisInfo.XAxisInfo.LogScale)

        ' Current runs keep their axes; a run opened now takes the new ones, and the chart shows it.
        Assert.False([Global]._runCollection("A").AxisInfo.XAxisInfo.LogScale)
        ' LoadFile opens the import dialog modally, so it is run through Answer and its OK button
        ' is pressed.
        Answer(Sub() _form.LoadFile(Path.Combine(AppContext.BaseDirectory, "data", "generic.txt")),
               New Action(Of Form)(Sub(d) DirectCast(d, OpenLTDataForm)._okButton.PerformClick()))
        Assert.Equal("generic", [Global]._runCollection.CurrentRun.DisplayName)
        Assert.True([Global]._runCollection.CurrentRun.AxisInfo.XAxisInfo.LogScale)
        ' _chart is read as a non-public instance property through reflection.
        Dim chart = DirectCast(GetType(MainForm).GetProperty("_chart", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(_form), ZedGraphControl)
        Assert.Equal(AxisType.Log, chart.GraphPane.XAxis.Type)
    End Sub

    <Fact>
    Public Sub HelpHandsHelpHtmlToTheOpener()
        ' Launcher clicks the menu item of this name, and the log line must name a path ending in
        ' Help/Help.html marked "(exists)".
        Assert.Matches("xdg-open: .*/Help/Help\.html \(exists\)", RunBesideTheDocuments("_helpDocumentMenuItem"))
    End Sub

    <Fact>
    Public Sub RegionalHelpListsTheFolderAndHandsTheFileToTheOpener()
        Dim folder As String = Path.Combine(AppContext.BaseDirectory, "Regional Help")
        ' The folder sits beside the executable, where the help documents are looked up. It is
        ' shared with other tests, so the Finally block removes it even if the assertion fails.
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "Guide.html"), "<html></html>")
        File.WriteAllText(Path.Combine(folder, "notes.txt"), "")
        Try
            ' Sub item 0 of the regional help menu is expected to open Guide.html, not notes.txt.
            Assert.Matches("xdg-open: .*/Regional Help/Guide\.html \(exists\)", RunBesideTheDocuments("_regionalHelpMenuItem", "0"))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ImportDialogHelpHandsItsDocumentToTheOpener()
        ' An existing file path makes Launcher open it, then click the import dialog's help button
        ' and cancel.
        Assert.Matches("xdg-open: .*/Open_LigandTracer\.html \(exists\)", RunBesideTheDocuments(Path.Combine(AppContext.BaseDirectory, "data", "legacy.rml")))
    End Sub

    <Fact>
    Public Sub AboutShowsTheConfiguredCompany()
        Start()
        ' The three configured values are saved here and restored before the assertions, so a
        ' failing assertion does not leave Global changed for later tests.
        Dim configured() As String = {[Global].COMPANY_NAME, [Global].COMPANY_LINK, [Global].CONFIG_VERSION}
        [Global].COMPANY_NAME = "Other Instruments AB"
        [Global].COMPANY_LINK = "www.other.example"
        [Global].CONFIG_VERSION = "7"
        Click(_form._aboutMenuItem)
        ' The about window is still open after Click returns. The timer answers only modal forms,
        ' so this window is modeless and found through Application.OpenForms.
        Dim about As AboutForm2 = Application.OpenForms.OfType(Of AboutForm2).Single()
        Dim shown = about.Controls.Cast(Of Control).Where(Function(c) c.Visible).Select(Function(c) c.Text).ToArray()
        about.Close()
        [Global].COMPANY_NAME = configured(0) : [Global].COMPANY_LINK = configured(1) : [Global].CONFIG_VERSION = configured(2)
        Assert.Contains("Other Instruments AB", shown)
        Assert.Contains("www.other.example", shown)
        Assert.Contains("7", shown)
    End Sub

    <Fact>
    Public Sub LicenseKeyRebuildsTheReadersOnOkAndOnlyInformsWithRunsLoaded()
        Start()
        Dim braverix As String = Path.Combine(AppContext.BaseDirectory, "data", "braverix.att")
        ' Cancelling the licence dialog must leave the file readers unchanged, so this extension
        ' stays unrecognised.
        Click(_form._licenseKeyMenuItem, "Cancel")
        Assert.False([Global]._applicationFormats.ValidExtension(braverix))

        ' OK with the state an accepted Braverix key would leave, set behind the check.
        Click(_form._licenseKeyMenuItem,
              New Action(Of Form)(Sub(d)
                                      Assert.IsType(Of LicenseForm)(d)
                                      ' The dialog is not filled in. The state an accepted key
                                      ' would leave is set directly, and then the dialog is closed
                                      ' with OK.
                                      [Global]._companyIds.Add(LicenseCheck.CompanyIdentification.Braverix)
                                      [Global]._factoryMode = True
                                      d.DialogResult = DialogResult.OK
                                  End Sub))
        Assert.True([Global]._applicationFormats.ValidExtension(braverix))
        ' Factory mode set inside the dialog shows the factory menu once OK is handled.
        Assert.True(_form._factoryMenuItem.Visible)

        _form.LoadFile(_sample)
        ' With a run loaded, the same menu shows only a message box, answered "OK". It is the
        ' single message, because the earlier licence dialogs added none.
        Click(_form._licenseKeyMenuItem, "OK")
        Assert.Equal({"To enable a license key change, create a new empty project."}, _messages)
    End Sub

    ''' <summary>
    ''' The sample project with a NaN in curve A1 and an event on it, for the factory tools, opened
    ''' in factory mode.
    ''' </summary>
    Private Sub StartInFactoryMode()
        Dim file As String = Path.Combine(_dir, "factory.ltv")
        ' Replaces the "20<tab>3.5" data point text with NaN, which the invalid-data test later
        ' reports.
        Dim xml As String = IO.File.ReadAllText(_sample).Replace("20" & vbTab & "3.5", "20" & vbTab & "NaN")
        Dim at As Integer = xml.IndexOf("<CurveEvents/>")
        ' The value 14 is the length of "<CurveEvents/>", so the empty element is replaced by one
        ' holding a single event on A1 at 12.346.
        IO.File.WriteAllText(file, xml.Substring(0, at) & "<CurveEvents><CurveEvent Name=""Ligand added"" Time=""12.346"" Curve=""A1""/></CurveEvents>" & xml.Substring(at + 14))
        ' Set before Start, because the factory menu must show when the form is built.
        ' TestStart.Dispose resets it.
        [Global]._factoryMode = True
        Start(file)
        Assert.True(_form._factoryMenuItem.Visible)
    End Sub

    <Fact>
    Public Sub ImapChecksumShowsTheChecksumOfTheExport()
        StartInFactoryMode()
        ' The file dialog receives the export path, and the message box that follows is answered
        ' "OK".
        Click(_form._imapChecksumMenuItem, Path.Combine(AppContext.BaseDirectory, "data", "imap_export.imp"), "OK")
        Assert.Contains("Checksum: 224599 (Added to clipboard)", Assert.Single(_messages))
    End Sub

    <Fact>
    Public Sub ViewCurveEventsListsTheEventsOfTheCurrentRun()
        StartInFactoryMode()
        ' Clicked directly, because the events dialog opens modeless and is found afterwards among
        ' the open forms.
        _form._viewEventsMenuItem.PerformClick()
        Dim dialog As CurveEventDialog = Application.OpenForms.OfType(Of CurveEventDialog).Single()
        Dim row = dialog._eventDataGridView.Rows(0)
        ' The time 12.346 is expected to be formatted as 12.35, with two decimals.
        Assert.Equal({"A1", "12.35", "Ligand added"}, {row.Cells(0).FormattedValue, row.Cells(1).FormattedValue, row.Cells(2).FormattedValue})
        dialog.Close()
    End Sub

    <Fact>
    Public Sub CheckForInvalidCurveDataNamesTheNaN()
        StartInFactoryMode()
        Click(_form._checkForInvalidCurveDataMenuItem, "OK")
        Assert.Equal("A1: NaN found at , 2" & Environment.NewLine, Assert.Single(_messages))
    End Sub
End Class

''' <summary>
''' This assembly run as a program (SettingsHelpTests.RunBesideTheDocuments): starts behind the
''' check, then clicks MainForm's menu item named args(0) (its sub item number args(1) when given),
''' or, when args(0) is a file, opens it and clicks the import dialog's Help button before
''' cancelling the dialog. Message boxes are closed.
''' </summary>
Public Module Launcher
    ''' <summary>
    ''' Sets the same Global state as TestStart.Licensed with one company id. There is no
    ''' Application.Run, so the timer ticks only inside the message loops of the modal dialogs that
    ''' LoadFile or PerformClick open.
    ''' </summary>
    Public Sub Main(args() As String)
        [Global]._companyIds.Add(LicenseCheck.CompanyIdentification.Gartelor)
        [Global]._preferences = New Preferences(False)
        FindAllOpenAndEvaluateItems()
        Dim form As New MainForm(Screen.PrimaryScreen)
        form.Show()
        Dim timer As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler timer.Tick,
            Sub()
                ' Picks the last visible modal form. Message boxes have no _helpButton and are
                ' simply cancelled.
                Dim dialog As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                If dialog Is Nothing Then Return
                ' The timer is stopped until the posted action runs, so the same dialog is not
                ' handled twice.
                timer.Stop()
                ' BeginInvoke runs the action after the tick returns. The action restarts the
                ' timer first, so a dialog opened by the help click can still be answered.
                dialog.BeginInvoke(New Action(Sub()
                                                  timer.Start()
                                                  Dim help As PropertyInfo = dialog.GetType().GetProperty("_helpButton", BindingFlags.NonPublic Or BindingFlags.Instance)
                                                  If help IsNot Nothing Then DirectCast(help.GetValue(dialog), Button).PerformClick()
                                                  dialog.DialogResult = DialogResult.Cancel
                                              End Sub))
            End Sub
        If File.Exists(args(0)) Then
            form.LoadFile(args(0))
        Else
            ' The menu item is read through reflection as a public or non-public instance property
            ' named by args(0).
            Dim item = DirectCast(GetType(MainForm).GetProperty(args(0), BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(form), MenuItem)
            ' args(1) is parsed with CInt as the index of a sub item.
            If args.Length > 1 Then item = item.MenuItems(CInt(args(1)))
            item.PerformClick()
        End If
        ' Reached only after every modal dialog has closed, because PerformClick and LoadFile
        ' return only then. The process then ends.
        form.Dispose()
    End Sub
End Module
