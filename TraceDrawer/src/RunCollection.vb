' Holds the program's ordered list of runs, overlays, evaluation tools and summaries, and keeps it
' in step with undo and redo, sorting, reordering, duplication and file storage. An XML load goes
' through the constructor that takes an XmlElement, and an XML save goes through
' CreateRunCollectionElement. The Binary and SOAP formats serialize the whole object instead.
' Every edit sets _isDirty, and each save clears it together with each run's own flag. Undo and
' Redo swap in the description, current item and list of a stored RunCollection snapshot. Several
' helpers look items up through Global._runCollection rather than Me, so they expect this instance
' to be that global collection.
Imports System
Imports System.IO
Imports System.Xml
Imports System.Collections
Imports System.Drawing
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Formatters.Soap

Imports System.Security.Cryptography

''' <summary>
''' Marked Serializable so the Binary and SOAP formatters can write the whole object; fields without
''' NonSerialized, including the undo handler and the run list, go into those files.
''' </summary>
<Serializable()> _
Public Class RunCollection
    Implements IDisposable


    ''' <summary>
    ''' Sort keys accepted by Sort; InsertionSort has no comparer for CreatedDate and throws for it.
    ''' </summary>
    Public Enum SortType
        Name
        Type
        Color
        CreatedDate
    End Enum
    ''' <summary>
    ''' Item categories used to colour rows, to limit sorting to one kind of item and to keep moves
    ''' within a group; GetRunType maps objects onto these values.
    ''' </summary>
    Public Enum DataType
        Run
        Overlay
        Evaluation
        Summary
    End Enum
    ''' <summary>
    ''' Storage formats chosen by Open and Save; only SOAP and XML honour the encrypted flag.
    ''' </summary>
    Public Enum FileFormat
        Binary
        SOAP
        XML
    End Enum

    ''' <summary>
    ''' Orders items by DisplayName with String.Compare, which is culture-sensitive and
    ''' case-sensitive by default.
    ''' </summary>
    Class RunCollectionNameSorter
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Return String.Compare(CType(x, Run).DisplayName, CType(y, Run).DisplayName)
        End Function
    End Class

    ''' <summary>
    ''' Orders evaluation tools by the text "ClassName EvaluationType".
    ''' </summary>
    Class RunCollectionTypeSorter
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            If TypeOf (x) Is IEvaluationTool AndAlso TypeOf (y) Is IEvaluationTool Then
                Dim xString As String
                Dim yString As String
                xString = CType(x, IEvaluationTool).ClassName & " " & CType(x, IEvaluationTool).EvaluationType
                yString = CType(y, IEvaluationTool).ClassName & " " & CType(y, IEvaluationTool).EvaluationType
                Return String.Compare(xString, yString)
            Else
                Return 0
            End If
        End Function
    End Class

    ''' <summary>
    ''' Orders items by mark colour, comparing hue first, then saturation, then brightness, then
    ''' alpha, so a tie at one level falls through to the next.
    ''' </summary>
    Class RunCollectionColorSorter
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xColor As Color = CType(x, Run).MarkColor
            Dim yColor As Color = CType(y, Run).MarkColor

            Dim xSaturation As Double
            Dim ySaturation As Double
            Dim xHue As Double
            Dim yHue As Double
            Dim xLuminance As Double
            Dim yLuminance As Double

            xSaturation = xColor.GetSaturation
            ySaturation = yColor.GetSaturation
            xHue = xColor.GetHue
            yHue = yColor.GetHue
            xLuminance = xColor.GetBrightness 'Gets luminance
            yLuminance = yColor.GetBrightness 'Gets luminance


            ' Example: red has hue 0 and green has hue 120, so red sorts first; a gray also has
            ' hue 0 but saturation 0, so it lands just before pure red.
            If xHue < yHue Then
                Return -1
            ElseIf xHue > yHue Then
                Return 1
            Else 'Same hue
                'Ok. Hues equal
                If xSaturation < ySaturation Then
                    Return -1
                ElseIf xSaturation > ySaturation Then
                    Return 1
                Else 'Saturations are equal;
                    If xLuminance < yLuminance Then
                        Return -1
                    ElseIf xLuminance > yLuminance Then
                        Return 1
                    Else 'Hue,Sat and luminance is the same....
                        'Lets try to do something more reasonable now.....
                        If xColor.A < yColor.A Then
                            Return -1
                        ElseIf xColor.A > yColor.A Then
                            Return 1
                        Else
                            Return 0
                        End If
                    End If
                End If
            End If
        End Function
    End Class


#Region " Fields "


    Const _FILE_VERSION As String = "1"
    Const _SAVE_UNDO_STACK As Boolean = False
    Const _NEW_OVERLAY_NAME As String = "New Overlay"

    ''' <summary>
    ''' Not serialized, so a collection read back from Binary or SOAP starts clean.
    ''' </summary>
    <NonSerialized()> _
    Private _isDirty As Boolean
    ''' <summary>
    ''' Path last used by Open or Save; Save sets it before writing, so the serialized formats store
    ''' the new path.
    ''' </summary>
    Private _filename As String
    Private _description As String
    ''' <summary>
    ''' Ordered list of items; every lookup casts its elements to Run, so each element must derive
    ''' from Run.
    ''' </summary>
    Private _runs As ArrayList
    Private _undoHandler As UndoHandler
    ''' <summary>
    ''' Item the user currently works on; it may be Nothing, in which case DuplicateCurrentRun does
    ''' nothing.
    ''' </summary>
    Private _currentRun As Run
    <NonSerialized()> _
    Private _sortDataType As DataType

    ''' <summary>
    ''' Suffix counters for generated names; they are not serialized, so only the XML format keeps
    ''' them through its OverlayCounter and EvalItemCounter attributes.
    ''' </summary>
    <NonSerialized()> Private _overlayNameCounter As Integer = 0
    <NonSerialized()> Private _evalItemNameCounter As Integer = 0

    ''' <summary>
    ''' Newline-separated "type: name" entries for items the XML constructor could not build; it
    ''' stays Nothing when everything loads.
    ''' </summary>
    <NonSerialized()> Private _failedToOpen As String
