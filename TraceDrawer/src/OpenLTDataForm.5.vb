Option Strict On

Imports ZedGraph
Imports SourceGrid2
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Globalization

Partial Public Class OpenLTDataForm
    Inherits System.Windows.Forms.Form

#Region "Open LT data"

    ''' <summary>
    ''' Builds a Run from the already loaded _ltData in several steps. It chooses a half-life,
    ''' creates the curves from either the selected positions or the user curves, and gives each
    ''' curve a colour and symbol. It then summarises the block temperatures and fills the mandatory
    ''' and custom run properties. _selectedPositionData picks the branch throughout, so the
    ''' half-life and the curve set always come from the same source.
    ''' </summary>
    Private Function OpenRun() As Run
        Dim positionDataLabel As String
        Dim dataselection, positionName As String
        Dim curve As Curve
        Dim cRotator As ColorRotator
        Dim cSymbolRotator As ColorSymbolRotator
        Dim newrun As Run
        Dim xArr, yArr() As Double
        Dim curves As ArrayList
        ' Starting maxtemp at Double.MinValue and mintemp (below) at Double.MaxValue means the
        ' first block's temperature replaces both.
        Dim maxtemp As Double = Double.MinValue
        Dim meantemp, mintemp As Double
        Dim myLTBlock As LigandTracerBlock
        Dim halfLifeTime As Double
        Dim index As Integer
        Dim curveNuclide As Nuclide
        Dim nuclideStringArray() As String

        mintemp = Double.MaxValue

        positionDataLabel = ""
        dataselection = Nothing
        ' The two flags add suffixes to the run name in a fixed order, so a file "X" with both set
        ' becomes "X_continous_gapped".
        If _continuosData Then
            positionDataLabel = positionDataLabel & "_continous"
        End If
        If _blockGappedData Then
            positionDataLabel = positionDataLabel & "_gapped"
        End If

        ' Get the right halflife based on position data or whole data
        If _selectedPositionData Then
            ' In position mode the half-life follows the nuclide chosen in the combo box, not the
            ' value stored in the file.
            curveNuclide = GetNuclide(_halflifeComboBox.SelectedItem.ToString)
            halfLifeTime = NuclideToHalflife(curveNuclide)
        Else
            halfLifeTime = _ltData.myHalflife
        End If

        ' Create run with it's properties
        newrun = New Run(_ltData.myFilename & positionDataLabel, True, _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)

        ' Create curves
        If _selectedPositionData Then
            ' Both builders receive the new run's ID, so the curves are tied to this run before
            ' AddCurves is called.
            curves = CreateSelectedPositionCurves(newrun.ID, halfLifeTime)
        Else
            curves = CreateUserCurves(newrun.ID, halfLifeTime)
        End If

        ' The colour and symbol rotators are fresh for each run, so the first curve always gets
        ' each rotator's first colour and symbol.
        newrun.AddCurves(curves)
        cRotator = New ColorRotator
        cSymbolRotator = New ColorSymbolRotator
        For Each curve In newrun.Curves
            curve.ZedGraphColor = cRotator.GetNextColor
            curve.ZedGraphSymbol = cSymbolRotator.NextSymbol
        Next

        ' Set the min, max and mean temps of this run.
        For Each myLTBlock In _ltData.blocks
            ' Each block contributes once to the min, max and running sum, e.g. temperatures 36.5,
            ' 37.0, 37.5 give min 36.5, max 37.5 and a sum of 111.0.
            If myLTBlock.myTemperature > maxtemp Then maxtemp = myLTBlock.myTemperature
            If myLTBlock.myTemperature < mintemp Then mintemp = myLTBlock.myTemperature
            meantemp += myLTBlock.myTemperature
        Next
        ' The sum is divided by the number of blocks, so 111.0 over 3 blocks gives a mean of 37.0.
        meantemp /= _ltData.blocks.GetLength(0)

        ' The Filename property takes the run's ID, which at this point is the name built from the
        ' file name plus any suffix.
        newrun.UpdatePropertyValue(newrun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename), newrun.ID)
        newrun.UpdatePropertyValue(newrun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_type), "LigandTracer", True)
        newrun.UpdatePropertyValue(newrun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_id), _ltData.myInstrumentId, True)
        newrun.UpdatePropertyValue(newrun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Software), "LigandTracer", True)
        newrun.UpdatePropertyValue(newrun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Solid_support), "Petri dish")
        ' The analysis time is taken from the first block's timestamp only, as short date and
        ' short time joined by a space.
        newrun.UpdatePropertyValue(newrun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_time), String.Format("{0} {1}", _ltData.blocks(0).myTimeStamp.ToShortDateString, _ltData.blocks(0).myTimeStamp.ToShortTimeString), True)
        ' Written as mean followed by the range, e.g. "37.0 (36.5 - 37.5)"; the "#0.0" format
        ' rounds to one decimal.
        newrun.UpdatePropertyValue(newrun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_temp), meantemp.ToString("#0.0") & " (" & mintemp.ToString("#0.0") & " - " & maxtemp.ToString("#0.0") & ")", True)
        ' Temperature control is judged from the first block alone; its set point is shown rounded
        ' to a whole number, e.g. "Yes (37)".
        If _ltData.blocks(0).isTempControl Then
            newrun.AddProperty(New CustomProperty("Temp control", "Yes (" & _ltData.blocks(0).mySetTemp.ToString("#0") & ")", True, "Run data"))
        Else
            newrun.AddProperty(New CustomProperty("Temp control", "No", True, "Run data"))
        End If
        newrun.XAxisUnit = Run.XAxisUnits.Minutes
        ' The Y label depends on the instrument id pattern checked by CheckInstrumentTypeFluo; a
        ' half-life correction below replaces it with the CPS corrected label.
        If CheckInstrumentTypeFluo(_ltData.myInstrumentId) Then
            newrun.YAxisLabel = "Signal (I)"
        Else
            newrun.YAxisLabel = "Signal (CPS)"
        End If
        If _selectedPositionData Then
            ' A half-life of 1.0E+20 or more is treated here as no correction, so only smaller
            ' values record the nuclide and its half-life.
            If halfLifeTime < 1.0E+20 Then
                newrun.YAxisLabel = "Signal (CPS) halflife corrected"
                newrun.AddProperty(New CustomProperty("Nuclide correction", "Yes", True, "Run data"))
                newrun.AddProperty(New CustomProperty("Nuclide", (GetNuclideName(curveNuclide)), True, "Run data"))
                ' Element 1 of the returned array goes in parentheses in the property name and
                ' element 0 becomes the value.
                nuclideStringArray = NuclideHalflifeToString(halfLifeTime)
                newrun.AddProperty(New CustomProperty("Nuclide halflife" & " (" & nuclideStringArray(1) & ")", nuclideStringArray(0), True, "Run data"))
            Else
                newrun.AddProperty(New CustomProperty("Nuclide correction", "No", True, "Run data"))
            End If
        Else
            If _ltData.myHalflife < 1.0E+20 Then
                newrun.YAxisLabel = "Signal (CPS) halflife corrected"
                newrun.AddProperty(New CustomProperty("Nuclide correction", "Yes", True, "Run data"))
                newrun.AddProperty(New CustomProperty("Nuclide", _ltData.myNuclide, True, "Run data"))
                nuclideStringArray = NuclideHalflifeToString(_ltData.myHalflife)
                newrun.AddProperty(New CustomProperty("Nuclide halflife" & " (" & nuclideStringArray(1) & ")", nuclideStringArray(0), True, "Run data"))
            Else
                newrun.AddProperty(New CustomProperty("Nuclide correction", "No", True, "Run data"))
            End If
        End If
        newrun.AddProperty(New CustomProperty("Number of blocks", _ltData.myBlocksPerRun.ToString, True, "Run data"))
        newrun.AddProperty(New CustomProperty("Rounds per block", _ltData.myRoundsPerBlock.ToString, True, "Run data"))
        newrun.AddProperty(New CustomProperty("Stops per round", _ltData.myStopsPerRound.ToString, True, "Run data"))
        ' The stop time is divided by 1000 to fill a property labelled in seconds, so 5000 becomes
        ' "5".
        newrun.AddProperty(New CustomProperty("Measuring time (s)", (_ltData.myTimePerStop / 1000).ToString, True, "Run data"))
        If _selectedPositionData Then
            positionName = _referenceComboBox.SelectedItem.ToString
            ' Each selected active position is paired with the reference, e.g. A1 and A2 with
            ' reference B1 give "A1-B1, A2-B1"; with "None" only the active names are listed.
            For Each index In _activeListBox.SelectedIndices
                Dim activePosName As String = CStr(_activeListBox.Items(index))
                If positionName <> "None" Then
                    dataselection = dataselection & ", " & String.Format("{0}-{1}", activePosName, positionName)
                Else
                    dataselection = dataselection & ", " & String.Format("{0}", activePosName)
                End If
            Next
            ' Every entry is appended with a leading ", " (dataselection starts as Nothing), so
            ' the first two characters are dropped, e.g. ", A1, A2" becomes "A1, A2".
            dataselection = dataselection.Substring(2)
            newrun.AddProperty(New CustomProperty("Data selection", dataselection, True, "Run data"))
        Else
            ' Outside position mode the selection is recorded as the file's peak and background
            ' strings joined by "-".
            newrun.AddProperty(New CustomProperty("Data selection", String.Format("{0}-{1}", _ltData.myPeakstr, _ltData.myBgstr), True, "Run data"))
        End If
        Return newrun
    End Function

#End Region

#Region "Open LT2 data"

    ''' <summary>
    ''' Opens the LT xml file.
    ''' Checks if the file is an unencrypted xml file. If not decryption is executed.
    ''' </summary>
    Private Function OpenLT2Xml(ByVal path As String) As Xml.XmlDocument
        Dim xmlDoc As New Xml.XmlDocument
        Dim sb As New StringBuilder
        Dim rijn As New RijndaelManaged
        ' With no resolver, loading never fetches DTDs or other external resources the document
        ' refers to.
        xmlDoc.XmlResolver = Nothing
        Try
            ' The key and IV come from _LTKey and _LTIV, and PKCS7 padding must match the exported
            ' files or the final block fails to decrypt.
            rijn.Padding = PaddingMode.PKCS7
            rijn.Key = _LTKey
            rijn.IV = _LTIV
            ' First test if the file is an unencrypted xml file
            Using file As New FileStream(path, FileMode.Open, FileAccess.Read)
                ' The first four bytes are read from the raw stream, before any decryptor wraps
                ' it, so the plain-text check sees undecrypted data.
                Dim buffer = New Byte(4) {}
                file.Read(buffer, 0, 4)
                ' A plain export starts with a "<Run" element, so matching these four bytes is
                ' enough to load the file directly without decryption.
                If Encoding.UTF8.GetString(buffer).StartsWith("<Run") Then
                    ' The stream is rewound because the check consumed four bytes, and
                    ' XmlDocument.Load needs the whole document from its start.
                    file.Position = 0
                    xmlDoc.Load(file)
                    file.Close()
                    Return xmlDoc
                End If
                ' Decryption is choosen for all other files
                file.Position = 0
                ' For encrypted files the raw stream was rewound just before this load, so the
                ' CryptoStream decrypts from the first cipher block.
                Using cs As New CryptoStream(file, rijn.CreateDecryptor(), CryptoStreamMode.Read)
                    xmlDoc.Load(cs)
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, whether a missing file, a wrong key, bad padding or malformed XML,
            ' returns Nothing, so callers must check for Nothing before parsing.
            Return Nothing
        End Try
        Return xmlDoc
    End Function

    ''' <summary>
    ''' Parse the xml file to a run with all curves
    ''' </summary>
    ''' <param name="xmlDoc">Document read from encrypted LT file</param>
    ''' <param name="filename">Filename of the document</param>
    Private Function ParseLT2Xml(ByVal xmlDoc As Xml.XmlDocument, ByVal filename As String) As Run
        Dim positionId As Integer
        Dim positionName As String
        Dim positionType As LTPlateControl.PlatePositionType
        '*Node
        Dim node_runview, node_position, node_node, node_addedCurve As Xml.XmlNode
        Dim node_positions, node_nodes, node_events As Xml.XmlNodeList
        Dim nodeString, nodeValue, nuclideString, instrumentID As String
        '*Run
        Dim run As Run
        '*Curve
        Dim curveName As String
        Dim curve As Curve
        '*Event
        Dim xmlNodeEventList As List(Of Xml.XmlElement)
        Dim curveEvent As CurveEvent
        '*Time
        Dim textString As String
        '*XY-Data
        Dim xArr(0) As Double, yArr(0) As Double
        '*Attribute
        Dim attribute As Xml.XmlAttribute
        '*Arrays
        Dim xValueArray(), yValueArray() As Double
        Dim xValue, yValue, ySum As Double
        '*Strings
        Dim tempString, averaged_active_curve, averaged_ref_curve, timeString As String
        Dim instrumentSN, instrumentType, instrumentSoft, instrumentVersion As String
        Dim xmlDoc_inner As Xml.XmlDocument

        curveEvent = Nothing
        instrumentSN = Nothing
        xValueArray = New Double(0) {}
        yValueArray = New Double(0) {}
        curveName = Nothing
        curve = New Curve
        xmlNodeEventList = New List(Of Xml.XmlElement)
        ' The run keeps raw X values in seconds during parsing; the user's time scale is applied
        ' only at the end of LoadLT2Curves.
        run = New Run(filename, True, _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)
        run.SetXAXisUnit(Run.XAxisUnits.Seconds)
        'Checks for and routine upstream should already have handled the case where the instrument is not attached on export.
        'Here we should just try read the info anyway in case data is declared as fluo corrected and fluo instrument.
        node_runview = xmlDoc.SelectSingleNode(_LT2_INSTRUMENT_PROPERTIES_NODE_XPATH)
        ' The instrument properties node holds an escaped XML document as its text, so it is
        ' parsed into a second document and its first child read.
        If node_runview IsNot Nothing AndAlso node_runview.InnerText <> "" Then
            xmlDoc_inner = New Xml.XmlDocument()
            xmlDoc_inner.XmlResolver = Nothing
            xmlDoc_inner.LoadXml(node_runview.InnerText)
            node_runview = xmlDoc_inner.FirstChild

            instrumentType = GetAttribute(node_runview, "Type", "N/A")
            instrumentSN = GetAttribute(node_runview, _LT2_Y_INSTRUMENT_SN_ATTRIBUTE, "N/A")
            instrumentVersion = GetAttribute(node_runview, "Version", "N/A")
            instrumentSoft = GetAttribute(node_runview, _LT2_Y_INSTRUMENT_SOFTWARE_ATTRIBUTE, "N/A")
            ' The fluorescence flag is a case-insensitive substring test on the instrument type;
            ' it later picks the Y label in LoadLT2Curves.
            _lt2FluoInstrument = instrumentType.ToLower.Contains(_FLUO_INSTRUMENT_TYPE)
        Else
            ' Without instrument properties every instrument field becomes "N/A" and the run is
            ' treated as non-fluorescent.
            instrumentType = "N/A"
            instrumentSN = "N/A"
            instrumentVersion = "N/A"
            instrumentSoft = "N/A"
            _lt2FluoInstrument = False
        End If

        '**Add the run properties
        run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_temp), "", True)
        ' The run date attribute is parsed with the current culture, and the analysis time uses
        ' the short date and time form as in OpenRun.
        Dim runTime As DateTime = DateTime.Parse(xmlDoc.SelectSingleNode(_LT2_RUN_NODE_XPATH).Attributes(_LT2_DATE_ATTRIBUTE).Value)
        run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_time), runTime.ToShortDateString & " " & runTime.ToShortTimeString, True)
        run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename), filename, True)
        run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_id), instrumentSN, True)
        run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_type), instrumentType & " (" & instrumentVersion & ")", True)
        run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Software), instrumentSoft, True)
        run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Solid_support), "", False)


        xmlDoc_inner = New Xml.XmlDocument
        xmlDoc_inner.XmlResolver = Nothing
        ' Wizard settings are also embedded XML text; the node must exist here, as its InnerText
        ' is read unconditionally.
        xmlDoc_inner.LoadXml(xmlDoc.SelectSingleNode(_LT2_WIZARD_SETTINGS_NODE_XPATH).InnerText)
        If xmlDoc_inner IsNot Nothing Then
            ' Detection and delay times are copied as raw attribute text, and only when their
            ' setting keys are present.
            node_runview = xmlDoc_inner.SelectSingleNode("//settings[@key='DetectionTime']")
            If node_runview IsNot Nothing Then
                run.AddProperty(New CustomProperty("Detection time (s)", node_runview.Attributes(_LT2_VALUE_ATTRIBUTE).Value, True, "Run data"))
            End If

            node_runview = xmlDoc_inner.SelectSingleNode("//settings[@key='DelayTime']")
            If node_runview IsNot Nothing Then
                run.AddProperty(New CustomProperty("Delay time (s)", node_runview.Attributes(_LT2_VALUE_ATTRIBUTE).Value, True, "Run data"))
            End If
        End If

        ' "Temp control" starts as "No" and is switched to "Yes" later if any event's text begins
        ' with the temperature-control-on prefix.
        run.AddProperty(New CustomProperty("Temp control", "No", True, "Run data"))

        '**Populate plate from xml
        node_events = xmlDoc.SelectNodes(_LT2_EVENT_NODES_XPATH)
        xmlDoc_inner = New Xml.XmlDocument()
        xmlDoc_inner.XmlResolver = Nothing
        ' The display settings saved from the last plot supply positions, averaging, time scale
        ' and corrections; without them the defaults in the Else branch apply.
        If xmlDoc.SelectSingleNode(_LT2_DISPLAY_SETTINGS_XPATH) IsNot Nothing AndAlso xmlDoc.SelectSingleNode(_LT2_DISPLAY_SETTINGS_XPATH).InnerText <> "" Then
            'Display settings from last plot
            xmlDoc_inner.LoadXml(xmlDoc.SelectSingleNode(_LT2_DISPLAY_SETTINGS_XPATH).InnerText)

            node_runview = xmlDoc_inner.SelectSingleNode(_LT2_RUN_VIEW_XPATH)
            node_position = node_runview.SelectSingleNode("Positions")
            If node_position IsNot Nothing Then

                For Each node_position In node_position.SelectNodes(_LT2_POSITION_ATTRIBUTE)
                    positionId = Integer.Parse(node_position.Attributes("Id").Value)
                    positionName = node_position.Attributes(_LT2_NAME_ATTRIBUTE).Value
                    ' Position type text must match a PlatePositionType member name exactly, or
                    ' Enum.Parse throws and parsing stops.
                    positionType = CType([Enum].Parse(GetType(LTPlateControl.PlatePositionType), node_position.Attributes("Type").Value), LTPlateControl.PlatePositionType)
                    _lt2PosPlateControl.AddPosition(New LTPlatePosition(positionId, positionName, positionType))
                Next

                ' The position count property is added only when at least one position was read;
                ' otherwise the "no positions" label is shown.
                If _lt2PosPlateControl.Positions.Count <> 0 Then
                    run.UpdateOrAddPropertyValue(New CustomProperty("Positions", _lt2PosPlateControl.Positions.Count.ToString, True, "Run data"))
                    _noPositionsLabel.Visible = False
                Else
                    _noPositionsLabel.Visible = True
                End If

            Else
                _noPositionsLabel.Visible = True
            End If

            node_runview = xmlDoc_inner.SelectSingleNode(_LT2_RUN_VIEW_XPATH)
            ' Each display attribute is optional, and when one is missing the matching field keeps
            ' its current value.
            attribute = node_runview.Attributes(_LT2_AVERAGING_ATTRIBUTE)
            If attribute IsNot Nothing Then
                _lt2Averaging = Integer.Parse(attribute.Value)
            End If

            attribute = node_runview.Attributes(_LT2_TIME_SCALE_ATTRIBUTE)
            If attribute IsNot Nothing Then
                _lt2TimeScale = CType([Enum].Parse(GetType(Run.XAxisUnits), attribute.Value), Run.XAxisUnits)
            End If

            attribute = node_runview.Attributes(_LT2_FLUO_CORRECTION_ACTIVE)
            If attribute IsNot Nothing Then
                _lt2FluoCorr = Boolean.Parse(attribute.Value)
            End If

            attribute = node_runview.Attributes(_LT2_NUCLIDE_NAME)
            If attribute IsNot Nothing Then
                ' An unknown nuclide name is logged and turned into Nuclide.None, so the data
                ' still loads without decay correction.
                Try
                    _lt2NuclideCorr = CType([Enum].Parse(GetType(Nuclide), attribute.Value), Nuclide)
                Catch ex As Exception
                    _log.ExceptionLog(ex, New String(0) {"Unknown nuclide: " & attribute.Value})
                    _lt2NuclideCorr = Nuclide.None
                End Try
            End If
            ' Only a Custom nuclide reads its half-life from the file; any other nuclide gets the
            ' value NuclideToHalflife returns for it.
            If _lt2NuclideCorr = Nuclide.Custom Then
                attribute = node_runview.Attributes(_LT2_NUCLIDE_HALFTIME)
                If attribute IsNot Nothing Then
                    _lt2NuclideHalfLife = Double.Parse(attribute.Value, Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo)
                End If
            Else
                _lt2NuclideHalfLife = NuclideToHalflife(_lt2NuclideCorr)
            End If

        Else
            ' With no display settings the curves load unaveraged, in seconds and without nuclide
            ' correction.
            _lt2Averaging = 1
            _lt2TimeScale = Run.XAxisUnits.Seconds
            _lt2NuclideCorr = Nuclide.None
        End If
        'Add curves to Run
        _lt2BaseCurves = New List(Of Curve)
        ' Each curve node becomes a Curve named by its name attribute, tied to this run's ID, with
        ' its data read by GetXYData.
        node_nodes = xmlDoc.SelectNodes(_LT2_CURVE_NODES_XPATH)
        For Each node_node In node_nodes
            curve = New Curve(node_node.Attributes(_LT2_NAME_ATTRIBUTE).Value, "", run.ID)

            GetXYData(node_node, xArr, yArr)
            curve.AppendDataRange(xArr, yArr)

            'Add events to curve
            For Each node_event As Xml.XmlNode In node_events

                ' The whole event list is walked again for every curve, so each non-System event
                ' is attached to every curve and the temperature-control check repeats.
                textString = node_event.Attributes(_LT2_TEXT_ATTRIBUTE).Value
                instrumentType = node_event.Attributes("Type").Value

                If textString.StartsWith(_LT2_EVENT_TEMP_CTLR_ON) Then
                    run.UpdateOrAddPropertyValue(New CustomProperty("Temp control", "Yes", True, "Run data"))
                End If

                'Check for eventtype system
                If Not instrumentType.Equals(EventType.System.ToString) Then

                    ' For events starting with the unpaused-method prefix (compared in lower
                    ' case), the first 18 characters are cut from the label.
                    If textString.ToLower.StartsWith(_LT2_EVENT_METHOD_UNPAUSED) Then textString = textString.Substring(18)

                    timeString = node_event.Attributes(_LT2_TIME_ATTRIBUTE).Value
                    yValue = 0
                    ' Event times are parsed with invariant culture and passed to GetNextPoint;
                    ' the X value it returns becomes the event's position on the curve.
                    curve.GetNextPoint(Double.Parse(timeString, NumberStyles.Any, NumberFormatInfo.InvariantInfo), xValue, yValue)
                    curveEvent = New CurveEvent(textString, xValue, curve)
                    curve.AddCurveEvent(curveEvent, True)

                End If

            Next

            'Parse the grab temp 
            If curve.NumberOfPoints > 0 Then
                ' The "@@Temp" curve is kept apart as temperature data and never drawn; its mean,
                ' min and max fill the analysis temperature, e.g. "37.0 (36.5 - 37.5)".
                If curve.Name.Equals("@@Temp") Then
                    _lt2TempCurve = curve

                    If _lt2TempCurve.NumberOfPoints > 0 Then
                        run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_temp), _
                                                _lt2TempCurve.YMean.ToString("#0.0") & " (" & _
                                                _lt2TempCurve.YMin.ToString("#0.0") & " - " & _
                                                _lt2TempCurve.YMax.ToString("#0.0") & ")", True)
                    End If
                Else
                    ' Only non-empty, non-temperature curves become base curves; LoadLT2Curves
                    ' clones them on every reload, so these stay uncorrected.
                    _lt2BaseCurves.Add(curve)
                End If
            End If

        Next

        'If any curves in plot
        _lt2AddedCurveNames = New List(Of String)
        ' Added curves come from the display settings document, and each is stored as
        ' "active-reference" so LoadLT2Curves can split it on "-".
        node_nodes = xmlDoc_inner.SelectNodes(_LT2_ADDED_CURVE_XPATH)
        For Each node_addedCurve In node_nodes
            averaged_active_curve = node_addedCurve.Attributes(_LT2_ACTIVE_CRV_ATTRIBUTE).Value
            averaged_ref_curve = node_addedCurve.Attributes(_LT2_REFERENCE_CRV_ATTRIBUTE).Value
            _lt2AddedCurveNames.Add(averaged_active_curve & "-" & averaged_ref_curve)
        Next

        ' Curves are built from the fields set above, so this call must come after all display
        ' settings are read.
        LoadLT2Curves(run)
        Return run
    End Function

    ''' <summary>
    ''' Rebuilds the run's curves from _lt2BaseCurves using the current averaging, correction and
    ''' time scale fields, then appends the stored difference curves. Base curves are cloned first,
    ''' so the method can run again with other settings without stacking corrections.
    ''' </summary>
    Private Sub LoadLT2Curves(ByRef run As Run)
        Dim activeCurve, referenceCurve As Curve
        Dim addedCurve As Curve
        Dim cRotator As New ColorRotator
        Dim labelString As String
        Dim nuclideStringArray() As String

        ' Clearing first keeps repeated reloads from duplicating curves.
        run.RemoveAllCurves()

        ' Corrections and averaging work on X values in seconds; the chosen unit is applied only
        ' at the end.
        run.SetXAXisUnit(Run.XAxisUnits.Seconds)
        For Each curve As Curve In _lt2BaseCurves
            ' Only the clone is corrected and added, leaving the base curve as read from the file.
            curve = curve.CloneEx()
            curve.ZedGraphColor = cRotator.GetNextColor()

            ' Fluorescence correction takes precedence, and when it is on no nuclide correction is
            ' applied, even if a nuclide is set.
            If _lt2FluoCorr Then
                FluoCorrectCurve(curve)
            Else
                If _lt2NuclideCorr <> Nuclide.None Then
                    curve.NuclideCorrection(_lt2NuclideHalfLife)
                End If
            End If
            ' Any averaging other than 1 reduces the point count by that factor; the property is
            ' rewritten for each curve, but its value is the same for all.
            If _lt2Averaging <> 1 Then
                curve.ReduceFrequency(_lt2Averaging)
                run.UpdateOrAddPropertyValue(New CustomProperty("Averaging", _lt2Averaging.ToString, True, "Run data"))
            Else
                run.UpdateOrAddPropertyValue(New CustomProperty("Averaging", "No", True, "Run data"))
            End If

            run.AddCurve(curve)
        Next

        ' On a fluorescence instrument the label and property describe the fluorescence correction
        ' only, and nuclide properties are not written.
        If _lt2FluoInstrument Then
            If _lt2FluoCorr Then
                run.YAxisLabel = "Signal (I) fluo corrected"
                run.UpdateOrAddPropertyValue(New CustomProperty("Fluo correction", "Yes", True, "Run data"))
            Else
                run.YAxisLabel = "Signal (I)"
                run.UpdateOrAddPropertyValue(New CustomProperty("Fluo correction", "No", True, "Run data"))
            End If
        Else
            If _lt2NuclideCorr = Nuclide.None Then
                run.YAxisLabel = "Signal (CPS)"
                run.UpdateOrAddPropertyValue(New CustomProperty("Nuclide correction", "No", True, "Run data"))
            Else
                run.YAxisLabel = "Signal (CPS) halflife corrected"
                run.UpdateOrAddPropertyValue(New CustomProperty("Nuclide correction", "Yes", True, "Run data"))
                run.UpdateOrAddPropertyValue(New CustomProperty("Nuclide", GetNuclideName(_lt2NuclideCorr), True, "Run data"))
                nuclideStringArray = NuclideHalflifeToString(_lt2NuclideHalfLife)
                run.UpdateOrAddPropertyValue(New CustomProperty("Nuclide halflife" & " (" & nuclideStringArray(1) & ")", nuclideStringArray(0), True, "Run data"))
            End If
        End If

        For Each labelString In _lt2AddedCurveNames
            ' Each stored pair is split on "-", taking the first part as the active curve name and
            ' the second as the reference name.
            activeCurve = run.GetCurve(labelString.Split("-"c)(0))
            referenceCurve = run.GetCurve(labelString.Split("-"c)(1))
            ' A pair is skipped if either curve is missing from the rebuilt run or both names
            ' resolve to the same curve.
            If activeCurve IsNot Nothing AndAlso referenceCurve IsNot Nothing AndAlso activeCurve IsNot referenceCurve Then
                ' The difference is computed from the already corrected and averaged curves and
                ' named "active-reference", e.g. "A1-B1".
                addedCurve = activeCurve.SubtractElementwise(activeCurve.Name & "-" & referenceCurve.Name, referenceCurve)
                ' A subtraction yielding no points is dropped; others continue the same colour
                ' rotation after the base curves.
                If addedCurve.NumberOfPoints > 0 Then
                    addedCurve.ZedGraphColor = cRotator.GetNextColor
                    run.AddCurve(addedCurve)
                End If
            End If
        Next

        ' The saved time scale is applied last, after every curve, including the differences, has
        ' been built in seconds.
        run.SetXAXisUnit(_lt2TimeScale)
    End Sub

    ''' <summary>
    ''' Used when display options change: rebuilds the curves, then refreshes the curve list and
    ''' properties so they match the new run content.
    ''' </summary>
    Private Sub ReloadLT2Curves(ByRef run As Run)
        LoadLT2Curves(run)
        PopulateCurvesListView()
        UpdateProperties()
    End Sub

    Private Sub FluoCorrectCurve(ByRef curve As Curve)
        Dim max As Double
        ' Three consecutive Y values are summed, starting at the index GetMinPoint returns,
        ' skipping any equal to Double.MaxValue.
        For i = curve.GetMinPoint To curve.GetMinPoint + 2
            If curve.YValue(i) <> Double.MaxValue Then max += curve.YValue(i)
        Next
        ' The sum is always divided by 3, e.g. Y values 10, 12 and 14 give 12, and the curve is
        ' then shifted down by that amount.
        max /= 3.0
        curve.Translation(0.0, -max, True)
    End Sub

    ''' <summary>
    ''' Returns the attribute's text, or defaultValue when the node has no attribute of that name.
    ''' </summary>
    Private Function GetAttribute(ByVal node As Xml.XmlNode, ByVal name As String, ByVal defaultValue As String) As String
        Dim attribute As Xml.XmlAttribute

        attribute = node.Attributes(name)
        If attribute Is Nothing Then
            Return defaultValue
        Else
            Return attribute.Value
        End If
    End Function

    ''' <summary>
    ''' Fills xArr and yArr from a curve node's text, one point per line.
    ''' </summary>
    Private Sub GetXYData(ByVal node As Xml.XmlNode, ByRef xArr() As Double, ByRef yArr() As Double)
        '*text
        Dim innertext, tmpstr As String
        '*nodes
        Dim i As Integer = 0
        Dim tmparr(), lineArray(), lines() As String

        'Unfortunately, getting the node text yields a string with CR-NL-TAB as delimiters
        'But since we don't know how many TABS, we cannot use them as delimiters

        innertext = node.InnerText
        ' Splitting on line feeds alone leaves any carriage return and tabs in each line; the
        ' Float style accepts leading and trailing white space when parsing.
        lines = innertext.Split(CChar(vbLf))

        ' Both arrays are replaced with new ones sized to the line count, so whatever the caller
        ' passed in is discarded.
        ReDim xArr(lines.Length - 1)
        ReDim yArr(lines.Length - 1)

        For i = 0 To lines.Length - 1
            tmpstr = lines(i)
            tmparr = tmpstr.Split(CChar(vbTab))
            ' Field 0 is X and field 1 is Y, both parsed with invariant culture so a decimal point
            ' is expected whatever the system locale.
            xArr(i) = Double.Parse(tmparr(0), Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo)
            yArr(i) = Double.Parse(tmparr(1), Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo)
        Next


    End Sub

    ''' <summary>
    ''' Like GetXYData, but every Y value is offset by the mean of the first three Y values.
    ''' </summary>
    Private Sub GetXYDataFluoCorrected(ByVal node As Xml.XmlNode, ByRef xArr() As Double, ByRef yArr() As Double)
        Dim yMean As Double = 0
        'Unfortunately, getting the node text yields a string with CR-NL-TAB as delimiters
        'But since we don't know how many TABS, we cannot use them as delimiters
        Dim innertext As String = node.InnerText
        Dim lines() As String = innertext.Split(CChar(vbLf))
        Dim lineArray() As String

        ReDim xArr(lines.Length - 1)
        ReDim yArr(lines.Length - 1)

        ' The baseline is the mean of the first three lines, e.g. 5, 7 and 9 give 7, so those
        ' points become -2, 0 and 2.
        For i As Integer = 0 To 2
            lineArray = lines(i).Split(CChar(vbTab))
            yMean += Double.Parse(lineArray(1), Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo)
        Next
        yMean /= 3

        For i As Integer = 0 To lines.Length - 1
            lineArray = lines(i).Split(CChar(vbTab))
            xArr(i) = Double.Parse(lineArray(0), Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo)
            yArr(i) = Double.Parse(lineArray(1), Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo) - yMean
        Next
    End Sub

    ''' <summary>
    ''' Like GetXYData, but each Y value is corrected for decay using halfLifeTime, in the same time
    ''' unit as X.
    ''' </summary>
    Private Sub GetXYDataNuclideCorrected(ByVal node As Xml.XmlNode, ByRef xArr() As Double, ByRef yArr() As Double, ByVal halfLifeTime As Double)
        'Unfortunately, getting the node text yields a string with CR-NL-TAB as delimiters
        'But since we don't know how many TABS, we cannot use them as delimiters
        Dim innertext As String = node.InnerText
        Dim lines() As String = innertext.Split(CChar(vbLf))
        Dim lineArray() As String
        Dim yvalue As Double

        ReDim xArr(lines.Length - 1)
        ReDim yArr(lines.Length - 1)

        For i As Integer = 0 To lines.Length - 1
            lineArray = lines(i).Split(CChar(vbTab))
            xArr(i) = Double.Parse(lineArray(0), Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo)
            yvalue = Double.Parse(lineArray(1), Globalization.NumberStyles.Float, NumberFormatInfo.InvariantInfo)
            ' Dividing by 2^(-x/T) multiplies Y by 2^(x/T); with T = 100 and x = 200, Y is
            ' multiplied by 4, and values of 1.0E+20 or more leave Y unchanged.
            If halfLifeTime < 1.0E+20 Then yvalue /= Math.Pow(2, -(xArr(i) / halfLifeTime))
            yArr(i) = yvalue
        Next
    End Sub

    Private Function CheckInstrumentTypeFluo(ByVal id As String) As Boolean
        ' Matches an id containing four non-digit characters directly followed by "04", anywhere
        ' in the string.
        Dim regex As New System.Text.RegularExpressions.Regex("\D{4}04")
        Return regex.IsMatch(id)
    End Function

