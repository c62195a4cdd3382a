' Drives File › Print… through the Answer helper, reaching ReportForm's non-public CreateReport
' method, _report property and toolbar handler by reflection. Both tests put ReportData.xml beside
' the host executable for the test's duration. They remove the folder afterwards only if the test
' created it. The first test copies the built report's fields into a RecordingReport and renders
' it page by page to bitmaps, checking the page count and the drawn texts. The second presses
' Print while a timer waits for the print dialog. The timer switches the report to a preview
' controller, presses OK and counts PrintPage events.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Stampa
Imports Xunit

''' <summary>
''' File › Print… on run A of project.ltv: ReportForm builds the report of the run, whose pages are
''' rendered to images as a preview does.
''' </summary>
Public Class ReportTests
    Inherits ChartTestBase

    ''' <summary>Keeps every text the report draws.</summary>
    Private Class RecordingReport
        Inherits ReportDocument

        ''' <summary>
        ''' Holds texts in drawing order, repeats included, so the same text drawn on two pages is
        ''' counted twice.
        ''' </summary>
        Public ReadOnly Texts As New List(Of String)

        ''' <summary>
        ''' Records the text, then delegates, so the drawing itself is unchanged.
        ''' </summary>
        Protected Overrides Sub DrawText(g As Graphics, text As String, font As Font, brush As Brush, bounds As RectangleF, format As StringFormat)
            Texts.Add(text)
            MyBase.DrawText(g, text, font, brush, bounds, format)
        End Sub

        ''' <summary>Prints each page into an A4 bitmap of 1/100 inch pixels; returns the page count.</summary>
        Public Function Render() As Integer
            Dim pages As Integer = 0
            Dim e As PrintPageEventArgs
            ' The preview controller keeps the job away from any printer; the pages go only to the
            ' bitmaps below.
            PrintController = New PreviewPrintController
            OnBeginPrint(New PrintEventArgs)
            Do
                pages += 1
                ' 827 × 1169 pixels is A4 (8.27 × 11.69 in) at 100 pixels per inch. The 50-pixel
                ' margins (half an inch) leave a 727 × 1069 printable area.
                Using page As New Bitmap(827, 1169), g As Graphics = Graphics.FromImage(page)
                    ' e is declared outside the Using, so the loop condition can still read
                    ' HasMorePages after the page's Graphics is disposed.
                    e = New PrintPageEventArgs(g, New Rectangle(50, 50, 727, 1069), New Rectangle(0, 0, 827, 1169), Nothing)
                    OnPrintPage(e)
                End Using
            Loop While e.HasMorePages
            Return pages
        End Function
    End Class

    <Fact>
    Public Sub PrintBuildsPagesWithTheRunsDescriptionPropertiesAndCurves()
        Start()
        ' CreateReport reads its template beside the executable, for the test host the SDK's folder.
        Dim templates As String = Path.Combine(Application.StartupPath, "ApplicationData")
        ' made records whether the folder was absent; only a folder this test created is deleted
        ' in Finally. An existing template is left as it is.
        Dim made As Boolean = Not Directory.Exists(templates)
        Directory.CreateDirectory(templates)
        If made Then File.Copy(Path.Combine(AppContext.BaseDirectory, "ApplicationData", "ReportData.xml"), Path.Combine(templates, "ReportData.xml"))
        Dim report As ReportDocument = Nothing
        Try
            ' Answer performs the click and hands each modal form to the action. Any form other
            ' than ReportForm is simply closed.
            Answer(AddressOf _form._printMenuItem.PerformClick,
                   New Action(Of Form)(Sub(d)
                                           Dim dialog = TryCast(d, ReportForm)
                                           If dialog Is Nothing Then d.Close() : Return
                                           ' The curve table is switched on before building, which
                                           ' is where the curve names A1 and A2 are expected to
                                           ' come from.
                                           dialog._curveTableCheck.Checked = True
                                           ' Invoking CreateReport builds the report without
                                           ' showing a preview, and _report is read before the
                                           ' form closes.
                                           GetType(ReportForm).GetMethod("CreateReport", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dialog, Nothing)
                                           report = DirectCast(GetType(ReportForm).GetProperty("_report", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), ReportDocument)
                                           dialog._closeButton.PerformClick()
                                       End Sub))
        Finally
            If made Then Directory.Delete(templates, True)
        End Try
        Assert.Empty(_messages)

        ' The report the form built, printed through a copy that keeps its texts.
        Dim recorder As New RecordingReport
        ' Copies only the non-public instance fields declared on ReportDocument itself, so the
        ' recorder takes the form's report state while keeping its own DrawText override.
        For Each field As FieldInfo In GetType(ReportDocument).GetFields(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            field.SetValue(recorder, field.GetValue(report))
        Next
        Assert.Equal(2, recorder.Render())
        ' The count of two matches the two rendered pages.
        Assert.Equal(2, recorder.Texts.FindAll(Function(t) t.EndsWith("project.ltv")).Count)
        Assert.Contains("First run", recorder.Texts)
        Assert.Contains("Anna", recorder.Texts)
        Assert.Contains("A1", recorder.Texts)
        Assert.Contains("A2", recorder.Texts)
        Assert.Contains("3.00e-9", recorder.Texts)
    End Sub

    <Fact>
    Public Sub PrintAfterAClickOnThePreviewToolbarPrintsTheReport()
        Start()
        Dim templates As String = Path.Combine(Application.StartupPath, "ApplicationData")
        Dim made As Boolean = Not Directory.Exists(templates)
        Directory.CreateDirectory(templates)
        If made Then File.Copy(Path.Combine(AppContext.BaseDirectory, "ApplicationData", "ReportData.xml"), Path.Combine(templates, "ReportData.xml"))
        Dim pages As Integer = 0
        Try
            Answer(AddressOf _form._printMenuItem.PerformClick,
                   New Action(Of Form)(Sub(d)
                                           Dim dialog = TryCast(d, ReportForm)
                                           If dialog Is Nothing Then d.Close() : Return
                                           ' A click on the preview's toolbar (its zoom, say) before the preview was closed.
                                           GetType(ReportForm).GetMethod("_previewToolbar_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dialog, {Nothing, EventArgs.Empty})
                                           ' Print's own dialog gets OK; the job goes to pages counted here, not to the printer.
                                           Dim timer As New Timer With {.Interval = 100}
                                           AddHandler timer.Tick,
                                               Sub()
                                                   ' Polls every 100 ms for a visible modal form other
                                                   ' than ReportForm, which is Print's own dialog.
                                                   ' PerformClick below blocks while that dialog runs,
                                                   ' and the timer still ticks inside its message loop.
                                                   Dim p As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso f IsNot dialog)
                                                   If p Is Nothing Then Return
                                                   ' Stopping at once makes the remaining steps run a
                                                   ' single time, so only one PrintPage handler is
                                                   ' attached.
                                                   timer.Stop()
                                                   Dim report = DirectCast(GetType(ReportForm).GetProperty("_report", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), ReportDocument)
                                                   report.PrintController = New PreviewPrintController
                                                   AddHandler report.PrintPage, Sub() pages += 1
                                                   p.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
                                               End Sub
                                           timer.Start()
                                           dialog._printButton.PerformClick()
                                           ' The timer is disposed only after PerformClick
                                           ' returns, that is, after the print dialog has closed.
                                           timer.Dispose()
                                       End Sub))
        Finally
            If made Then Directory.Delete(templates, True)
        End Try
        Assert.Empty(_messages)
        Assert.NotEqual(0, pages)
    End Sub
End Class