#End Region


    ''' <summary>
    ''' Builds an empty collection with a fresh undo handler; the other plain constructors chain
    ''' through this one.
    ''' </summary>
    Public Sub New()
        _filename = ""
        _description = ""
        _runs = New ArrayList
        _undoHandler = New UndoHandler
        _currentRun = Nothing
        _isDirty = False
    End Sub

    Public Sub New(ByVal filename As String, ByVal description As String)
        Me.New()
        _filename = filename
        _description = description
    End Sub

    ''' <summary>
    ''' Uses the passed list itself as the item list, so the caller and this collection share one
    ''' ArrayList.
    ''' </summary>
    Public Sub New(ByVal filename As String, ByVal description As String, ByVal runs As ArrayList)
        Me.New(filename, description)
        _runs = runs
    End Sub

    ''' <summary>
    ''' Rebuilds a collection from a RunCollection element written by CreateRunCollectionElement,
    ''' reporting progress through progressForm. Items that fail to load are skipped and recorded
    ''' rather than aborting the whole load.
    ''' </summary>
    Public Sub New(ByVal runCollectionNode As XmlElement, ByVal progressForm As ProgressForm)
        Dim elementCount As Integer 'used for progressbar
        Dim currentRunName As String 'Name of the current run used for EvaluationExpressions
        Dim runNode As XmlElement
        Dim run As Run
        Dim overlay As Overlay
        Dim runsNode As XmlElement
        Dim errorMsg As String = ""
        Dim itemType As String = ""

        ' This constructor does not chain to New(), so each field it needs is set here; the undo
        ' handler is set near the end.
        _runs = New ArrayList

        Dim version As String = runCollectionNode.GetAttribute("Version")
        _filename = runCollectionNode.GetAttribute("Name")
        _description = runCollectionNode("Description").InnerText
        If runCollectionNode.HasAttribute("OverlayCounter") Then
            _overlayNameCounter = CInt(runCollectionNode.GetAttribute("OverlayCounter"))
        End If
        If runCollectionNode.HasAttribute("EvalItemCounter") Then
            _evalItemNameCounter = CInt(runCollectionNode.GetAttribute("EvalItemCounter"))
        End If


        ' The progress maximum is the number of Curve elements anywhere under the root, which the
        ' item loaders presumably advance per curve.
        elementCount = runCollectionNode.GetElementsByTagName("Curve").Count
        progressForm.ProgressMax = elementCount

        runsNode = runCollectionNode("Runs")
        For Each runNode In runsNode.ChildNodes
            ' Each item has its own Try, so one broken item is logged and listed in _failedToOpen
            ' while the rest still load.
            Try
                errorMsg = ""
                ' Child elements with any other name match no case and are skipped silently.
                Select Case runNode.Name
                    Case "Run"
                        itemType = "run"
                        errorMsg = runNode.GetAttribute("DisplayName")
                        run = New Run(runNode, progressForm)
                        _runs.Add(run)
                    Case "Overlay"
                        itemType = "overlay"
                        errorMsg = runNode.GetAttribute("DisplayName")
                        overlay = New Overlay(runNode, progressForm)
                        _runs.Add(overlay)
                    Case "Evaluation"
                        Dim assembly As String = runNode.GetAttribute("Assembly")
                        Dim className As String = runNode.GetAttribute("ClassName")
                        Dim evaluation As IEvaluationTool
                        itemType = className  'Easier to understand for the user on error msg....

                        ' Builds the tool by reflection from the Assembly attribute and a type
                        ' name made of this class's namespace plus ClassName, so tool classes must
                        ' live in the same namespace as RunCollection.
                        evaluation = CType(AppDomain.CurrentDomain.CreateInstanceAndUnwrap(assembly, GetType(RunCollection).Namespace & "." & className), IEvaluationTool)
                        evaluation.LoadXML(runNode, progressForm)
                        _runs.Add(evaluation)
                End Select
            Catch ex As Exception
                Global._log.ExceptionLog(ex)
                'Get the name of the primitive or overlay creating the exception, show to user.
                If errorMsg.Length = 0 Then
                    Dim nameAttribute As XmlNode = runNode.SelectSingleNode(".//BaseOverlay/Overlay/@DisplayName")
                    If nameAttribute Is Nothing Then
                        errorMsg = "unknown item"
                    Else
                        errorMsg = nameAttribute.Value
                    End If
                End If
                _failedToOpen = _failedToOpen & vbLf & itemType & ": " & errorMsg
            End Try
        Next

        ' The stored value is an ID, written by CreateRunCollectionElement, and the default
        ' property resolves it by ID; an empty value or an ID that failed to load leaves
        ' _currentRun Nothing.
        currentRunName = runCollectionNode("CurrentRun").GetAttribute("Name")
        If Not currentRunName Is Nothing AndAlso Not currentRunName = "" Then
            _currentRun = Me(currentRunName)
        End If

        ' Falls back to the first item so a non-empty collection always has a current item after
        ' loading.
        If _currentRun Is Nothing Then
            If _runs.Count > 0 Then
                _currentRun = CType(_runs(0), Run)
            End If
        End If

        ' The UndoStack element is optional; SaveXML never writes it, so normally a fresh handler
        ' is created.
        runNode = runCollectionNode("UndoStack")
        If Not runNode Is Nothing Then
            _undoHandler = New UndoHandler(runNode, progressForm)
        Else
            _undoHandler = New UndoHandler
        End If

        ' Building the collection from a file is not a user change, so it starts clean.
        _isDirty = False
    End Sub

    ''' <summary>
    ''' Releases the undo handler and disposes every item in the list, so the collection must not be
    ''' used afterwards.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _currentRun = Nothing
        If Not _undoHandler Is Nothing Then
            _undoHandler.Dispose()
        End If
        Dim run As Run
        For Each run In _runs
            run.Dispose()
        Next
    End Sub


#Region " Properties "

    Public ReadOnly Property FailedToOpenFileDetails() As String
        Get
            Return _failedToOpen
        End Get
    End Property

    ''' <summary>
    ''' True once at least one item failed in the XML constructor; FailedToOpenFileDetails holds the
    ''' list of failures.
    ''' </summary>
    Public ReadOnly Property FailedToOpenFile() As Boolean
        Get
            Return Not _failedToOpen Is Nothing AndAlso _failedToOpen.Length > 0
        End Get
    End Property


    ''' <summary>
    ''' Write-only setter that changes the current item without marking the collection dirty.
    ''' </summary>
    Public WriteOnly Property SetCurrentRun() As Run
        Set(ByVal run As Run)
            _currentRun = run
        End Set
    End Property

    Public ReadOnly Property CurrentRun() As Run
        Get
            Return _currentRun
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _runs.Count
        End Get
    End Property

    ''' <summary>
    ''' The collection counts as changed if its own flag is set or any single item reports a change.
    ''' </summary>
    Public ReadOnly Property IsDirty() As Boolean
        Get
            Dim run As Run
            For Each run In _runs
                If run.IsDirty Then
                    Return True
                End If
            Next
            Return _isDirty
        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return _filename
        End Get
    End Property

    ''' <summary>
    ''' Changing the description marks the collection dirty.
    ''' </summary>
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
            _isDirty = True
        End Set
    End Property



    ''' <summary>
    ''' Default property: coll(id) finds an item by ID, not by display name, and returns Nothing
    ''' when none matches.
    ''' </summary>
    Default Public ReadOnly Property GetRun(ByVal id As String) As Run
        Get
            Dim run As Run = Nothing
            If FindRunById(id, run) Then
                Return run
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy; changes made through it bypass _isDirty.
    ''' </summary>
    Public ReadOnly Property GetRuns() As ArrayList
        Get
            Return _runs
        End Get
    End Property

    ''' <summary>
    ''' Row background for each item category; summaries and evaluations share one colour, and an
    ''' unknown value gives an empty Color.
    ''' </summary>
    Public Shared ReadOnly Property BackgroundColor(ByVal type As RunCollection.DataType) As Color
        Get
            Select Case type
                Case DataType.Summary, DataType.Evaluation
                    Return Color.FromArgb(224, 238, 215)
                Case DataType.Overlay
                    Return Color.FromArgb(224, 240, 245)
                Case DataType.Run
                    Return Color.Cornsilk
                Case Else
                    Return New Color
            End Select
        End Get
    End Property