#End Region

#Region "Save run"

    ''' <summary>
    ''' Create a Run from the openltform
    ''' </summary>
    Private Function CreateRun() As Run
        ' Builds the run to be saved from the form: a clone of _run with the entered name and
        ' description, holding only the checked curves.
        Dim curveList As New ArrayList
        Dim run As Run
        Dim curve As Curve
        Dim item As ListViewItem

        run = DirectCast(_run.Clone, Run)
        run.DisplayName = _nameTextbox.Text
        run.Description = _descriptionTextBox.Text

        ' Iterate over the checkedlistview items and copy there curves to the new run.
        For Each item In _curvesListViewEx.CheckedItems
            ' The curve is the object held in the list item's Tag, not a copy, so the translations
            ' below act on that same object.
            curve = DirectCast(item.Tag, Curve)
            If curve Is Nothing Then
                curve = DirectCast(_createdChartCurves(curve.Name), Curve)
                If curve Is Nothing Then
                    Throw New Exception("Create Run - Curve not found: " & curve.Name)
                End If
            End If
            'Translate the curve before adding
            curve.ZedGraphSelected = False
            ' A zero translation is applied to every checked curve before any zeroing shift.
            curve.Translation(0, 0, True)
            ' Zeroing moves the first point to the origin on the checked axes, e.g. a first point
            ' (30, 120) with both boxes checked shifts the curve by (-30, -120).
            If _xZeroCheckBox.Checked AndAlso _yZeroCheckBox.Checked Then
                curve.Translation(-curve.XArray(0), -curve.YArray(0), True)
            ElseIf _xZeroCheckBox.Checked Then
                curve.Translation(-curve.XArray(0), 0.0, True)
            ElseIf _yZeroCheckBox.Checked Then
                curve.Translation(0.0, -curve.YArray(0), True)
            End If
            curveList.Add(curve)
        Next
        ' The cloned run's curves are replaced by the checked ones, in list order.
        run.RemoveAllCurves()
        run.AddCurves(curveList)

        ' The saved run is closed to further curve additions.
        run.AllowCurveAdd = False
        Return run
    End Function

#End Region


End Class
