Imports System.Xml
Imports System.Math
Imports System.Collections
Imports System.Collections.Generic
Imports rmathif
Imports InteractionMapExport

''' <summary>
''' Reads an interaction-map file into an InteractionMapTool overlay. Two layouts are accepted: the
''' checksummed export layout is tried first, and if it fails for any reason other than a bad
''' checksum, the older versioned layout is parsed directly from the XML.
''' </summary>
Public Class OpenInteractionMap

    ''' <summary>
    ''' Created and shown by OpenFile and used by every helper below for progress text and counts,
    ''' so the helpers must only run inside OpenFile.
    ''' </summary>
    Private _progressForm As ProgressForm

    ''' <summary>
    ''' Returns Nothing whenever reading fails or yields no curves; XML load errors and other
    ''' exceptions not caught below pass to the caller.
    ''' </summary>
    Public Function OpenFile(ByVal parent As Form, ByVal filename As String) As InteractionMapTool
        Try
            _progressForm = New ProgressForm("Opening Interaction Map data: " & filename)
            _progressForm.Show()
            _progressForm.ProgressOperation = "Reading file..."

            Dim imapTool As InteractionMapTool = OpenData(filename)

            If imapTool Is Nothing Then
                Return Nothing
            End If

            ' A tool with zero curves counts as unrecognizable and is discarded, after the
            ' progress window is closed.
            If imapTool.Curves.Count < 1 Then
                _progressForm.Hide()
                _progressForm.Dispose()
                MessageBox.Show(parent, "The file """ & filename & """ do not contain any recognizable curves.", "TraceDrawer", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return Nothing
            End If

            _progressForm.Hide()
            _progressForm.Dispose()
            Return imapTool
        Finally
            If Not _progressForm Is Nothing Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the tool or returns Nothing after telling the user why; the order is load, try the
    ''' export layout, check the version, then read the grid, curves and properties.
    ''' </summary>
    Private Function OpenData(ByVal filename As String) As InteractionMapTool
        Dim xmlDoc As New XmlDocument
        Dim uniqueId As String
        Dim imapTool As InteractionMapTool

        Dim kaValues(0) As Double
        Dim kdValues(0) As Double
        Dim imapData(0, 0) As Double

        _progressForm.ProgressOperation = "Reading file..."
        ' With no resolver, external entities and DTDs referenced by the file are not fetched
        ' during Load.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(filename)


        ' This Run receives the curves and properties and becomes a member of the overlay; it is
        ' created before either layout is tried, so both readers fill the same object.
        Dim imapExportData As New Run(filename, True, _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)
        imapExportData.XAxisUnit = Run.XAxisUnits.Seconds
        imapExportData.UpdateOrAddPropertyValue("Filename", filename, True)


        ' Check if the file is an iMapExport file
        Try
            ' Success here ends the method; the export reader also handles a range overflow itself
            ' and may return Nothing.
            Return OpenImapExportData(xmlDoc, imapExportData)
        Catch ex As InteractionMapExportException
            ' Only a bad checksum stops the open; other export exceptions and all other errors
            ' fall through to the versioned layout below.
            Select Case ex.Type
                Case InteractionMapExportException.IMapExceptionType.ChecksumError
                    _progressForm.Hide()
                    MsgBox("The checksum for the file is not correct, the file is corrupt.", MsgBoxStyle.Exclamation, "TraceDrawer")
                    Return Nothing
            End Select
        Catch ex As Exception
        End Try

        ' Check the version of the saved file.
        Try
            ' Parsed with the invariant culture, so a decimal point is expected on any machine
            ' locale. A missing version node or unparsable text lands in the Catch and gets the
            ' same message as an old file; for example 0.25 is rejected and 0.3 accepted.
            Dim version As Double = Double.Parse(xmlDoc.SelectSingleNode("//version").InnerText, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)
            If version < 0.3 Then
                _progressForm.Hide()
                MsgBox("The Interaction Map file is to old, the version must be at least 0.3." & ControlChars.NewLine & "Please update the used map calculation software.", MsgBoxStyle.Information, "TraceDrawer")
                Return Nothing
            End If
        Catch ex As Exception
            _progressForm.Hide()
            _progressForm.Dispose()
            MsgBox("The Interaction Map file is to old, the version must be at least 0.3." & ControlChars.NewLine & "Please update the used map calculation software.", MsgBoxStyle.Information, "TraceDrawer")
            Return Nothing
        End Try

        ' From here the versioned layout is assumed; a missing description, Properties,
        ' DebugProperties or BI node makes SelectSingleNode return Nothing, and the resulting
        ' exception leaves the method uncaught.
        imapExportData.Description = xmlDoc.SelectSingleNode("//description").InnerText
        LoadImapData(xmlDoc, kaValues, kdValues, imapData)
        ' The tool ID is derived from the path here, whereas the export reader derives it from the
        ' run's display name.
        uniqueId = _runCollection.GetUniqueEvalItemFilename(filename)

        ' Load all curves to the imapExportData
        Dim curves As List(Of CurveXYC) = LoadAllCurves(xmlDoc, imapExportData)

        AddPropertiesToRun(xmlDoc, imapExportData)

        Try
            ' The grid arrays filled by LoadImapData define the map; an OverflowException from
            ' anything in this block becomes the out-of-range message.
            imapTool = New InteractionMapTool(kaValues, kdValues, imapData)
            imapTool.Initiate(uniqueId, _runCollection.GetUniqueDisplayname(imapTool.Name))
            imapTool.RawDataCurves = curves

            Dim compundRun As Overlay = imapTool
            compundRun.DisplayName = _runCollection.GetUniqueDisplayname(imapTool.Name & ": " & imapExportData.DisplayName)
            compundRun.ColorBy = Run.CurveColorBy.Custom
            compundRun.AddRun(imapExportData, False)

            imapTool.Update()

            Return imapTool
        Catch e As OverflowException
            _progressForm.Hide()
            MsgBox(String.Format("The file contains an Interaction Map outside the defined range (log ka: {0} to {1}, log kd: {2} to {3}).", 2, 8.0, -7, 1.0), MsgBoxStyle.Exclamation, "TraceDrawer")
            Return Nothing
        End Try
    End Function

    Private Function OpenImapExportData(ByVal content As XmlDocument, ByVal dataRun As Run) As InteractionMapTool
        Dim imapData As InteractionMapTool
        Dim imapExportData As InteractionMapExport.InteractionMapExportData = New InteractionMapExport.InteractionMapExportData(content)
        Dim uniqueId As String
        Dim curveColorRotator As New ColorRotator
        Dim newCurve As Curve
        Dim toRemove As New ArrayList

        dataRun.Description = imapExportData.Description

        AddFitProperies(content, dataRun)

        uniqueId = _runCollection.GetUniqueEvalItemFilename(dataRun.DisplayName)

        Try
            imapData = New InteractionMapTool(imapExportData.ka, imapExportData.kd, imapExportData.ImapData)
            imapData.Initiate(uniqueId, _runCollection.GetUniqueDisplayname(imapData.Name))
            imapData.SetXAXisUnit(Run.XAxisUnits.Seconds)

            For Each exportCurve As CurveXYC In imapExportData.FitCurves
                ' Fitted curves are drawn black and named after the source id plus " fitted", made
                ' unique within the run.
                newCurve = New Curve(dataRun.ID)
                newCurve.Name = dataRun.GetUniqueCurveName(exportCurve.id & " fitted")
                newCurve.ZedGraphColor = Color.Black

                ' Every y equal to -1.234E+56 is replaced by Double.MaxValue in place, changing
                ' the export object's own array.
                For i As Integer = 0 To exportCurve.y.Length - 1
                    If exportCurve.y(i) = -1.234E+56 Then
                        exportCurve.y(i) = Double.MaxValue
                    End If
                Next

                newCurve.AppendDataRange(exportCurve.x, exportCurve.y)
                dataRun.AddCurve(newCurve)
                _progressForm.Progress += 1
            Next

            For Each exportCurve As CurveXYC In imapExportData.Curves
                newCurve = New Curve(dataRun.ID)
                Dim curveXyc2 As New CurveXYC
                newCurve.Name = dataRun.GetUniqueCurveName(exportCurve.id)
                ' Raw curves take successive colors from one rotator, so their order in the file
                ' sets their colors.
                newCurve.ZedGraphColor = curveColorRotator.GetNextColor

                For i As Integer = 0 To exportCurve.y.Length - 1
                    If exportCurve.y(i) = -1.234E+56 Then
                        exportCurve.y(i) = Double.MaxValue
                    End If
                Next

                newCurve.AppendDataRange(exportCurve.x, exportCurve.y)
                dataRun.AddCurve(newCurve)
                ' The copy for RawDataCurves shares the x, y and c arrays with the export curve,
                ' so it holds the y values already rewritten above; its id is the file's id, not
                ' the unique curve name.
                curveXyc2.id = exportCurve.id
                curveXyc2.x = exportCurve.x
                curveXyc2.y = exportCurve.y
                curveXyc2.c = exportCurve.c
                imapData.RawDataCurves.Add(curveXyc2)
                _progressForm.Progress += 1
            Next

            ' Empty curves are collected first and removed after the loop, so the curve collection
            ' is not changed while it is enumerated; raw-data copies of empty curves stay in
            ' RawDataCurves.
            For Each c As Curve In dataRun.Curves
                If c.NumberOfPoints = 0 Then
                    toRemove.Add(c)
                End If
            Next
            dataRun.RemoveCurves(toRemove)

            ' Requires a sources node; its runs are added to the overlay ahead of dataRun.
            AddSourceProperties(content, imapData)

            Dim compundRun As Overlay = imapData
            compundRun.DisplayName = _runCollection.GetUniqueDisplayname(imapData.Name & ": " & dataRun.DisplayName)
            compundRun.ColorBy = Run.CurveColorBy.Custom
            compundRun.AddRun(dataRun, False)

            imapData.Update()

            Return imapData
        Catch ex As OverflowException
            _progressForm.Hide()
            MsgBox(String.Format("The file contains an Interaction Map outside the defined range (log ka: {0} to {1}, log kd: {2} to {3}).", 2, 8.0, -7, 1.0), MsgBoxStyle.Exclamation, "TraceDrawer")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Turns each child of the sources element into its own Run named by the child's name
    ''' attribute, whose own children supply key and value attributes as properties. A missing
    ''' sources node or attribute throws a NullReferenceException.
    ''' </summary>
    Private Sub AddSourceProperties(ByVal content As XmlDocument, ByVal targetOverlay As Overlay)
        Dim propName As String
        Dim propValue As String
        Dim element As XmlNode
        Dim nodeList As XmlNodeList = content.SelectSingleNode("//sources").ChildNodes

        For Each sourceElement As XmlNode In nodeList
            Dim imapSourceRun As Run = New Run(sourceElement.Attributes.GetNamedItem("name").Value, _
                                               False, _
                                               CType(_preferences.ChartFontInfo.Clone, ChartFontInfo), _
                                               CType(_preferences.ChartAxisInfo.Clone, ChartAxisInfo))
            imapSourceRun.SetXAXisUnit(Run.XAxisUnits.Seconds)

            For Each element In sourceElement.ChildNodes
                propName = element.Attributes.GetNamedItem("key").Value
                propValue = element.Attributes.GetNamedItem("value").Value
                imapSourceRun.UpdateOrAddPropertyValue(propName, propValue, True)
            Next

            targetOverlay.AddRun(imapSourceRun, False)
        Next

    End Sub

    ' These are values saved in the fit
    Private Sub AddFitProperies(ByVal content As XmlDocument, ByVal dataRun As Run)
        Dim element As XmlNode
        Dim nodeList As XmlNodeList = content.SelectSingleNode("//fitProperties").ChildNodes

        ' Each child of fitProperties must carry key and value attributes; all land in the
        ' Interaction Map property category.
        For Each element In nodeList
            dataRun.AddProperty(New CustomProperty(element.Attributes.GetNamedItem("key").Value, element.Attributes.GetNamedItem("value").Value, True, "Interaction Map"))
        Next

    End Sub

    ''' <summary>
    ''' Copies the versioned layout's property blocks onto the run: element names become property
    ''' names for Properties and DebugProperties, while BI children are numbered by position, so
    ''' three BI children become BI 1, BI 2 and BI 3 whatever their tag names.
    ''' </summary>
    Private Sub AddPropertiesToRun(ByVal content As XmlDocument, ByVal dataRun As Run)
        Dim element As XmlNode
        Dim nodeList As XmlNodeList = content.SelectSingleNode("//Properties").ChildNodes

        For Each element In nodeList
            dataRun.AddProperty(New CustomProperty(element.Name, element.InnerText, True, "Interaction Map"))
        Next

        nodeList = content.SelectSingleNode("//DebugProperties").ChildNodes
        For Each element In nodeList
            dataRun.AddProperty(New CustomProperty(element.Name, element.InnerText, True, "Interaction Map"))
        Next

        Dim i As Integer = 1
        nodeList = content.SelectSingleNode("//BI").ChildNodes
        For Each element In nodeList
            dataRun.AddProperty(New CustomProperty("BI " & i.ToString, element.InnerText, True, "Interaction Map"))
            i += 1
        Next

    End Sub

    ''' <summary>
    ''' Fills ka, kd and the map grid from the versioned layout; the arrays are replaced through
    ''' ByRef, so the one-element arrays in OpenData serve only as initial values.
    ''' </summary>
    Private Sub LoadImapData(ByVal content As XmlDocument, ByRef ka() As Double, ByRef kd() As Double, ByRef data(,) As Double)
        Dim nodeList As XmlNodeList
        Dim kaCounter As Integer
        Dim kdCounter As Integer
        Dim imapCounter As Integer

        nodeList = content.SelectNodes("//ka/double")
        ' With no matching nodes this yields an empty array, since an upper bound of -1 means zero
        ' elements.
        ReDim ka(nodeList.Count - 1)
        For kaCounter = 0 To ka.Length - 1
            ka(kaCounter) = Double.Parse(nodeList(kaCounter).InnerText, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)
        Next

        nodeList = content.SelectNodes("//kd/double")
        ReDim kd(nodeList.Count - 1)
        For kaCounter = 0 To kd.Length - 1
            kd(kaCounter) = Double.Parse(nodeList(kaCounter).InnerText, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)
        Next

        ReDim data(ka.Length - 1, kd.Length - 1)
        ' ImapVector is flat and read with kd varying fastest: with 2 ka and 3 kd values, element
        ' 4 goes to data(1, 1) because 1 × 3 + 1 = 4. Fewer than ka × kd values make the read
        ' fail; extra values are ignored.
        nodeList = content.SelectNodes("//ImapVector/double")
        imapCounter = 0
        For kaCounter = 0 To ka.Length - 1
            For kdCounter = 0 To kd.Length - 1
                data(kaCounter, kdCounter) = Double.Parse(nodeList(imapCounter).InnerText, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)
                imapCounter += 1
            Next
        Next

    End Sub


    ''' <summary>
    ''' Reads the fitted and raw curves of the versioned layout into dataRun and returns the raw
    ''' curves as CurveXYC records for the tool's RawDataCurves.
    ''' </summary>
    Private Function LoadAllCurves(ByVal content As XmlDocument, ByRef dataRun As Run) As List(Of CurveXYC)
        Dim curveColorRotator As New ColorRotator
        Dim newCurve As Curve
        Dim curveNode As XmlNode
        Dim nodeList As XmlNodeList
        Dim rawCurve As CurveXYC
        Dim curvesColelction As New List(Of CurveXYC)
        Dim x() As Double
        Dim y() As Double
        Dim c() As Double

        ' Find out how many curves, so we can create a progress bar.
        nodeList = content.SelectNodes("//CurveXYC")
        _progressForm.ProgressOperation = "Reading file..."
        ' The maximum counts every CurveXYC node in the document, fitted and raw alike, and
        ' progress starts at 1 before the first curve.
        _progressForm.ProgressMax = nodeList.Count

        ' Add all the information curves
        _progressForm.Progress = 1

        nodeList = content.SelectNodes("//FitCrvs/CurveXYC")
        For Each curveNode In nodeList
            newCurve = New Curve(dataRun.ID)
            ' Fitted curves are black, named id plus " fitted", and left off the chart when empty;
            ' a curve node without an id child throws.
            newCurve.Name = dataRun.GetUniqueCurveName(curveNode.SelectSingleNode("id").InnerText & " fitted")
            newCurve.ZedGraphColor = Color.Black
            x = GetCurveValues(curveNode, "x")
            y = GetCurveValues(curveNode, "y")
            newCurve.AppendDataRange(x, y)
            If newCurve.NumberOfPoints > 0 Then
                dataRun.AddCurve(newCurve)
            End If
            _progressForm.Progress += 1
        Next


        nodeList = content.SelectNodes("//Crvs/CurveXYC")
        For Each curveNode In nodeList
            newCurve = New Curve(dataRun.ID)
            rawCurve = New CurveXYC
            newCurve.Name = dataRun.GetUniqueCurveName(curveNode.SelectSingleNode("id").InnerText)
            newCurve.ZedGraphColor = curveColorRotator.GetNextColor
            x = GetCurveValues(curveNode, "x")
            y = GetCurveValues(curveNode, "y")
            ' The c values are kept only in the returned record; the chart curve gets x and y
            ' alone.
            c = GetCurveValues(curveNode, "c")
            newCurve.AppendDataRange(x, y)

            ' An empty raw curve is left off the chart but is still returned in the list.
            If newCurve.NumberOfPoints > 0 Then
                dataRun.AddCurve(newCurve)
            End If

            ' The record takes the chart curve's name rather than the raw id read from the file,
            ' unlike the export reader.
            rawCurve.id = newCurve.Name
            rawCurve.x = x
            rawCurve.y = y
            rawCurve.c = c
            curvesColelction.Add(rawCurve)
            _progressForm.Progress += 1
        Next

        Return curvesColelction
    End Function

    ''' <summary>
    ''' Reads the double children of the named child of curveNode, such as x/double, with the
    ''' invariant culture; a missing child gives an empty array. Values equal to the RMath undefined
    ''' value are converted to Double.MaxValue.
    ''' </summary>
    Private Function GetCurveValues(ByVal curveNode As XmlNode, ByVal dimension As String) As Double()
        Dim nodes As XmlNodeList
        Dim mathLib As New RMath("YOUR_RMATH_LICENSE_KEY")
        Dim values() As Double
        nodes = curveNode.SelectNodes(dimension & "/double")
        ReDim values(nodes.Count - 1)
        For xpoint As Integer = 0 To nodes.Count - 1
            values(xpoint) = Double.Parse(nodes(xpoint).InnerText, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo)
            If values(xpoint) = mathLib.GetUndefinedValue Then values(xpoint) = Double.MaxValue
        Next
        Return values
    End Function

End Class