#End Region

#Region " Undo-handeling "

    Public ReadOnly Property NextUndoStateId() As String
        Get
            Return _undoHandler.NextUndoId
        End Get
    End Property

    Public ReadOnly Property NextRedoStateId() As String
        Get
            Return _undoHandler.NextRedoId
        End Get
    End Property

    ''' <summary>
    ''' Drops the whole undo history; with keepLastState the newest stored state is pulled out first
    ''' and put back into the new handler.
    ''' </summary>
    Public Sub ClearUndo(ByVal keepLastState As Boolean)
        Dim lastUndoState As UndoState = Nothing
        ' The handler's Undo takes a state to push for redo and hands back the state to restore; a
        ' throwaway state wrapping an empty collection is passed so the real last state can be
        ' taken out.
        If keepLastState Then
            'Put a new RunCollection in dummy.
            _undoHandler.Undo(New UndoState("hg", New RunCollection), lastUndoState)
        End If
        _undoHandler.Dispose()
        _undoHandler = New UndoHandler
        ' Forces a collection so the memory held by the discarded snapshots is reclaimed at once.
        GC.Collect()
        If keepLastState AndAlso Not lastUndoState Is Nothing Then
            'Ok. Put the state back.
            _undoHandler.Add(lastUndoState)
        End If
    End Sub

    ''' <summary>
    ''' Restores the newest undo snapshot into this object, keeping the object itself so outside
    ''' references to the collection stay valid.
    ''' </summary>
    Public Sub Undo()
        Dim undoState As UndoState = Nothing
        ' The current state is passed in under the ID of the last stored state so the handler can
        ' keep it for Redo; nothing changes when the handler has no state to return.
        If _undoHandler.Undo(New UndoState(CType(_undoHandler.StateIdList(_undoHandler.Count - 1), String), Me), undoState) Then
            Dim runCollection As RunCollection
            runCollection = undoState.GetState
            ' The items being replaced are disposed before the list is swapped for the snapshot's
            ' list.
            For Each run As Run In _runs
                run.Dispose()
            Next
            _description = runCollection.Description
            _currentRun = runCollection.CurrentRun
            _runs = runCollection.GetRuns
            ' Marked dirty because the contents now differ from the last save.
            _isDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Mirrors Undo: takes the state the handler returns from its redo side and swaps it into this
    ''' object the same way.
    ''' </summary>
    Public Sub Redo()
        Dim runCollection As RunCollection
        Dim undoState As UndoState = Nothing
        If _undoHandler.Redo(undoState) Then
            runCollection = undoState.GetState
            For Each run As Run In _runs
                run.Dispose()
            Next
            _description = runCollection.Description
            _currentRun = runCollection.CurrentRun
            _runs = runCollection.GetRuns
            _isDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Stores a snapshot of this collection under the given ID before a change, so Undo can return
    ''' to it.
    ''' </summary>
    Public Sub AddUndoPoint(ByVal id As String)
        _undoHandler.Add(New UndoState(id, Me))
    End Sub

    Public Sub RemoveLastUndoPoint()
        _undoHandler.RemoveLast()
    End Sub


#End Region

#Region " Collections functions "

#Region " Sorting "

    ''' <summary>
    ''' Reorders only items of runType among themselves, using the comparer for the given key; items
    ''' of other types are not compared.
    ''' </summary>
    Public Sub Sort(ByVal sorting As SortType, ByVal runType As DataType)
        InsertionSort(runType, sorting)
        _isDirty = True
    End Sub

    ''' <summary>
    ''' Writes the current order to the debug output; for Type only evaluation tools are printed,
    ''' and other sort keys print nothing.
    ''' </summary>
    Private Sub DebugPrintRunOrder(ByVal type As SortType)
        Select Case type
            Case SortType.Name
                For Each run As Run In _runs
                    Debug.WriteLine(run.DisplayName)
                Next
            Case SortType.Type
                For Each run As Run In _runs
                    If TypeOf (run) Is IEvaluationTool Then
                        Debug.WriteLine(CType(run, IEvaluationTool).ClassName & " " & CType(run, IEvaluationTool).EvaluationType)
                    End If
                Next
        End Select
    End Sub
#End Region

