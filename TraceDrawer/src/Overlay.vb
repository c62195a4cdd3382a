Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports ZedGraph

''' <summary>
''' Combines curves from several runs into one chart; deep copies come from binary serialization, so
''' every object reachable from an Overlay must be serializable for Clone to succeed.
''' </summary>
<Serializable()> _
Public Class Overlay
    Inherits Run

    ''' <summary>
    ''' Written as the Version attribute of each saved Overlay element.
    ''' </summary>
    Private Const _FILE_VERSION As String = "1"


    ''' <summary>
    ''' Detached copies of each run that has contributed curves; nested overlays are stored without
    ''' their own curves, and entries are found by ID through FindRun.
    ''' </summary>
    Protected _sourceRuns As ArrayList
    ''' <summary>
    ''' Maps a source run ID to the number of this overlay's curves that came from it; when a count
    ''' reaches zero the matching entry is dropped from _sourceRuns.
    ''' </summary>
    Protected _sourceReference As Hashtable


#Region "IDisposable"

    Public Overrides Sub Dispose()
        MyBase.Dispose()
    End Sub

#End Region

    Public Overrides ReadOnly Property DataType() As String
        Get
            Return "Overlay"
        End Get
    End Property

    Public Overrides ReadOnly Property BackgroundColor() As System.Drawing.Color
        Get
            ' Subclasses are tested most specific first, so a SummaryTool gets the summary color
            ' even if it is also an evaluation tool.
            If TypeOf Me Is SummaryTool Then
                Return RunCollection.BackgroundColor(RunCollection.DataType.Summary)
            ElseIf TypeOf Me Is IEvaluationTool Then
                Return RunCollection.BackgroundColor(RunCollection.DataType.Evaluation)
            End If

            Return RunCollection.BackgroundColor(RunCollection.DataType.Overlay)
        End Get
    End Property

    Public ReadOnly Property SourceRuns() As ArrayList
        Get
            Return _sourceRuns
        End Get
    End Property

    Protected Friend ReadOnly Property SourceReferences() As Hashtable
        Get
            Return _sourceReference
        End Get
    End Property

    Public Sub New()
        MyBase.New()

        ' Both constructors start with no mark color and empty source lists, so AddRun's first
        ' call sees zero sources and adopts that run's axis settings.
        _markColor = System.Drawing.Color.Empty
        _sourceRuns = New ArrayList
        _sourceReference = New Hashtable
        _properties = New ArrayList
    End Sub

    Public Sub New(ByVal filename As String, ByVal description As String, ByVal chartFonts As ChartFontInfo, _
        ByVal axisInfo As ChartAxisInfo)
        MyBase.New(filename, True, description, chartFonts, axisInfo)

        _markColor = System.Drawing.Color.Empty
        _sourceRuns = New ArrayList
        _sourceReference = New Hashtable
        _properties = New ArrayList
    End Sub

    Public Sub New(ByVal overlayNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm)
        ' Delegates to New() so the source lists exist before the parser fills them.
        Me.New()
        ParseOverlayXMLNode(overlayNode, progressForm)
    End Sub

    Public Function CloneForReference() As Run
        ' The copy keeps settings, arrows and source runs but loses its curves; each removal goes
        ' through the overridden RemoveCurve on the copy, which decrements the copy's counts and
        ' drops sources whose counts reach zero.
        Dim copy As Overlay = CType(Me.Clone(), Overlay)
        copy.RemoveCurves(Me.Curves)

        Return copy
    End Function

    Public Sub AddSourceReference(ByVal curve As Curve)
        ' is the curve to add comming from this overlay, don't add it
        If curve.RunID = _fileName Then
            Return
        End If

        ' is the source run in the list of references
        If _sourceReference.ContainsKey(curve.RunID) Then

            ' run already exists in source
            ' add one to reference count
            Dim count As Integer = CInt(_sourceReference(curve.RunID))

            ' A Hashtable entry is updated by removing and re-adding it, so a count of 2 becomes
            ' 3.
            _sourceReference.Remove(curve.RunID)

            count += 1

            _sourceReference.Add(curve.RunID, count)

        Else

            ' first time source has been added
            ' add it to the list of source runs and references

            _sourceReference.Add(curve.RunID, 1)

            ' Only the first curve from a run records a snapshot of it, taken from the
            ' application's run collection; if that run is not found, the count is still stored
            ' but no source copy is kept.
            Dim sourceRun As Run = _runCollection(curve.RunID)
            If Not sourceRun Is Nothing Then
                If TypeOf sourceRun Is Overlay Then
                    sourceRun = (CType(sourceRun, Overlay)).CloneForReference
                End If
                _sourceRuns.Add(sourceRun.CloneForReference)
            End If

        End If
    End Sub

    Public Overrides Sub RemoveCurve(ByVal curve As Curve)
        ' Bookkeeping follows the base removal; if the curve's RunID has no entry, CInt of Nothing
        ' gives 0, the count becomes -1, and the else branch runs.
        MyBase.RemoveCurve(curve)

        ' check source that just had a curve removed, need to manage
        ' reference to know when to remove the source from the list
        ' of sources
        Dim count As Integer = CInt(_sourceReference(curve.RunID))

        _sourceReference.Remove(curve.RunID)

        count -= 1

        ' With a count of 1 the result is 0, so the source is no longer used by any curve here and
        ' its stored copy is removed.
        If count > 0 Then
            _sourceReference.Add(curve.RunID, count)
        Else

            ' this source is no longer used by this overlay, remove it from the list of references
            Dim sourceRun As Run = GetRun(curve.RunID)

            If Not sourceRun Is Nothing Then
                ' GetRun returns the very object held in the list, so the removal matches it by
                ' reference.
                _sourceRuns.Remove(sourceRun)
            End If
        End If
    End Sub

    Public Overrides Sub RemoveCurve(ByVal curveName As String)
        ' The found curve is passed straight to the counting overload, so removing by name updates
        ' the source counts the same way.
        Dim curve As Curve = GetCurve(curveName)

        RemoveCurve(curve)
    End Sub

    Public Overrides Sub RemoveCurves(ByVal curveList As ArrayList)
        Dim curve As Curve

        For Each curve In curveList
            ' Every curve goes through the counting overload, so source references shrink as the
            ' curves are removed.
            RemoveCurve(curve)
        Next
    End Sub

    Public Overloads Sub SaveXML(ByVal parentNode As System.Xml.XmlNode, ByVal progressForm As ProgressForm)
        Try
            ' The Overlay element is attached to the parent before it is filled, so nested source
            ' runs written by PopulateOverlayXMLNode land inside it.
            Dim elOverlay As System.Xml.XmlElement = parentNode.OwnerDocument.CreateElement("Overlay")
            elOverlay.SetAttribute("Version", _FILE_VERSION)
            parentNode.AppendChild(elOverlay)

            PopulateOverlayXMLNode(elOverlay, progressForm)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Function GetRun(ByVal runId As String) As Run
        Dim sourceRun As Run = Nothing

        ' Thin wrapper over FindRun that returns the matching source run or Nothing.
        If FindRun(runId, sourceRun) Then
            Return sourceRun
        End If

        Return Nothing
    End Function

    Public Sub AddRun(ByVal run As Run, ByVal addSourceToCurveName As Boolean)
        Dim curve As Curve
        Dim count As Integer
        Dim myRun As Run
        Dim arrow As ChartArrow
        Dim ctb As ChartTextBox

        ' Adding an overlay to itself, or a run whose ID is already among the sources, raises
        ' RunExists.
        If run Is Me Then
            Throw New RunException(RunException.RunExceptionType.RunExists, run.ID)
        End If

        ' The New Run argument only fills FindRun's ByRef slot; its value is discarded.
        If FindRun(run.ID, New Run) Then

            'If run already exists then raise error 
            Throw New _
                RunException(RunException.RunExceptionType.RunExists, run.ID)

        End If

        Const INCREMENT As Integer = 1

        ' The first source sets the overlay's axis units, labels and type; later runs must fit
        ' these.
        If _sourceRuns.Count = 0 Then

            ' don't have to worry about consistancy on the x axis, set the overlay
            ' axis values to match the added run
            Me.XAxisUnit = run.XAxisUnit
            Me.XAxisLabel = run.XAxisLabel
            Me.YAxisLabel = run.YAxisLabel
            Me.XAxisType = run.XAxisType
        End If

        ' Work on a clone so unit conversion and curve renaming never change the caller's run.
        myRun = CType(run.Clone, Run)

        ' If both units are known, the clone is converted to the overlay's unit; if exactly one is
        ' Other, the Xor branch throws; if both are Other, the clone is added without conversion.
        If Me.XAxisUnit <> Run.XAxisUnits.Other AndAlso myRun.XAxisUnit <> Run.XAxisUnits.Other Then

            ' everyhing is OK
            ' but what if units don't match
            ' must be a known type
            If run.XAxisUnit <> XAxisUnit Then
                myRun.SetXAXisUnit(Me.XAxisUnit)
            End If
        ElseIf XAxisUnit = XAxisUnits.Other Xor myRun.XAxisUnit = XAxisUnits.Other Then

            ' what if one is unknown/other
            ' if so all must be unknown/other
            Throw New _
                RunException(RunException.RunExceptionType.XAxisUnitUnmatched, _
                String.Format("Overlay x axis is {0}, run x axis is {1}", Me.XAxisUnit.ToString, myRun.XAxisUnit.ToString))
        End If

        Dim refRun As Run = myRun
        If TypeOf myRun Is Overlay Then
            refRun = CType(myRun, Overlay).CloneForReference()
        End If
        ' The stored source is a curveless reference copy, while the overlay's curves come from
        ' myRun.ClonedCurves below.
        _sourceRuns.Add(refRun.CloneForReference())


        ' add the curves
        count = 0
        For Each curve In myRun.ClonedCurves
            ' Hidden curves are skipped and not counted, so the stored reference count equals the
            ' number of curves actually added.
            If curve.Visible Then

                ' don't care about the add source to curve name flag if the source is an overlay
                ' as we are directly cloning curve info from the source so the link to
                ' the source id is already in place.  Also we are using the name of the source
                ' so we don't need to add the source name to the curve name

                ' If source is an overlay just use the curve name, otherwise use the source/curve name
                If TypeOf run Is Overlay Then
                    ' For an overlay source the flag is forced off for all its curves, since its
                    ' curve names already carry their own source naming.
                    addSourceToCurveName = False
                End If

                If addSourceToCurveName Then
                    ' add source to curve name
                    curve.Name = GetUniqueCurveName(myRun.DisplayName + ":" + curve.Name)
                Else
                    curve.Name = GetUniqueCurveName(curve.Name)
                End If ' If addSourceToCurveName Then
                ' RunID is set to the source's ID so the reference counts and RemoveCurve can
                ' trace each curve back to the run it came from.
                curve.RunID = myRun.ID
                curve.ZedGraphHighlighted = False
                _curves.Add(curve)

                ' count the number of curves from this run
                count += INCREMENT

            End If ' If curve.Visible Then
        Next

        ' add the chart arrows
        For Each arrow In myRun.Arrows
            ' Arrows and text boxes from every source are appended, so an overlay shows the
            ' annotations of all its runs together.
            _chartArrows.Add(arrow)
        Next 'arrow

        ' add the chart text boxes
        For Each ctb In myRun.TextBoxes
            _chartTextBoxes.Add(ctb)
        Next 'ctb

        ' add this run to the collection of runs and save the number of curves
        _sourceReference.Add(myRun.ID, count)

        ' Evaluation tools recompute their results after each source is added, before curve colors
        ' are reassigned.
        If TypeOf Me Is IEvaluationTool Then
            DirectCast(Me, IEvaluationTool).Update()
        End If

        ' update curve colors
        UpdateCurveColors()

        _isDirty = True
    End Sub

    Public Sub AddCurve()
        ' Curves can only enter an overlay through AddRun, which keeps source references
        ' consistent, so these overloads always throw.
        Throw New RunException(RunException.RunExceptionType.CurveAddNotAllowed)
    End Sub

    Public Sub AddCurves()
        Throw New RunException(RunException.RunExceptionType.CurveAddNotAllowed)
    End Sub

    Public Overrides Function Clone() As Object
        Dim stream As MemoryStream = Nothing

        Try
            stream = New MemoryStream

            Dim formatter As New BinaryFormatter
            ' Serializing and deserializing through a memory stream gives a deep copy with its own
            ' curves, source runs and reference table; any failure is rethrown as
            ' FailedToCloneOverlay.
            formatter.Serialize(stream, Me)
            stream.Position = 0

            Dim copy As Overlay = CType(formatter.Deserialize(stream), Overlay)

            Return copy
        Catch ex As Exception
            Throw New RunException(RunException.RunExceptionType.FailedToCloneOverlay, ex)
        Finally
            stream.Close()
            stream = Nothing
        End Try
    End Function

    Public Overrides Function Clone(ByVal filename As String) As Run
        Dim o As Overlay = CType(Me.Clone, Overlay)
        ' Only the file name differs from a plain Clone; AddSourceReference compares incoming
        ' curves against this name.
        o._fileName = filename

        Return o
    End Function

    Protected Sub PopulateOverlayXMLNode(ByVal overlayNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm)
        Dim index As Integer = 1
        Dim r As Run

        ' Common run data is written first, followed by a SourceRuns element that nests each
        ' source's full XML.
        PopulateRunXMLNode(overlayNode, progressForm)

        ' add analyzer info
        Dim el As System.Xml.XmlElement
        el = overlayNode.OwnerDocument.CreateElement("SourceRuns")
        overlayNode.AppendChild(el)

        For Each r In _sourceRuns
            ' With Select Case True the first matching case wins, so evaluation tools, which may
            ' also be overlays, are saved with their tool format before the Overlay and plain Run
            ' cases.
            Select Case True
                Case TypeOf r Is IEvaluationTool
                    Dim a As IEvaluationTool = CType(r, IEvaluationTool)
                    a.SaveToolXML(el, progressForm)
                Case TypeOf r Is Overlay
                    Dim r1 As Overlay = CType(r, Overlay)
                    r1.SaveXML(el, progressForm)
                Case TypeOf r Is Run
                    r.SaveXML(el, progressForm)
            End Select
            index += 1
        Next
    End Sub

    Protected Sub ParseOverlayXMLNode(ByVal overlayNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm)
        Dim curve As Curve
        Dim myRun As Run
        Dim tool As IEvaluationTool
        Dim index As Integer
        Dim el As System.Xml.XmlElement
        Dim fileVersion As String = overlayNode.GetAttribute("Version")

        ParseRunXMLNode(overlayNode, progressForm)

        ' add analyzer info
        For Each el In overlayNode.Item("SourceRuns").ChildNodes
            ' Child elements are recreated by element name; unrecognized names are skipped, and
            ' Evaluation entries are rebuilt through the application's tool registry using their
            ' ClassName attribute.
            Select Case el.Name
                Case "Evaluation"
                    ' get tool class from global app tools
                    tool = _applicationEvalTools.CreateEvaluationToolByType(el.GetAttribute("ClassName"))

                    tool.LoadXML(el, progressForm)
                    _sourceRuns.Add(tool)
                Case "Overlay"
                    myRun = New Overlay(el, progressForm)
                    _sourceRuns.Add(myRun)
                Case "Run"
                    myRun = New Run(el, progressForm)
                    _sourceRuns.Add(myRun)
            End Select
        Next

        ' loop through the curves and count occurances of each source
        For Each curve In _curves
            index = 1

            If _sourceReference.ContainsKey(curve.RunID) Then
                index = CInt(_sourceReference(curve.RunID)) + 1
                _sourceReference.Remove(curve.RunID)
            End If

            _sourceReference.Add(curve.RunID, index)
        Next curve

        ' The property list is reset after parsing, matching the constructors.
        _properties = New ArrayList
    End Sub

    Private Function FindRun(ByVal runId As String, ByRef myRun As Run) As Boolean
        Dim r As Run

        ' Linear search by ID; on a miss the ByRef argument is reset to Nothing so callers never
        ' see the last element examined.
        For Each r In _sourceRuns
            myRun = r
            If myRun.ID.Equals(runId) Then
                Return True
            End If
        Next

        myRun = Nothing
        Return False
    End Function


End Class
