Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports InteractionMapExport
Imports Xunit

''' <summary>
''' The exports of run A of project.ltv: the graph image, the curve text columns (read back by the
''' tab-separated reader) and the Interaction Map data of a Kinetics evaluation.
''' </summary>
Public Class ExportTests
    Inherits ChartTestBase

    ''' <summary>Name, extents, point count and concentration of each curve, in order.</summary>
    Private Shared Function Describe(curves As IEnumerable) As String()
        Return curves.Cast(Of Curve).Select(Function(c) String.Join(" ", c.Name, c.NumberOfPoints, c.XMin, c.XMax, c.YMin, c.YMax, c.LigandConcentration)).ToArray()
    End Function

    <Fact>
    Public Sub ExportGraphSavesEachFormatAtTheChosenSize()
        Start()
        ' The images go to a folder of their own: the Save dialog lists _dir (the desktop), and for each
        ' image it lists Mono's file view makes a thumbnail on a thread that holds a lock across
        ' Control.Invoke; the Save click takes that lock on the UI thread, which then waits for ever.
        Dim folder As String = Directory.CreateDirectory(Path.Combine(_dir, "images")).FullName
        Dim files = {"g.bmp", "g.png", "g.jpg", "g.tif"}.Select(Function(f) Path.Combine(folder, f)).ToArray()
        Dim halfHeight As String = Nothing
        Answer(AddressOf _form._exportChartMenuItem.PerformClick,
               New Action(Of Form)(Sub(d)
                                    Dim export = DirectCast(d, ExportChartForm)
                                    export._pixelWidthTextBox.Text = "400"
                                    export._pixelHeightTextBox.Text = "300"
                                    ' Kept proportions: half the physical width gives half the pixels
                                    export._keepProportionsCheckBox.Checked = True
                                    export._widthTextBox.Text = (Double.Parse(export._widthTextBox.Text) / 2).ToString()
                                    halfHeight = export._pixelHeightTextBox.Text
                                    export._keepProportionsCheckBox.Checked = False
                                    export._pixelWidthTextBox.Text = "400"
                                    export._pixelHeightTextBox.Text = "300"
                                    export._preViewButton.PerformClick()
                                    For Each file As String In files
                                        Answer(AddressOf export._saveAsButton.PerformClick, file)
                                    Next
                                    export._closeButton.PerformClick()
                                End Sub))

        Assert.Equal("150", halfHeight)
        For Each file As String In files
            Using image As Image = Image.FromFile(file)
                Assert.Equal(New Size(400, 300), image.Size)
            End Using
        Next
        Assert.Equal(Imaging.ImageFormat.Jpeg, Image.FromFile(files(2)).RawFormat)
    End Sub

    <Fact>
    Public Sub ExportCurvesWritesColumnsThatImportBackAsTheSameCurves()
        Start()
        Dim file As String = Path.Combine(_dir, "curves.txt")
        Choose(Pixel(15, 4.5), "&Export curves...", file)

        Dim lines = IO.File.ReadAllLines(file)
        Assert.Equal("Plot name" & vbTab & "Run A", lines(3))
        Assert.Contains("Curve name" & vbTab & "A1" & vbTab & "Curve name" & vbTab & "A2", lines)
        Assert.Contains("0.0000E0" & vbTab & "1.0000E0" & vbTab & "0.0000E0" & vbTab & "5.0000E-1", lines)

        Dim imported As Run = Nothing
        Answer(Sub() imported = DirectCast(New ITabSeparatedFormat().OpenFile(_form, file, False)(0), Run),
               New Action(Of Form)(Sub(d)
                                       DirectCast(d, OpenLTDataForm)._nameTextbox.Text = "Run A back"
                                       DirectCast(d, OpenLTDataForm)._okButton.PerformClick()
                                   End Sub))
        Assert.Equal(Describe(CurrentRun().Curves), Describe(imported.Curves))
    End Sub

    ''' <summary>Tools › Add evaluation… with the Kinetics tool on run A; returns its tab page.</summary>
    Private Function AddKinetics() As KineticsTabPageForm
        Dim runA As Run = CurrentRun()
        Answer(AddressOf _form._addEvaluationMenuItem.PerformClick,
               New Action(Of Form)(Sub(d)
                                       Dim add = DirectCast(d, AddEvaluationForm)
                                       add._evalItemComboBox.SelectedItem = "Kinetics evaluation"
                                       add._dataTreeView.SelectedNode = add._dataTreeView.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).First(Function(n) n.Tag Is runA)
                                       add._okButton.PerformClick()
                                   End Sub))
        Return Field(Of KineticsTabPageForm)(CurrentRun(), "_kineticsForm")
    End Function

    <Fact>
    Public Sub InteractionMapDataButtonShowsWithTheLicenceAndStopsWithoutTheKeyText()
        Start()
        Dim page As KineticsTabPageForm = AddKinetics()
        _form._toolsTabControl.SelectedTab = page._kineticsTabPage
        page._nextButton.PerformClick()
        Assert.False(page._saveIMDataButton.Visible)

        Start(LicenseCheck.CompanyIdentification.InteractionMap)
        page = AddKinetics()
        _form._toolsTabControl.SelectedTab = page._kineticsTabPage
        page._nextButton.PerformClick()
        Assert.True(page._saveIMDataButton.Visible)
        ' No licence text in the registry: the click stops before ImExportForm
        Answer(AddressOf page._saveIMDataButton.PerformClick, "OK")
        Assert.StartsWith("No valid license key for the Interaction Map export", Assert.Single(_messages))
    End Sub

    <Fact>
    Public Sub InteractionMapExportHoldsTheKineticsCurves()
        Start(LicenseCheck.CompanyIdentification.InteractionMap)
        AddKinetics()
        Dim item As Kinetics = DirectCast(CurrentRun(), Kinetics)
        ' What the Save branch after the key check writes (the key text itself cannot be had here)
        Dim export As New InteractionMapExportData("")
        export.Curves = item.GetXYCCurves()
        Dim file As String = Path.Combine(_dir, "im.txt")
        export.GetXML().Save(file)

        ' The file goes to the map calculation, not to the .imp reader: read it as the export it is
        Dim xml As New XmlDocument()
        xml.Load(file)
        Assert.Equal(item.GetXYCCurves().Select(Function(c) c.id), New InteractionMapExportData(xml).Curves.Select(Function(c) c.id))
    End Sub
End Class