#Region " Adding runs and premutations "

    ''' <summary>
    ''' Inserts a clone of the current item directly after it. Evaluation tools are checked before
    ''' overlays and overlays before plain runs, so the most specific branch wins; summaries,
    ''' finalized evaluations and plain runs throw instead.
    ''' </summary>
    Public Sub DuplicateCurrentRun()
        Dim pos As Integer
        If TypeOf _currentRun Is IEvaluationTool Then
            Dim evaluation As IEvaluationTool

            evaluation = CType(_currentRun, IEvaluationTool)
            ' Only an evaluation that is neither a summary nor finalized can be cloned; the two
            ' branches below pick which exception to raise.
            If Not evaluation.ClassName.Equals("SummaryTool") AndAlso Not CType(_currentRun, IEvaluationTool).Finalized Then
                Dim overlay As Overlay
                Dim min As Overlay

                overlay = CType(_currentRun, Overlay)
                ' The clone gets a unique name derived from the original's file path, using the
                ' evaluation-item counter.
                evaluation = CType(overlay.Clone(GetUniqueEvalItemFilename(overlay.FilenameIncludingPath)), IEvaluationTool)
                min = CType(evaluation, Overlay)
                min.Description = "Clone of '" & _currentRun.DisplayName & "'" & System.Environment.NewLine & min.Description
                min.DisplayName = min.DisplayName & " clone"

                ' Inserting at index + 1 places the clone right after the original; if the current
                ' item is not in the list, IndexOf gives -1 and the clone goes to the front.
                pos = _runs.IndexOf(_currentRun)
                If pos < _runs.Count Then
                    pos = pos + 1
                End If
                _runs.Insert(pos, evaluation)
                _isDirty = True
            ElseIf evaluation.ClassName.Equals("SummaryTool") Then
                Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.ForbiddenToDuplicateSummary, _currentRun.DisplayName)
            Else
                Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.ForbiddenToDuplicateFinalizedItems, _currentRun.DisplayName)
            End If
        ElseIf TypeOf _currentRun Is Overlay Then
            Dim overlay As Overlay
            Dim min As Overlay
            overlay = CType(_currentRun, Overlay)
            ' Overlay clones get a generic generated name from GetUniqueOverlayFilename instead of
            ' one based on the original.
            min = CType(overlay.Clone(GetUniqueOverlayFilename), Overlay)
            min.Description = "Clone of '" & _currentRun.DisplayName & "'" & System.Environment.NewLine & min.Description
            min.DisplayName = min.DisplayName & " clone"

            pos = _runs.IndexOf(_currentRun)
            If pos < _runs.Count Then
                pos = pos + 1
            End If
            _runs.Insert(pos, min)
            _isDirty = True
        ElseIf TypeOf _currentRun Is Run Then
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.ForbiddenToDuplicateRun, _currentRun.DisplayName)
        End If
    End Sub

    ''' <summary>
    ''' Adds a run to an overlay; summaries accept only finalized evaluations whose class and
    ''' evaluation type match the summary's own.
    ''' </summary>
    Public Sub AddRunToOverlay(ByVal run As Run, ByVal overlay As Overlay, ByVal addSourceToCurveName As Boolean)
        Dim evaluationtool As IEvaluationTool
        Dim summary As SummaryTool

        If run Is Nothing Then
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.RunIsNothing)
        End If

        If overlay Is Nothing Then
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.OverlayIsNothing)
        End If

        ' For a summary the run is cast to IEvaluationTool, so passing a plain run fails in that
        ' cast before any mismatch check.
        If TypeOf overlay Is SummaryTool Then
            evaluationtool = CType(run, IEvaluationTool)
            'Check that evaluation can be added to summary......
            summary = CType(overlay, SummaryTool)
            If Not summary.SummaryClass.Equals(evaluationtool.ClassName) Then
                Throw New SummaryException(SummaryException.SummaryExceptionType.EvaluationClassMissmatch)
            End If
            If Not summary.SummaryType.Equals(evaluationtool.EvaluationType) Then
                Throw New SummaryException(SummaryException.SummaryExceptionType.EvaluationTypeMissmatch)
            End If
            If evaluationtool.Finalized = False Then
                Throw New SummaryException(SummaryException.SummaryExceptionType.EvaluationNotFinalized)
            End If
        End If
        overlay.AddRun(run, addSourceToCurveName)

        ' Evaluation overlays recompute their results after each added run.
        If TypeOf (overlay) Is IEvaluationTool Then
            CType(overlay, IEvaluationTool).Update()
        End If
    End Sub

    ''' <summary>
    ''' Resolves both IDs through the global collection, the overlay first, then delegates to the
    ''' object overload with its checks.
    ''' </summary>
    Public Sub AddRunToOverlay(ByVal runId As String, ByVal overlayId As String, ByVal addSourceToCurveName As Boolean)
        Dim overlay As Overlay
        Dim run As Run
        run = Global._runCollection(overlayId)
        If run Is Nothing Then
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.OverlayIsNothing)
        Else
            If TypeOf run Is Overlay Then
                overlay = CType(run, Overlay)
            Else
                Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.OverlayIsNotOfTypeOverlay)
            End If
        End If

        run = Global._runCollection(runId)
        If run Is Nothing Then
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.RunIsNothing)
        End If

        AddRunToOverlay(run, overlay, addSourceToCurveName)
    End Sub

#End Region

    ''' <summary>
    ''' Lets callers enumerate the collection directly; it returns the list's own enumerator, so
    ''' changing the list during enumeration fails.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator 'Needed for foreach statement............
        Return _runs.GetEnumerator
    End Function

    ''' <summary>
    ''' Matches by ID and returns the matching item's display name through runName, which is empty
    ''' when nothing matches.
    ''' </summary>
    Public Function ContainsRun(ByVal myRun As Run, ByRef runName As String) As Boolean
        runName = ""
        For Each run In _runs
            If CType(run, Run).ID.Equals(myRun.ID) Then
                runName = CType(run, Run).DisplayName
                Return True
            End If
        Next
        Return False
    End Function

    Public Function ContainsRun(ByVal runId As String) As Boolean
        Dim tmpRun As Run
        tmpRun = Nothing
        Return FindRunById(runId, tmpRun)
    End Function

    Public Function ContainsRunDisplayName(ByVal runDisplayName As String) As Boolean
        Dim tmpRun As Run
        tmpRun = Nothing
        Return FindRunByName(runDisplayName, tmpRun)
    End Function

