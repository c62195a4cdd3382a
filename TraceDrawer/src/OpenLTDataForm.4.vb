Imports System.IO
Imports ZedGraph
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml

Partial Public Class OpenLTDataForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Loads the trimmed text as XML into the interaction-map reader, then turns each of its curves
    ''' into one Curve of a new run, with sentinel values mapped to Double.MaxValue and the
    ''' concentration steps written into the description.
    ''' </summary>
    Private Function ParseIMAPExportFile(ByVal filename As String, ByVal fileContent As String) As Run
        Dim curve As Curve
        Dim run As Run
        Dim imapCurve As rmathif.CurveXYC

        Dim doc As New XmlDocument
        Dim imapData As New InteractionMapExport.InteractionMapExportData(17732521)
        Dim colorRotator As New ColorRotator
        Dim symbolRotator As New ColorSymbolRotator

        doc.LoadXml(fileContent.Trim)
        Call imapData.OpenXML(doc)

        ' Progress runs from 0 to Length - 1 below, so the maximum is the last curve index; with
        ' no curves it becomes -1 and the loop body never runs.
        _progressForm.ProgressMax = imapData.Curves.Length - 1

        run = New Run(filename, True, _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)
        run.UpdateOrAddPropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_type), "Interaction Map export file", True)

        run.Description = imapData.Description

        For iCurve As Integer = 0 To imapData.Curves.Length - 1
            _progressForm.Progress = iCurve
            imapCurve = imapData.Curves(iCurve)
            curve = New Curve(imapCurve.id, "", run.ID, colorRotator.GetNextColor)
            ' set values with value -1.234e+56 to the largest value to indicate that they are out of range 
            Dim i As Integer = 0
            Dim index As Integer

            ' The search restarts at the index just replaced; that element now holds
            ' Double.MaxValue, so IndexOf moves past it, and the loop ends when no sentinel
            ' remains. The match is an exact Double comparison.
            Do
                index = Array.IndexOf(imapCurve.y, -1.234E+56, i) ' IMapNet puts this value in curve with points out of range.
                If index <> -1 Then
                    imapCurve.y(index) = Double.MaxValue
                    i = index
                Else
                    Exit Do
                End If
            Loop

            curve.AppendDataRange(imapCurve.x, imapCurve.y)

            'add all concentrations to a list
            Dim list As List(Of Double) = New List(Of Double)
            ' Assumes c holds at least one value; an empty array raises an exception on this
            ' index.
            list.Add(imapCurve.c(0))

            ' add only concentrations that were different from the preceeding ones
            For ic As Integer = 0 To imapCurve.c.Length - 2
                If imapCurve.c(ic) <> imapCurve.c(ic + 1) Then
                    list.Add(imapCurve.c(ic + 1))
                End If
            Next

            curve.Description = "Concentrations: "

            For Each concentration As Double In list
                ' The property is overwritten only while it still reads 0.0, so the first non-zero
                ' entry reached is kept and later entries go only into the description; {0, 5e-9,
                ' 1e-8} keeps 5e-9.
                If curve.LigandConcentration = 0.0 Then
                    curve.LigandConcentration = concentration
                End If
                curve.Description &= concentration.ToString(_preferences.NumberFormatScientific) & ", "
            Next
            ' The list always has at least one entry, so the text always ends in ", "; cutting two
            ' characters turns "Concentrations: 1E-9, 2E-9, " into "Concentrations: 1E-9, 2E-9".
            curve.Description = curve.Description.Remove(curve.Description.Length - 2, 2)

            curve.ZedGraphSymbol = symbolRotator.NextSymbol

            ' Curves without points are dropped, but they have already consumed a color and a
            ' symbol, so the next kept curve skips those.
            If curve.NumberOfPoints > 0 Then
                run.AddCurve(curve)
            End If
        Next

        Return run

    End Function

    ''' <summary>
    ''' Treats content as clamp data when its first tab-separated field is a number under either the
    ''' dot or the comma decimal format. As a side effect it leaves _decimalNumberFormat set to
    ''' whichever format was tried last.
    ''' </summary>
    Private Function IsClampFile(ByVal fileContent As String) As Boolean

        If fileContent.Length = 0 Then
            Return False
        End If

        ' get first row
        Const CR_EOL_AND_LF_EOL As String = Chr(13) & Chr(10)
        Dim carriageReturnEol As Integer

        ' Line endings are normalized here, but only the first tab is searched for below, so these
        ' replacements do not change the result.
        fileContent = fileContent.Replace(CR_EOL_AND_LF_EOL, vbLf)
        fileContent = fileContent.Replace(Chr(13), vbLf)

        ' Holds the index of the first tab, so firstRow below is the first field of the text, not
        ' the whole first line.
        carriageReturnEol = fileContent.IndexOf(Chr(9))

        ' Text without any tab cannot be clamp data.
        If carriageReturnEol = -1 Then
            Return False
        End If

        Dim firstRow As String = fileContent.Substring(0, carriageReturnEol)

        ' Starts from a copy of the invariant format so that the comma variant below changes a
        ' private instance rather than the shared invariant one.
        _decimalNumberFormat = DirectCast(System.Globalization.NumberFormatInfo.InvariantInfo.Clone(), NumberFormatInfo)

        ' Tries the dot decimal first; "1.5" passes here. NumberStyles.Float allows a sign, a
        ' decimal point, an exponent and surrounding white space, but no thousands separators.
        If Double.TryParse(firstRow, NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo, 0) Then
            Return True
        End If

        ' Switches the field to the comma variant and retries, so "1,5" is accepted. The field
        ' keeps the comma format even when this second attempt fails.
        SetDecimalCommaNumberFormat()

        Return Double.TryParse(firstRow, NumberStyles.Float, _decimalNumberFormat, 0)

    End Function

    ''' <summary>
    ''' Expects a header row whose columns after the first hold ligand concentrations, followed by
    ''' rows of time and one signal value per concentration. It builds one curve per header column
    ''' and removes the curves that received no points.
    ''' </summary>
    Private Function ParseCLAMPFile(ByVal filename As String, ByVal fileContent As String) As Run

        Dim colorRotator As ColorRotator = New ColorRotator
        Dim curve As Curve
        Dim run As Run
        Dim rowFields() As String

        Dim symbolRotator As New ColorSymbolRotator
        Dim rows As ArrayList = New ArrayList

        run = New Run(filename, True, _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)

        ' Folding CRLF and lone CR into LF lets one Split handle Windows, classic Mac and Unix
        ' line endings.
        fileContent = fileContent.Replace(ControlChars.CrLf, ControlChars.Lf)
        fileContent = fileContent.Replace(ControlChars.Cr, ControlChars.Lf)

        ' Trim removes the trailing line break, so no empty last row is produced.
        Dim fileRows() As String = fileContent.Trim.Split(ControlChars.Lf)
        ' The decimal format is detected from the first data row, so the text must have at least
        ' two rows or this index fails.
        Call SetupDecimalNumberFormat(fileRows(1))

        ' Rows 1 to nrRows are data, so the progress maximum equals the last row index.
        Dim nrRows As Integer = fileRows.Length - 1
        Dim time As Double

        Dim i As Integer
        Dim j As Integer

        _progressForm.ProgressMax = nrRows

        rowFields = fileRows(0).Trim.Split(ControlChars.Tab)

        ' The header value is both name and concentration: "1e-9" gives the name "Conc. 1e-9 (M)"
        ' and a LigandConcentration of 1E-9. A non-numeric header cell makes Double.Parse throw.
        For j = 1 To rowFields.Length - 1
            curve = New Curve(run.ID)
            curve.ZedGraphColor = colorRotator.GetNextColor
            curve.ZedGraphSymbol = symbolRotator.NextSymbol
            ' GetUniqueCurveName keeps the names distinct when two columns carry the same
            ' concentration.
            curve.Name = run.GetUniqueCurveName("Conc. " & rowFields(j) & " (M)")
            curve.LigandConcentration = Double.Parse(rowFields(j), NumberStyles.Float, _decimalNumberFormat)
            run.AddCurve(curve)
        Next

        For i = 1 To nrRows
            rowFields = fileRows(i).Trim.Split(ControlChars.Tab)
            ' Column 0 is the time; an empty field between two tabs makes Double.Parse throw.
            time = Double.Parse(rowFields(0), NumberStyles.Float, _decimalNumberFormat)

            For j = 1 To rowFields.Length - 1
                ' Column j feeds the curve at position j - 1, which relies on the curves having
                ' been added in header order to a run that held no curves before. A row shorter
                ' than the header simply leaves the later curves without a point at that time.
                DirectCast(run.Curves(j - 1), Curve).AppendDataPoint(time, Double.Parse(rowFields(j), NumberStyles.Float, _decimalNumberFormat))
            Next
            _progressForm.Progress = i
        Next

        ' remove empty curves
        For Each curve In run.Curves
            ' Empty curves are collected first and removed after the loop, because a collection
            ' cannot change while For Each is walking it.
            If curve.NumberOfPoints = 0 Then
                rows.Add(curve)
            End If
        Next

        run.RemoveCurves(rows)
        Return run

    End Function

    ''' <summary>
    ''' Adds only the curves that have points, renaming each one so its name is unique within the
    ''' run. Hashtable values come out in no fixed order, so which duplicate receives which unique
    ''' name is not predictable.
    ''' </summary>
    Private Sub AddCurvesToRun(ByVal run As Run, ByVal curves As Hashtable)

        Dim curve As Curve
        Dim curveName As String

        For Each curve In curves.Values
            If curve.NumberOfPoints > 0 Then
                curveName = curve.Name
                curve.Name = run.GetUniqueCurveName(curveName)
                run.AddCurve(curve)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns False without touching value when index lies beyond the last field. Otherwise it
    ''' returns the TryParse result, and on a failed parse TryParse sets value to 0. For "1.5\tabc",
    ''' index 0 gives True with 1.5, index 1 gives False with 0, and index 2 gives False with value
    ''' unchanged.
    ''' </summary>
    Private Function GetColumnValue(ByVal data As String, ByVal index As Integer, ByRef value As Double) As Boolean
        Dim columns() As String

        columns = data.Split(Chr(9))
        If index > columns.Length - 1 Then
            Return False
        End If
        Return Double.TryParse(columns(index), NumberStyles.Float, _decimalNumberFormat, value)
    End Function

    ''' <summary>
    ''' One parsable field is enough: "Time\t1.5" gives True, while "Name\tValue" gives False. The
    ''' result depends on the format currently held in _decimalNumberFormat.
    ''' </summary>
    Private Function RowContainsNumericValue(ByVal data As String) As Boolean

        Dim columns() As String
        columns = data.Split(Chr(9))

        Dim columnValue As Double

        For Each value As String In columns
            If Double.TryParse(value, NumberStyles.Float, _decimalNumberFormat, columnValue) Then
                Return True
            End If
        Next

        Return False

    End Function

    Private Function CurveNameExists(ByVal curves As Hashtable, ByVal name As String) As Boolean
        For Each existing As Curve In curves.Values
            If existing.Name = name Then
                Return True
            End If
        Next
        Return False
    End Function

    ' Parses a row containing tabbed headers, for example curve names in LigandTracer export
    ' files.
    ' Uses the text to create a Hashtable where the curve index is key to a Curve object that also
    ' contains the name of the curve. The value that contains the text is stored as curve name. Any curve names
    ' created will be given unique names using the given runId.
    Private Function ParseTabbedHeaderRow(ByVal header As String, ByVal runId As String) As Hashtable

        Dim baseName As String

        Dim token1 As String
        Dim token2 As String

        Dim columnNames() As String
        Dim columnIndex As Integer
        Dim containsCurves As Boolean

        Dim curveIdentifierColumn As Integer

        Dim index As Integer

        Dim curveNames As New Hashtable
        Dim colorRotator As ColorRotator
        Dim identifierMode As String = Nothing

        colorRotator = New ColorRotator

        columnNames = header.Split(Chr(9))

        ' Headers are compared in neighbouring pairs, so fewer than two columns cannot name a
        ' curve and the table comes back empty.
        If columnNames.Length < 2 Then
            Return curveNames
        End If

        index = 0

        ' Each column is compared with the next one; the loop stops once index reaches the last
        ' column, so every adjacent pair is tested once.
        Do

            token1 = columnNames(index).Trim
            token2 = columnNames(index + 1).Trim

            ' An empty name on either side means the pair does not describe a curve.
            If token1.Length < 1 OrElse token2.Length < 1 Then
                containsCurves = False
            ElseIf IsNumeric(token1) OrElse IsNumeric(token2) Then
                containsCurves = False
            ElseIf token1.ToUpper.Equals("X") AndAlso token2.ToUpper.Equals("Y") Then
                ' must come first in case token1 = "A" and token2 = "B"; in this case it is an X & Y column
                containsCurves = True
                ' A plain "X" and "Y" pair names the curve "curve".
                curveIdentifierColumn = index
                identifierMode = "curve"
            ElseIf (token1.Length >= 3) AndAlso (token1.Substring(0, token1.Length - 1).Equals(token2.Substring(0, token2.Length - 1))) Then
                containsCurves = True
                curveIdentifierColumn = index
                ' Both branches drop the last two characters, whatever the suffix is.
                If token1.ToUpper.EndsWith("_X") Then
                    ' remove "_X" from curve names
                    identifierMode = token1.Substring(0, token1.Length - 2)
                Else
                    ' remove "_A" from curve names
                    identifierMode = token1.Substring(0, token1.Length - 2)
                End If
            ElseIf (token1.Length >= 3) AndAlso (token1.Substring(1, token1.Length - 1).Equals(token2.Substring(1, token2.Length - 1))) Then
                ' Matches names that differ only in their first character; "X_Sample1" and
                ' "Y_Sample1" give "Sample1" once the first two characters are dropped. For "A_X,
                ' A_Y, B_X, B_Y" only pairs 0-1 and 2-3 match, because "A_Y" and "B_X" share
                ' neither the prefix nor the suffix.
                containsCurves = True
                curveIdentifierColumn = index
                ' Both branches drop the first two characters, whatever the prefix is.
                If token1.ToUpper.StartsWith("X_") Then
                    ' remove "X_" from curve names
                    identifierMode = token1.Substring(2, token1.Length - 2)
                Else
                    ' remove "A_" from curve names
                    identifierMode = token1.Substring(2, token1.Length - 2)
                End If
            Else
                containsCurves = False
            End If

            If containsCurves Then
                baseName = identifierMode
                columnIndex = 2
                Do While CurveNameExists(curveNames, baseName)
                    ' name is already given, name it something else
                    baseName = identifierMode & "(" & columnIndex.ToString & ")"
                    columnIndex += 1
                Loop

                ' The key is the column index of the pair's first column, and each new curve takes
                ' the next rotator color.
                curveNames.Add(curveIdentifierColumn, New Curve(baseName, "", runId, colorRotator.GetNextColor))
            End If

            index += 1

        Loop Until index >= columnNames.Length - 1

        Return curveNames

    End Function

    ''' <summary>
    ''' CreateLTExportRun builds the run and reports the layout through its ByRef flags, and those
    ''' flags choose the parser below. The run comes back as Nothing for content that
    ''' CreateLTExportRun rejects, so this expects content that IsFileLTExport has accepted.
    ''' </summary>
    Private Function ParseLTExportFile(ByVal path As String, ByVal fileContent As String) As Run

        Dim xyExportFile As Boolean
        Dim isTDExport As Boolean
        Dim isColumnExport As Boolean

        Dim run As New Run()

        ' create a new run and set general properties such as ID, filename, axis settings, etc...
        run = CreateLTExportRun(path, fileContent, xyExportFile, isTDExport, isColumnExport)

        ' An X/Y export with side-by-side columns is rearranged first; a sequential X/Y export is
        ' split at its "Curve <nr>" markers; anything else is read as a raw position table.
        If xyExportFile Then
            If isColumnExport Then
                ' T1D columns
                Call ParseTDColumnExport(fileContent, run)
            Else
                run.AddCurves(CreateLTExportCurves(fileContent, run.ID))
            End If
        Else
            run.AddCurves(CreateLTRawExportCurves(fileContent, run.ID))
        End If

        ' isTDExport turns True as soon as any "Property " row is seen, so the instrument type is
        ' written only for exports without such rows.
        If Not isTDExport Then
            run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_type), "LigandTracer")
        End If

        Return run

    End Function

    ''' <summary>
    ''' Rearranges a side-by-side column layout into the sequential "Curve &lt;nr&gt;" sections that
    ''' CreateLTExportCurves reads. It needs "Property Solid support" followed by "Curve" in the
    ''' text; without it, IndexOf returns -1 and the second search throws.
    ''' </summary>
    Private Sub ParseTDColumnExport(ByVal fileContent As String, ByRef run As Run)
        Dim columnSection As String
        Dim sectionstart As Integer
        Dim sectionEnd As Integer
        Dim curveColumns As New List(Of String)
        Dim columns As Integer
        Dim rows As Integer

        sectionstart = fileContent.IndexOf("Property Solid support")
        sectionEnd = fileContent.IndexOf("Curve", sectionstart)

        columnSection = fileContent.Substring(sectionEnd).Trim

        columns = 1
        rows = 1

        Dim last As Integer = 0
        Dim pos As Integer = 0
        Dim newpos1 As Integer
        Dim newpos2 As Integer
        ' Each cell is a key and value pair of tab fields ending at the next tab or CRLF.
        ' sectionEnd finds the tab inside the cell and pos finds the delimiter after it; where
        ' only one delimiter is found, Max picks it because the other is -1.
        While True
            newpos1 = columnSection.IndexOf(Chr(9), pos + 1)
            newpos2 = columnSection.IndexOf(Chr(13) & Chr(10), pos + 1)
            If newpos1 = -1 AndAlso newpos2 = -1 Then
                Exit While
            End If
            If (newpos1 = -1) Xor (newpos2 = -1) Then
                sectionEnd = Math.Max(newpos1, newpos2)
            Else
                sectionEnd = Math.Min(newpos1, newpos2)
            End If

            'check for end of file
            newpos1 = columnSection.IndexOf(Chr(9), sectionEnd + 1)
            newpos2 = columnSection.IndexOf(Chr(13) & Chr(10), sectionEnd + 1)
            If newpos1 = -1 AndAlso newpos2 = -1 Then
                ' With no delimiter left, the cell runs to the end of the text; the next pass then
                ' searches from Length, finds nothing and leaves the loop.
                pos = columnSection.Length - 1
            ElseIf (newpos1 = -1) Xor (newpos2 = -1) Then
                pos = Math.Max(newpos1, newpos2)
            Else
                pos = Math.Min(newpos1, newpos2)
            End If
            ' Inserting cell (row r, column c) at r*c - 1 keeps each column's cells together. With
            ' rows "Curve\t1\tCurve\t2" and "Curve name\tA\tCurve name\tB" the list becomes "Curve
            ' 1, Curve name A, Curve 2, Curve name B". This requires every row to have the same
            ' number of cells.
            curveColumns.Insert((rows * columns) - 1, columnSection.Substring(last, pos - last + 1).Trim & Chr(13) & Chr(10))
            last = pos + 1

            columns = columns + 1
            ' pos points at the CR of a CRLF only at the end of a row, which starts a new row at
            ' column 1; only CRLF ends a row here.
            If columnSection(pos) = Chr(13) Then
                rows = rows + 1
                columns = 1
            End If
        End While

        run.AddCurves(CreateLTExportCurves(String.Join("", curveColumns.ToArray()), run.ID))

    End Sub

    ''' <summary>
    ''' Reads a table that starts after a row beginning with "name". Column 0 holds a label of the
    ''' form "n:m |text", column 2 holds the time, and columns 3 and up each feed one position
    ''' curve. An event is added wherever the part of the label before ":" changes.
    ''' </summary>
    Private Function CreateLTRawExportCurves(ByVal fileContent As String, ByVal runId As String) As ArrayList

        ' Rows whose label starts with "0:" produce no event, because they match this starting
        ' label; a first label such as "1:0 |Baseline" produces an event named "Baseline".
        Dim lastLabel As String = "0:0 |Start"
        Dim curves As New ArrayList
        Dim curve As Curve
        Dim generateEvent As Boolean
        Dim c As Integer
        Dim i As Integer

        Dim rows() As String

        Dim eventName As String
        Dim rowElements() As String
        Dim printing As Boolean

        Dim time As Double
        Dim value As Double

        ' replace all occurances of CrLf with Lf
        Const CR_EOL_AND_LF_EOL As String = Chr(13) & Chr(10)
        fileContent = fileContent.Replace(CR_EOL_AND_LF_EOL, vbLf)
        ' Replace occurances of Cr not followed by Cr with Lf
        fileContent = fileContent.Replace(Chr(13), vbLf)

        rows = fileContent.Trim.Split(ControlChars.Lf)
        _progressForm.ProgressMax = rows.Length
        Dim curRow As Integer
        For curRow = 0 To rows.Length - 1
            Dim row As String = rows(curRow)
            c = curRow
            _progressForm.Progress = c

            ' find the start of curves
            If (row.ToLower.StartsWith("name")) Then
                printing = True
                Continue For
            End If

            If printing Then
                ' Every data row needs a ":" in column 0 and at least three columns, or the
                ' Substring and index calls fail.
                rowElements = row.Trim.Split(Chr(9))
                ' read event & time / temperature values
                If Not lastLabel.Substring(0, lastLabel.IndexOf(":")).Equals(rowElements(0).Substring(0, rowElements(0).IndexOf(":"))) Then
                    ' separate curves with labels
                    lastLabel = rowElements(0)
                    ' The flag applies to every position column of the row, so all curves get the
                    ' event at the same time.
                    generateEvent = True
                Else
                    generateEvent = False
                End If
                ' Column 2 holds the time and column 1 is not read.
                time = Double.Parse(rowElements(2), NumberStyles.Float, _decimalNumberFormat)

                ' get curve values from columns 4 -> n
                For i = 3 To rowElements.Length - 1
                    ' Curves are created as columns appear: column 3 feeds "Position 0", column 4
                    ' feeds "Position 1", and so on. A curve that first appears in a later row
                    ' lacks the points of the earlier rows.
                    If i - 3 > curves.Count - 1 Then
                        ' create a new curve
                        curve = New Curve("Position " & (i - 3).ToString, "", runId)
                        curves.Add(curve)
                    Else
                        ' pick an existing curve
                        curve = DirectCast(curves(i - 3), Curve)
                    End If
                    value = Double.Parse(rowElements(i), NumberStyles.Float, _decimalNumberFormat)
                    curve.AppendDataPoint(time, value)
                    If generateEvent Then
                        ' The event name is the label text after the first "|"; without a "|" the
                        ' IndexOf result of -1 plus 1 gives 0, so the whole label is used.
                        ' GetUniqueEventName separates repeated label texts.
                        eventName = curve.GetUniqueEventName(lastLabel.Substring(lastLabel.IndexOf("|") + 1))
                        curve.AddCurveEvent(New CurveEvent(eventName, time, curve))
                    End If
                Next
            End If

        Next

        Return curves

    End Function

    ''' <summary>
    ''' Splits the text at each "Curve&lt;tab&gt;&lt;digits&gt;" marker and builds one curve per
    ''' section, skipping sections that CreateLTExportCurve rejects.
    ''' </summary>
    Private Function CreateLTExportCurves(ByVal fileContent As String, ByVal runId As String) As ArrayList

        Dim curves As New ArrayList
        Dim curve As Curve
        Dim colorRotator As New ColorRotator
        Dim sections As MatchCollection
        Dim i As Integer
        Dim numberOfCurves As Integer
        Dim section As String
        Dim symbolRotator As New ColorSymbolRotator

        ' divide sections with "Curve <nr>"
        sections = Regex.Matches(fileContent, "Curve\t\d+")

        ' Text without any marker yields an empty list.
        If sections.Count = 0 Then
            Return New ArrayList
        End If

        ' The loop covers every marker that has a successor, and the last section is read after
        ' it; with 3 markers the loop reads sections 0 and 1. A single marker clamps this value to
        ' 0, and the loop then reads that section to the end of the text.
        numberOfCurves = sections.Count - 2
        If numberOfCurves < 0 Then
            numberOfCurves = 0
        End If

        _progressForm.ProgressMax = numberOfCurves
        ' create the curves
        For i = 0 To numberOfCurves

            _progressForm.Progress = i
            If sections.Count > 1 Then
                section = fileContent.Substring(sections(i).Index, sections(i + 1).Index - sections(i).Index)
            Else
                section = fileContent.Substring(sections(i).Index)
            End If

            curve = CreateLTExportCurve(section, runId)
            ' Colors and symbols advance only for accepted curves, so rejected sections leave no
            ' gaps in the rotation.
            If Not curve Is Nothing Then

                ' successfully read a curve
                curve.ZedGraphColor = colorRotator.GetNextColor
                curve.ZedGraphSymbol = symbolRotator.NextSymbol
                curves.Add(curve)

            End If

        Next

        ' After the For loop, i equals numberOfCurves + 1, which is the index of the last marker,
        ' so this section runs to the end of the text.
        If sections.Count > 1 Then

            section = fileContent.Substring(sections(i).Index)
            curve = CreateLTExportCurve(section, runId)

            If Not curve Is Nothing Then
                ' successfully read a curve
                curve.ZedGraphColor = colorRotator.GetNextColor
                curve.ZedGraphSymbol = symbolRotator.NextSymbol
                curves.Add(curve)
            End If

        End If

        Return curves

    End Function

    ''' <summary>
    ''' Reads the "Curve &lt;key&gt;&lt;tab&gt;value" rows of one section through look-behind
    ''' patterns, then takes every numeric tab pair as a data point. ".*" stops before LF but keeps
    ''' a CR, which is why every value is trimmed.
    ''' </summary>
    Private Function CreateLTExportCurve(ByVal curveSection As String, ByVal runId As String) As Curve

        Dim curve As Curve
        Dim curveName As String = Nothing
        Dim isProtected As Boolean
        Dim curveType As String = "curve"
        Dim matches As MatchCollection
        Dim match As Match
        Dim concentration As String
        Dim generateStartEvent As Boolean = True

        match = Regex.Match(curveSection, "(?<=Curve name\t).*")
        If match.Success Then
            curveName = match.Value.Trim
        End If

        match = Regex.Match(curveSection, "(?<=Curve protected\t).*")
        If match.Success Then
            ' Boolean.Parse accepts "True" or "False" in any case and throws on anything else.
            isProtected = Boolean.Parse(match.Value.Trim)
        End If

        match = Regex.Match(curveSection, "(?<=Curve type\t).*")
        If match.Success Then
            curveType = match.Value.Trim
        End If
        ' Expects a "Curve name" row, because curveName is still Nothing otherwise.
        If curveName.EndsWith("LevelIndicator") Then
            ' "LevelIndicator" curves were introduced inerroneously in some LT export files and should
            ' be 'scatter' curves.
            curveType = "scatter"
        End If

        ' Only the type "curve", in any case, produces a Curve; every other type, including the
        ' forced "scatter", makes the section count as rejected. A section without a "Curve type"
        ' row counts as "curve".
        If curveType.ToUpper.Equals("CURVE") Then
            curve = New Curve(runId)
            curve.Name = curveName
        Else
            Return Nothing
        End If

        match = Regex.Match(curveSection, "(?<=Curve ligand\t).*")
        If match.Success Then
            curve.Ligand = match.Value.Trim
        End If

        match = Regex.Match(curveSection, "(?<=Curve concentration \(M\)\t).*")
        If match.Success Then
            concentration = match.Value.Trim
            If concentration.Length = 0 Then
                curve.LigandConcentration = 0.0
            Else
                ' An empty cell means 0.0. NumberStyles.Any also accepts thousands separators,
                ' currency symbols and negatives in parentheses under the file's number format.
                curve.LigandConcentration = Double.Parse(concentration, NumberStyles.Any, _decimalNumberFormat)
            End If
        End If

        match = Regex.Match(curveSection, "(?<=Curve target\t).*")
        If match.Success Then
            curve.Target = match.Value.Trim
        End If

        match = Regex.Match(curveSection, "(?<=Curve description\t).*")
        If match.Success Then
            curve.Description = match.Value.Trim
        End If

        Dim eventStr() As String
        Dim value As Double
        Dim temp As Double

        matches = Regex.Matches(curveSection, "(?<=Curve event\t).*")
        For Each match In matches
            eventStr = match.Value.Split(Chr(9))
            ' An event row holds the time in field 0 and the name in field 1. Any explicit event
            ' turns off the automatic "Start" event.
            curve.AddCurveEvent(New CurveEvent(eventStr(1), (Double.Parse(eventStr(0), NumberStyles.Float, _decimalNumberFormat)), curve), True)
            generateStartEvent = False
        Next

        ' A token starts with an optional "-" and a digit, followed by digits, dots, commas, E, +
        ' or -. IgnoreCase lets "e" count as the exponent. Any such tab-separated pair in the
        ' section becomes a point, wherever it sits.
        matches = Regex.Matches(curveSection, "(?<x>-?\d[,.\dE+-]*)\t(?<y>-?\d[,.\dE+-]*)", RegexOptions.IgnoreCase)
        For Each match In matches
            If Not Double.TryParse(match.Groups("x").Value, NumberStyles.Float, _decimalNumberFormat, value) Then
                ' A token that matches the pattern but does not parse, such as "1.2.3", is stored
                ' as Double.MaxValue, the same marker used for out-of-range points in
                ' ParseIMAPExportFile.
                value = Double.MaxValue
            End If
            If Not Double.TryParse(match.Groups("y").Value, NumberStyles.Float, _decimalNumberFormat, temp) Then
                temp = Double.MaxValue
            End If
            curve.AppendDataPoint(value, temp)
            If generateStartEvent Then
                ' With no explicit events, the curve gets a single "Start" event at the x value of
                ' its first point.
                curve.AddCurveEvent(New CurveEvent("Start", value, curve))
                generateStartEvent = False
            End If
        Next

        Return curve

    End Function

    Private Function IsFileLTExport(ByVal path As String, ByVal fileContent As String) As Boolean

        Dim xyExportFile As Boolean
        Dim isTDExport As Boolean
        Dim isColumnExport As Boolean

        If fileContent.Length = 0 Then
            Return False
        End If

        ' Builds a run only to decide whether the text is recognized and then discards it. The
        ' call still sets _decimalNumberFormat from the text.
        Return Not CreateLTExportRun(path, fileContent, xyExportFile, isTDExport, isColumnExport) Is Nothing

    End Function

    ' Creates a new LigandTracer run based on the given file content. The passed ByRef variables will
    ' contain information of the contents of the given file content. This way information about the content
    ' can be retrieved even thou the LT-specific data has not been parsed.
    Private Function CreateLTExportRun(ByVal path As String, ByVal fileContent As String, ByRef xyExportFile As Boolean, ByRef isTDExport As Boolean, ByRef isColumnExport As Boolean) As Run
        Const isLtFile As Boolean = True
        Dim run As Run = Nothing

        Dim pos As Integer
        Dim match As Match
        Dim headerExists As Boolean
        Dim matches As MatchCollection
        Dim strPos As Integer
        Dim value As Double
        Dim dateTime As Date
        Dim sections() As String
        Dim decimalNumberSection As String

        Const HEADER_STRING As String = "X" & Chr(9) & "Y" & ControlChars.CrLf ' Both X and Y should be exported for the header to be present

        headerExists = False
        isTDExport = False
        isColumnExport = False

        ' Both flags start out True and the rows found below lower them; the final check turns the
        ' result into the choice of layout.
        run = New Run(path, True, _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)
        headerExists = True
        xyExportFile = isLtFile

        ' Two X/Y header pairs on one line mean side-by-side columns.
        If fileContent.IndexOf("X" & Chr(9) & "Y" & Chr(9) & "X" & Chr(9) & "Y") > -1 Then
            ' column LT export present
            isColumnExport = True
            pos = fileContent.LastIndexOf("X" & Chr(9) & "Y")
            ' LastIndexOf finds the last header cell; skipping "X<tab>Y" and its CRLF moves the
            ' sample to the first data value after the header row.
            pos = pos + ("X" & Chr(9) & "Y" & ControlChars.CrLf).Length
            decimalNumberSection = fileContent.Substring(pos)
        Else
            ' normal LT file
            pos = fileContent.IndexOf(HEADER_STRING)
            pos = pos + HEADER_STRING.Length

            matches = Regex.Matches(fileContent, "Curve\t\d+")
            ' With a second marker, the sample stops at it, so only the first curve's numbers
            ' decide the format.
            If matches.Count > 1 Then
                strPos = matches(1).Index
                decimalNumberSection = fileContent.Substring(pos, strPos - pos)
            Else
                decimalNumberSection = fileContent.Substring(pos)
            End If
        End If

        ' The format detected here is used for every later parse of this text, including the
        ' curves and "Analysis temp".
        Call SetupDecimalNumberFormat(decimalNumberSection)

        ' read filename info
        match = Regex.Match(fileContent, "(?<=Result filename\t).*")
        If match.Success Then
            run.Description = "Exported from: " & match.Value.Trim
            headerExists = isLtFile And headerExists
            xyExportFile = isLtFile And xyExportFile
        End If

        ' read name
        match = Regex.Match(fileContent, "(?<=Plot name\t).*")
        ' Any "Plot name" row clears headerExists, and its absence rules out an X/Y export. The
        ' display name set here is then replaced by the file name of path, so "data\run1.txt"
        ' shows as "run1.txt".
        If match.Success Then
            run.DisplayName = match.Value.Trim
            headerExists = False
        Else
            xyExportFile = False
        End If

        If Not run Is Nothing Then
            run.DisplayName = System.IO.Path.GetFileName(run.Filename)
        End If

        match = Regex.Match(fileContent, "(?<=Plot xlabel\t).*")
        If match.Success Then
            run.XAxisLabel = match.Value.Trim
            ' find X-axis unit
            Select Case True
                Case (match.Value.IndexOf("(h)") > -1)
                    run.XAxisUnit = Run.XAxisUnits.Hours
                Case (match.Value.IndexOf("(min)") > -1)
                    run.XAxisUnit = Run.XAxisUnits.Minutes
                Case (match.Value.IndexOf("(s)") > -1)
                    run.XAxisUnit = Run.XAxisUnits.Seconds
                Case (match.Value.IndexOf("(days)") > -1)
                    run.XAxisUnit = Run.XAxisUnits.Days
                Case Else
                    run.XAxisUnit = Run.XAxisUnits.Other
            End Select
            headerExists = False
            xyExportFile = isLtFile And xyExportFile
        Else
            xyExportFile = False
        End If

        match = Regex.Match(fileContent, "(TimeFromStart).*")
        ' Without a look-behind, the label includes "TimeFromStart" itself. This row marks a raw
        ' export by setting headerExists, and its absence clears that flag.
        If match.Success Then
            run.XAxisLabel = match.Value.Trim
            ' find X-axis unit
            Select Case True
                Case (match.Value.IndexOf("(h)") > -1)
                    run.XAxisUnit = Run.XAxisUnits.Hours
                Case (match.Value.IndexOf("(min)") > -1)
                    run.XAxisUnit = Run.XAxisUnits.Minutes
                Case (match.Value.IndexOf("(s)") > -1)
                    run.XAxisUnit = Run.XAxisUnits.Seconds
                Case (match.Value.IndexOf("(days)") > -1)
                    run.XAxisUnit = Run.XAxisUnits.Days
                Case Else
                    run.XAxisUnit = Run.XAxisUnits.Other
            End Select
            headerExists = True
            xyExportFile = isLtFile And xyExportFile
        Else
            headerExists = False
        End If

        match = Regex.Match(fileContent, "(?<=Plot ylabel\t).*")
        If match.Success Then
            run.YAxisLabel = String.Format("Signal ({0})", match.Value.Trim)

            ' A "Plot ylabel" row clears headerExists even after "TimeFromStart" has set it, so an
            ' X/Y export keeps its X/Y route.
            headerExists = False
            xyExportFile = isLtFile And xyExportFile
        End If

        ' read all rows containing "Property "
        matches = Regex.Matches(fileContent, "(?<=Property ).*")
        For Each match In matches
            ' Each property row must contain a tab, or sections(1) does not exist.
            sections = match.Value.Split(Chr(9))
            If sections(0).ToLower.Equals("Analysis date".ToLower) Then
                If sections(1).Trim.Length > 0 Then
                    If Date.TryParse(sections(1).Trim, dateTime) Then
                        ' A parsable date is rewritten in the current culture's short date and
                        ' time format; otherwise the text is stored unchanged.
                        run.UpdateOrAddPropertyValue(sections(0), dateTime.ToShortDateString & " " & dateTime.ToShortTimeString, True)
                    Else
                        run.UpdateOrAddPropertyValue(sections(0), sections(1).Trim, True)
                    End If
                End If
            ElseIf sections(0).ToLower.Equals("Analysis temp".ToLower) Then
                If sections(1).Trim.Length > 0 Then
                    If Double.TryParse(sections(1).Trim, NumberStyles.Any, _decimalNumberFormat, value) Then
                        ' value is parsed with number format of LT export file
                        run.UpdateOrAddPropertyValue(sections(0), value.ToString(_preferences.NumberFormat), True)
                    Else
                        run.UpdateOrAddPropertyValue(sections(0), sections(1).Trim, True)
                    End If
                End If
            Else
                run.UpdateOrAddPropertyValue(sections(0), sections(1).Trim, True)
            End If
            isTDExport = True
        Next

        ' If ealier testst didn't determine that this file is a standard LT export file(s)
        ' one more test should be made to see if the file is a standard file without any 'numeric' header
        If Not xyExportFile AndAlso Not headerExists Then
            run = Nothing
        ElseIf headerExists Then
            xyExportFile = False
        End If

        Return run

    End Function

    ''' <summary>
    ''' Reads lines until the end of the stream or the first empty line, and splits each line on
    ''' tabs. Rows after a blank line are never read.
    ''' </summary>
    Private Function ReadTabbedFile(ByVal stream As StreamReader) As ArrayList

        Dim row As String
        Dim list As ArrayList = New ArrayList
        Dim fields() As String

        Do
            row = stream.ReadLine
            If row Is Nothing OrElse row.Length = 0 Then
                Exit Do
            Else
                fields = row.Split(Chr(9))
                list.Add(fields)
            End If

        Loop

        Return list

    End Function

    Private Sub InitiateChart()

        ' Uses the run's file name as the chart title, so _run must already be set.
        _chart.GraphPane.Title.Text = _run.Filename
        _chart.GraphPane.IsFontsScaled = False

        _chart.GraphPane.Legend.IsVisible = False
        _chart.GraphPane.XAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.YAxis.MajorGrid.IsZeroLine = False
        ' A grace of 0.01 pads each axis by 1% of the data range; for x from 0 to 1000 the axis is
        ' widened by 10 on each side before ZedGraph rounds the scale.
        _chart.GraphPane.XAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.XAxis.Scale.MaxGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MaxGrace = 0.01

    End Sub

End Class