#End Region

    ''' <summary>
    ''' Reads a file into a new collection and returns it; this instance is not changed. The
    ''' returned collection's file name is set to the path opened, overriding whatever the file
    ''' stored. The Binary format ignores encrypted.
    ''' </summary>
    Public Function Open(ByVal filename As String, ByVal format As FileFormat, ByVal encrypted As Boolean, ByVal progressForm As ProgressForm) As RunCollection
        Dim runCollection As RunCollection
        Select Case format
            Case FileFormat.Binary
                runCollection = OpenBinary(filename)
            Case FileFormat.SOAP
                runCollection = OpenSOAP(filename, encrypted)
            Case FileFormat.XML
                runCollection = OpenXML(filename, encrypted, progressForm)
            Case Else
                Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.UnknownFileFormat)
        End Select
        runCollection._filename = filename
        Return runCollection
    End Function

    ''' <summary>
    ''' Writes this collection in the chosen format; SaveXML, SaveSOAP and SaveBinary clear the
    ''' dirty flags only after a successful write.
    ''' </summary>
    Public Sub Save(ByVal filename As String, ByVal format As FileFormat, ByVal encrypted As Boolean, ByVal progressForm As ProgressForm)
        _filename = filename
        ' Releases unused list capacity so the serialized formats do not store spare slots.
        _runs.TrimToSize()
        Select Case format
            Case FileFormat.Binary
                SaveBinary(filename)
            Case FileFormat.SOAP
                SaveSOAP(filename, encrypted)
            Case FileFormat.XML
                SaveXML(filename, encrypted, progressForm)
            Case Else
                Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.UnknownFileFormat)
        End Select
    End Sub

    ''' <summary>
    ''' Builds the XML element the XML-reading constructor reads back: counters as attributes, then
    ''' the description, the current item's ID, an optional undo stack and one child per item under
    ''' Runs.
    ''' </summary>
    Public Function CreateRunCollectionElement(ByVal document As XmlDocument, ByVal addUndoStack As Boolean, ByVal progressForm As ProgressForm) As XmlElement
        ' Declared outside the Try so the Catch can name the item whose writing failed.
        Dim run As Run = Nothing
        Try
            Dim runCollectionElement As XmlElement
            Dim runElement As XmlElement
            Dim descriptionElement As XmlElement
            Dim runsElement As XmlElement
            Dim undoStackElement As XmlElement

            runCollectionElement = document.CreateElement("RunCollection")
            runCollectionElement.SetAttribute("Version", _FILE_VERSION)
            runCollectionElement.SetAttribute("Name", _filename)
            runCollectionElement.SetAttribute("OverlayCounter", _overlayNameCounter.ToString)
            runCollectionElement.SetAttribute("EvalItemCounter", _evalItemNameCounter.ToString)

            descriptionElement = document.CreateElement("Description")
            descriptionElement.InnerText = _description
            runCollectionElement.AppendChild(descriptionElement)

            runElement = document.CreateElement("CurrentRun")
            If Not _currentRun Is Nothing Then
                ' The ID is stored rather than the display name because the loader resolves it
                ' through the ID lookup.
                runElement.SetAttribute("Name", _currentRun.ID)
            Else
                runElement.SetAttribute("Name", "")
            End If
            runCollectionElement.AppendChild(runElement)

            If addUndoStack Then
                undoStackElement = document.CreateElement("UndoStack")
                _undoHandler.SaveXML(undoStackElement, progressForm)
                runCollectionElement.AppendChild(undoStackElement)
            End If

            runsElement = document.CreateElement("Runs")
            runCollectionElement.AppendChild(runsElement)

            For Each run In _runs
                progressForm.ProgressOperation = "Saving " & run.DisplayName
                ' Evaluation tools are tested before overlays, each category with its own save
                ' method, so a tool is not saved twice.
                If TypeOf (run) Is IEvaluationTool Then
                    CType(run, IEvaluationTool).SaveToolXML(runsElement, progressForm)
                ElseIf TypeOf run Is Overlay Then
                    CType(run, Overlay).SaveXML(runsElement, progressForm)
                Else
                    run.SaveXML(runsElement, progressForm)
                End If
            Next
            Return runCollectionElement
        Catch ex As Exception
            Dim runName As String
            runName = ""
            If Not run Is Nothing Then
                runName = run.DisplayName
            End If
            ' Every failure is rethrown as FailedToSaveFile carrying the failing item's display
            ' name, or an empty name if none was reached yet.
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.FailedToSaveFile, runName, ex)
        End Try
        Return Nothing
    End Function

#Region " Open and save "

#Region " XML--format "

    ''' <summary>
    ''' Writes the collection as XML, optionally encrypted, after sizing the progress bar from the
    ''' curve counts. The whole document is built in memory before the file is opened with
    ''' FileMode.Create, so an error while building leaves an existing file untouched.
    ''' </summary>
    Private Sub SaveXML(ByVal filename As String, ByVal crypto As Boolean, ByVal progressForm As ProgressForm)
        Dim fs As FileStream = Nothing
        Dim key(15) As Byte   ' Should use 16 length key for Rijndael
        Dim iv(15) As Byte    ' Should use 16 length iv for Rijndael
        Dim cryptoStream As CryptoStream = Nothing
        Dim saveTime As Date


        Dim document As New XmlDocument

        Try
            Dim overlay As Overlay
            Dim sourceRun As Run
            Dim run As Run

            ' The maximum counts the curves of each item plus, for overlays, those of their source
            ' runs; the start of 1 and the final -1 cancel. Example: a run with 3 curves and an
            ' overlay with 2 curves over one source run with 4 curves give 1 + 3 + 2 + 4 - 1 = 9.
            progressForm.ProgressMax = 1
            For Each run In _runs
                If TypeOf run Is Overlay Then
                    overlay = CType(run, Overlay)
                    progressForm.ProgressMax = progressForm.ProgressMax + overlay.Curves.Count
                    For Each sourceRun In overlay.SourceRuns
                        progressForm.ProgressMax = progressForm.ProgressMax + sourceRun.Curves.Count
                    Next
                Else
                    progressForm.ProgressMax = progressForm.ProgressMax + run.Curves.Count
                End If
            Next
            progressForm.ProgressMax = progressForm.ProgressMax - 1

            saveTime = Now
            ' The undo stack is never written here (False), so XML files hold only the current
            ' state.
            document.AppendChild(CreateRunCollectionElement(document, False, progressForm))
            progressForm.ProgressOperation = "Writing file..."

            fs = New FileStream(filename, FileMode.Create)
            saveTime = Now
            ' The key and IV built here match those built in OpenXML and the SOAP methods, so
            ' files written here can be read back there.
            If crypto Then
                key(5) = 1
                iv(5) = 1
                Dim RMCrypto As New RijndaelManaged
                RMCrypto.IV = iv
                RMCrypto.Key = key
                cryptoStream = New CryptoStream(fs, RMCrypto.CreateEncryptor, CryptoStreamMode.Write)
                document.Save(cryptoStream)
            Else
                document.Save(fs)
            End If
            ' The crypto stream is closed before the file stream so its final block is written to
            ' the file first.
            If Not cryptoStream Is Nothing Then
                cryptoStream.Close()
            End If
            fs.Close()

            ' Flags are cleared only after the file is written and closed, so a failed save keeps
            ' the collection dirty.
            For Each run In _runs
                run.IsDirty = False
            Next
            _isDirty = False
        Catch ex As Exception
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.FailedToSaveFile, filename, ex)
        Finally
            ' Both streams may already be closed; closing again is tolerated, and errors from the
            ' crypto stream are swallowed so the file stream still gets closed.
            If Not cryptoStream Is Nothing Then
                Try
                    cryptoStream.Close()
                Catch
                    cryptoStream = Nothing
                End Try
            End If
            If Not fs Is Nothing Then
                fs.Close()
            End If


        End Try
    End Sub

    ''' <summary>
    ''' Loads an XML file, optionally decrypting it, and builds a new collection through the XML
    ''' constructor; any failure is rethrown as FailedToOpenFile with the file name.
    ''' </summary>
    Private Function OpenXML(ByVal filename As String, ByVal crypto As Boolean, ByVal progressForm As ProgressForm) As RunCollection
        Dim fs As FileStream = Nothing
        Dim key(15) As Byte   ' Should use 16 length key for Rijndael
        Dim iv(15) As Byte    ' Should use 16 length iv for Rijndael
        Dim cryptoStream As CryptoStream = Nothing
        Dim loadTime As Date

        Dim document As New XmlDocument
        ' With no resolver the document does not fetch external resources that the file refers to.
        document.XmlResolver = Nothing
        Try
            fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
            loadTime = Now
            If crypto Then
                key(5) = 1
                iv(5) = 1
                Dim RMCrypto As New RijndaelManaged
                RMCrypto.IV = iv
                RMCrypto.Key = key
                cryptoStream = New CryptoStream(fs, RMCrypto.CreateDecryptor, CryptoStreamMode.Read)
                Try
                    document.Load(cryptoStream)
                Catch ex As Exception
                    ' If the decrypted stream cannot be parsed, the file is rewound and read as
                    ' plain XML, so a file saved without encryption still opens when encryption
                    ' was requested.
                    fs.Position = 0
                    document.Load(fs)
                End Try
            Else
                document.Load(fs)
            End If

            progressForm.ProgressOperation = "Creating data..."
            loadTime = Now
            ' Expects the root element to be named RunCollection; a missing root leads to an
            ' exception that is wrapped like any other failure.
            Return New RunCollection(document.Item("RunCollection"), progressForm)

        Catch ex As Exception
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.FailedToOpenFile, filename, ex)
        Finally
            If Not cryptoStream Is Nothing Then
                Try
                    cryptoStream.Close()
                Catch
                    cryptoStream = Nothing
                End Try
            End If
            If Not fs Is Nothing Then
                fs.Close()
            End If
        End Try
    End Function

#End Region

#Region " SOAP--format "

    ''' <summary>
    ''' Deserializes a SOAP file, optionally through the same decryptor as OpenXML; unlike OpenXML
    ''' there is no fallback to an unencrypted read.
    ''' </summary>
    Private Function OpenSOAP(ByVal filename As String, ByVal crypto As Boolean) As RunCollection
        Dim fs As FileStream = Nothing
        Dim key(15) As Byte   ' Should use 16 length key for Rijndael
        Dim iv(15) As Byte    ' Should use 16 length iv for Rijndael
        Dim cryptoStream As CryptoStream = Nothing

        Try
            fs = New FileStream(filename, FileMode.Open)

            Dim runCollection As RunCollection

            Dim formatter As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
            If crypto Then
                key(5) = 1
                iv(5) = 1
                Dim RMCrypto As New RijndaelManaged
                RMCrypto.IV = iv
                RMCrypto.Key = key
                cryptoStream = New CryptoStream(fs, RMCrypto.CreateDecryptor, CryptoStreamMode.Read)
                runCollection = CType(formatter.Deserialize(cryptoStream), RunCollection)
            Else
                runCollection = CType(formatter.Deserialize(fs), RunCollection)
            End If

            Return runCollection
        Catch ex As Exception
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.FailedToOpenFile, filename, ex)
        Finally
            If Not cryptoStream Is Nothing Then
                Try
                    cryptoStream.Close()
                Catch
                    cryptoStream = Nothing
                End Try
            End If
            If Not fs Is Nothing Then
                fs.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Serializes this object with the SOAP formatter, optionally encrypted, then clears the dirty
    ''' flags of the collection and every item.
    ''' </summary>
    Private Sub SaveSOAP(ByVal filename As String, ByVal crypto As Boolean)
        Dim fs As FileStream = Nothing
        Dim key(15) As Byte   ' Should use 16 length key for Rijndael
        Dim iv(15) As Byte    ' Should use 16 length iv for Rijndael
        Dim cryptoStream As CryptoStream = Nothing

        Try
            fs = New FileStream(filename, FileMode.Create)
            Dim formatter As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
            If crypto Then
                key(5) = 1
                iv(5) = 1
                Dim RMCrypto As New RijndaelManaged
                RMCrypto.IV = iv
                RMCrypto.Key = key
                cryptoStream = New CryptoStream(fs, RMCrypto.CreateEncryptor, CryptoStreamMode.Write)
                formatter.Serialize(cryptoStream, Me)
            Else
                formatter.Serialize(fs, Me)
            End If

            For Each run As Run In _runs
                run.IsDirty = False
            Next
            _isDirty = False
        Catch ex As Exception
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.FailedToSaveFile, filename, ex)
        Finally
            If Not cryptoStream Is Nothing Then
                Try
                    cryptoStream.Close()
                Catch
                    cryptoStream = Nothing
                End Try
            End If
            If Not fs Is Nothing Then
                fs.Close()
            End If

        End Try
    End Sub

#End Region

#Region " Binary--format "

    ''' <summary>
    ''' Deserializes a binary file; NonSerialized fields such as the name counters come back at
    ''' their defaults.
    ''' </summary>
    Private Function OpenBinary(ByVal filename As String) As RunCollection
        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(filename, FileMode.Open)
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Return CType(formatter.Deserialize(fs), RunCollection)
        Catch ex As Exception
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.FailedToOpenFile, filename, ex)
        Finally
            If Not fs Is Nothing Then
                fs.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Serializes this object with the binary formatter; the file name is set first so it is stored
    ''' in the file.
    ''' </summary>
    Private Sub SaveBinary(ByVal filename As String)

        Dim fs As FileStream = Nothing

        Try
            _filename = filename
            fs = New FileStream(filename, FileMode.Create)

            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            formatter.Serialize(fs, Me)
            For Each run As Run In _runs
                run.IsDirty = False
            Next
            _isDirty = False
        Catch ex As Exception
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.FailedToSaveFile, filename, ex)
        Finally
            If Not fs Is Nothing Then
                fs.Close()
            End If
        End Try
    End Sub

#End Region

#End Region


#Region " Private functions "

    ''' <summary>
    ''' Appends an item after checking that no existing item has the same ID; a duplicate throws
    ''' RunNameExists and leaves the collection and its dirty flag unchanged.
    ''' </summary>
    Public Sub AddRun(ByVal run As Run)
        Dim tmpRun As New Run
        Dim runExists As Boolean
        runExists = FindRunById(run.ID, tmpRun)
        If runExists Then
            Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.RunNameExists, run.ID)
        Else
            _runs.Add(run)
        End If
        _isDirty = True
    End Sub


    ''' <summary>
    ''' Removing an item that is not in the list does nothing, but the collection is still marked
    ''' dirty.
    ''' </summary>
    Public Sub Remove(ByVal run As Run)
        _runs.Remove(run)
        _isDirty = True


    End Sub

    ''' <summary>
    ''' Removes the item with this ID if one exists; the collection is marked dirty either way.
    ''' </summary>
    Public Sub Remove(ByVal runId As String)
        Dim run As Run
        Dim runExists As Boolean
        run = Nothing
        runExists = FindRunById(runId, run)
        If runExists Then
            _runs.Remove(run)
        End If
        _isDirty = True
    End Sub

    ''' <summary>
    ''' Returns a name, unused as an item ID in the global collection, based on the given one by
    ''' adding "(n)". While the counter is 0 the plain name is tried first; once it has moved, each
    ''' call starts one number higher.
    ''' </summary>
    Public Function GetUniqueEvalItemFilename(ByVal name As String) As String
        Dim uniqueName As String
        If _evalItemNameCounter = 0 Then
            uniqueName = name
        Else
            _evalItemNameCounter = _evalItemNameCounter + 1
            uniqueName = String.Format("{0}({1})", name, _evalItemNameCounter.ToString)
        End If

        ' Example: counter 0 and "X" already taken gives counter 1 and "X(1)"; if "X(1)" is also
        ' taken the loop goes on to "X(2)".
        While Global._runCollection.ContainsRun(uniqueName)
            _evalItemNameCounter = _evalItemNameCounter + 1
            uniqueName = String.Format("{0}({1})", name, _evalItemNameCounter.ToString)
        End While
        Return uniqueName
    End Function


    ''' <summary>
    ''' Same scheme as GetUniqueEvalItemFilename with the fixed base "New Overlay" and its own
    ''' counter, which XML files keep.
    ''' </summary>
    Public Function GetUniqueOverlayFilename() As String
        Dim name As String
        If _overlayNameCounter = 0 Then
            name = _NEW_OVERLAY_NAME
        Else
            _overlayNameCounter = _overlayNameCounter + 1
            name = String.Format("{0}({1})", _NEW_OVERLAY_NAME, _overlayNameCounter.ToString)
        End If

        While Global._runCollection.ContainsRun(name)
            _overlayNameCounter = _overlayNameCounter + 1
            name = String.Format("{0}({1})", _NEW_OVERLAY_NAME, _overlayNameCounter.ToString)
        End While
        Return name
    End Function

    ''' <summary>
    ''' Returns the first display name not already in use, adding "(2)", "(3)" and so on; unlike the
    ''' ID helpers, the suffix is not stored between calls.
    ''' </summary>
    Public Function GetUniqueDisplayname(ByVal name As String) As String
        Dim suffix As Integer = 2
        Dim suggestion As String
        suggestion = name
        While Global._runCollection.ContainsRunDisplayName(suggestion)
            ' Example: if "A" and "A(2)" both exist, the loop returns "A(3)".
            suggestion = String.Format("{0}({1})", name, suffix.ToString)
            suffix = suffix + 1
        End While
        Return suggestion
    End Function

    ''' <summary>
    ''' Moves every item whose ID is a key of moveRunHash to just above or below destinationRun,
    ''' keeping the moved items in their current relative order, then swaps in a rebuilt list.
    ''' </summary>
    Public Sub MoveRuns(ByVal moveRunHash As Hashtable, ByVal destinationRun As Run, ByVal above As Boolean)


        '2. Get position for destinationRun.
        '3. If not above then increase by 1.
        '   If position < 0 then position := 0
        '   If position > _runs.Count then position := _runs.Count
        '4. Go through _runs.  If we have added position items to the new list we add a run from the "moveRunList" if any have bee moved
        '5. Move run from _run to new list if _run is not part of "moveMunList.

        Dim moveRunList As New ArrayList
        ' Items to move are gathered in list order, not in hash order, so their relative order is
        ' kept.
        Dim newRunList As New ArrayList
        For Each run As Run In _runs
            If moveRunHash.ContainsKey(run.ID) Then
                moveRunList.Add(run)
            End If
        Next

        If moveRunList.Count = 0 Then Exit Sub 'No runs to move.. returning..

        Dim destinationPos As Integer
        Dim movingRunPos As Integer
        destinationPos = _runs.IndexOf(destinationRun)
        ' movingRunPos is computed but not read again in this method.
        movingRunPos = _runs.IndexOf(moveRunList(0))
        If Not above Then
            destinationPos = destinationPos + 1
        End If

        ' When destinationRun is missing, IndexOf gives -1, which becomes 0, so the moved items go
        ' to the top.
        If destinationPos < 0 Then
            destinationPos = 0
        ElseIf destinationPos > _runs.Count - 1 Then
            destinationPos = _runs.Count
        End If


        ' Rebuilds the list by draining _runs from the front: once newRunList holds destinationPos
        ' items, all moving items are emitted, and other items are copied in order around them.
        While moveRunList.Count > 0 OrElse _runs.Count > 0
            If newRunList.Count >= destinationPos AndAlso moveRunList.Count > 0 Then
                'Add moving run
                newRunList.Add(moveRunList(0))
                moveRunList.RemoveAt(0)
            Else
                If moveRunHash.ContainsKey(CType(_runs(0), Run).ID) = False Then
                    newRunList.Add(_runs(0))
                    _runs.RemoveAt(0)
                Else
                    _runs.RemoveAt(0)
                    ' Each moving item removed from before the destination shrinks the target
                    ' index by one. Example: [A,B,C,D], moving B above D: A is copied, B is
                    ' skipped (target 3 becomes 2), C is copied, B is emitted, then D, giving
                    ' [A,C,B,D].
                    destinationPos = destinationPos - 1
                End If
            End If
        End While
        _runs = newRunList
        _isDirty = True
    End Sub

    ''' <summary>
    ''' Moves each selected item up past items of other categories until it sits just above the
    ''' nearest item of its own category, or at the top. Summaries count as evaluations here because
    ''' GetRunType is called with False.
    ''' </summary>
    Public Sub MoveRunsUp(ByVal runHash As Hashtable)
        Dim pos As Integer
        Dim run As Run
        Dim movingRunsList As New ArrayList
        Dim movingItems As Integer = 1

        For Each run In _runs
            If runHash.ContainsKey(run.ID) Then
                movingRunsList.Add(run)
            End If
        Next

        ' Items are handled top to bottom; if one is already at index 0, the whole method returns
        ' at once without marking the collection dirty.
        For Each run In movingRunsList
            movingItems = 1
            If Not run Is Nothing Then
                pos = _runs.IndexOf(run)
                If pos = 0 Then
                    Exit Sub 'Already the top element....
                End If
                ' movingItems counts how far up the target lies. Example: [R1 run, O1 overlay, R2
                ' run], moving R2: O1 differs, so the scan continues to index 0 and stops there.
                While True
                    If (pos - movingItems) = 0 Then
                        Exit While 'very top item reached. STOP
                    End If

                    If GetRunType(run, False) = GetRunType(CType(_runs(pos - movingItems), Run), False) Then
                        Exit While 'item above is same type. OK to move up.
                    End If
                    movingItems = movingItems + 1
                End While
                ' Inserting first shifts the original one place down, which is why it is then
                ' removed at pos + 1. Example: [R1,O1,R2] becomes [R2,R1,O1,R2], then [R2,R1,O1].
                _runs.Insert(pos - movingItems, run)
                _runs.RemoveAt(pos + 1)
            End If
        Next
        _isDirty = True
    End Sub

    ''' <summary>
    ''' Mirror of MoveRunsUp: each selected item moves down past items of other categories to just
    ''' below the nearest item of its own category, or to the bottom.
    ''' </summary>
    Public Sub MoveRunsDown(ByVal runHash As Hashtable)
        Dim pos As Integer
        Dim run As Run
        Dim movingRunsList As New ArrayList
        Dim movingItems As Integer
        movingItems = 1

        For Each run In _runs
            If runHash.ContainsKey(run.ID) Then
                movingRunsList.Add(run)
            End If
        Next
        ' Reversed so the lowest selected item moves first and does not block the ones above it;
        ' if it is already last, the whole method returns without marking dirty.
        movingRunsList.Reverse()

        For Each run In movingRunsList
            movingItems = 1
            If Not run Is Nothing Then
                pos = _runs.IndexOf(run)
                If pos = _runs.Count - 1 Then
                    Exit Sub 'Already the bottom element....
                End If
                While True
                    If (pos + movingItems) = _runs.Count - 1 Then
                        Exit While 'very bottom item reached. STOP
                    End If

                    If GetRunType(run, False) = GetRunType(CType(_runs(pos + movingItems), Run), False) Then
                        Exit While 'item below is same type. OK to move down.
                    End If
                    movingItems = movingItems + 1
                End While
                ' One more step is added because the insertion lands before the item at that
                ' index, and removing the original at pos afterwards shifts everything up.
                ' Example: [R1,O1,R2], moving R1 gives insert at 3, [R1,O1,R2,R1], then
                ' [O1,R2,R1].
                movingItems = movingItems + 1
                _runs.Insert(pos + movingItems, run)
                _runs.RemoveAt(pos)
            End If
        Next
        _isDirty = True
    End Sub

    ''' <summary>
    ''' Classifies an object by trying the most specific category first: summary, then evaluation,
    ''' then overlay, then plain run. Anything else throws UnknownDataType.
    ''' </summary>
    Public Function GetRunType(ByVal run As Object) As DataType
        Dim matched As Boolean = True
        If matched = TypeOf run Is SummaryTool Then Return DataType.Summary
        If matched = TypeOf run Is IEvaluationTool Then Return DataType.Evaluation
        If matched = TypeOf run Is Overlay Then Return DataType.Overlay
        If matched = TypeOf run Is Run Then Return DataType.Run

        Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.UnknownDataType)
    End Function

    ''' <summary>
    ''' Same as the one-argument overload, but with recognizeSummary False a summary is reported as
    ''' an evaluation so that it groups with them.
    ''' </summary>
    Public Function GetRunType(ByVal run As Object, ByVal recognizeSummary As Boolean) As DataType
        Dim matched As Boolean = True
        If matched = TypeOf run Is SummaryTool Then
            If recognizeSummary Then
                Return DataType.Summary
            Else
                Return DataType.Evaluation
            End If
        End If
        If matched = TypeOf run Is IEvaluationTool Then Return DataType.Evaluation
        If matched = TypeOf run Is Overlay Then Return DataType.Overlay
        If matched = TypeOf run Is Run Then Return DataType.Run

        Throw New RunCollectionException(RunCollectionException.RunCollectionExceptionType.UnknownDataType)
    End Function

    ''' <summary>
    ''' In-place insertion sort that only compares items of dataType and skips over other items
    ''' while scanning back. Equal keys stop the scan, so items that compare equal keep their order.
    ''' </summary>
    Private Sub InsertionSort(ByVal dataType As DataType, ByVal sortBy As SortType)
        Dim sorter As IComparer
        Select Case sortBy
            Case SortType.Color
                sorter = New RunCollectionColorSorter()
            Case SortType.Name
                sorter = New RunCollectionNameSorter()
            Case SortType.Type
                sorter = New RunCollectionTypeSorter()
            Case Else
                Throw New Exception("Sorter not implemented")
        End Select

        Dim i As Integer
        Dim j As Integer
        Dim result As Integer
        Dim key As Run
        Dim move As Run
        ' Categories are read through the global collection's GetRunType, not Me's, so this
        ' depends on Global._runCollection being set.
        For i = 1 To _runs.Count - 1
            key = CType(_runs(i), Run)
            If Global._runCollection.GetRunType(key) = dataType Then
                j = i - 1
                ' Scans left from i for the nearest item of the same category that key is not
                ' smaller than, and moves key just after it; other categories are passed over.
                While (j >= 0)

                    move = CType(_runs(j), Run)
                    If Global._runCollection.GetRunType(move) = dataType Then
                        result = sorter.Compare(key, move)
                        ' Moving key to j + 1 shifts every item between j + 1 and i one place
                        ' right, including items of other categories.
                        If result >= 0 Then 'key is larger than move
                            If i = j + 1 Then
                                Exit While
                            Else
                                _runs.RemoveAt(i)
                                _runs.Insert(j + 1, key)
                                Exit While
                            End If
                        End If
                    End If

                    j = j - 1
                End While
                ' No same-type item was smaller, so key goes to index 0, ahead of any
                ' other-category items. Example: overlays sorted by name in [O(b), R(c), O(a)]
                ' give [O(a), O(b), R(c)].
                If j = -1 Then
                    _runs.RemoveAt(i)
                    _runs.Insert(j + 1, key)
                End If
            End If
        Next
    End Sub

#Region " Find functions "

    ''' <summary>
    ''' Linear search by display name with a case-sensitive String.Equals; returns the first match
    ''' through run, or sets run to Nothing and returns False.
    ''' </summary>
    Private Function FindRunByName(ByVal name As String, ByRef run As Run) As Boolean
        Dim obj As Object
        For Each obj In _runs
            run = CType(obj, Run)
            If run.DisplayName.Equals(name) Then
                Return True
            End If
        Next
        run = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Same linear search, matching on ID; this is the lookup behind the default property, AddRun,
    ''' Remove and ContainsRun.
    ''' </summary>
    Private Function FindRunById(ByVal name As String, ByRef run As Run) As Boolean
        Dim obj As Object
        For Each obj In _runs
            run = CType(obj, Run)
            If run.ID.Equals(name) Then
                Return True
            End If
        Next
        run = Nothing
        Return False
    End Function

#End Region

#End Region


End Class
