Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Undo/Redo handler class
''' </summary>
<Serializable()> _
Public Class UndoHandler : Implements IDisposable
    ' this structure is needed to store the information 
    ' filled in by the GlobalMemoryStatus() function
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure MEMORYSTATUS
        Public dwLength As Integer
        Public dwMemoryLoad As Integer
        Public dwTotalPhys As Integer
        Public dwAvailPhys As Integer
        Public dwTotalPageFile As Integer
        Public dwAvailPageFile As Integer
        Public dwTotalVirtual As Integer
        Public dwAvailVirtual As Integer
    End Structure
    ' this structure is used to exchange data
    ' with the GlobalMemoryStatus() function
    ' Win32 API function

    ' Informs about the current state of both 
    ' physical and virtual memory in the system
    Private Declare Sub GlobalMemoryStatus Lib "kernel32.dll" ( _
        ByRef lpBuffer As MEMORYSTATUS)

    ''' <summary>
    ''' Must be always the same
    ''' </summary>
    Public Const XML_TYPE_UNDO_HANDLER As String = "UndoHandler"
    Public Const XML_VERSION As String = "Version"
    ''' <summary>
    ''' Current state
    ''' </summary>
    Public Const XML_CURRENT_STATE As String = "CurrentState"
    ''' <summary>
    ''' Has user recently added a state in the undo handler while at the same time has undone previosly?
    ''' </summary>
    Public Const XML_REDO_ADDED As String = "RedoAdded"
    Const _FILE_VERSION As String = "1"

    ''' <summary>
    ''' Contains state data
    ''' </summary>
    Private _stateList As ArrayList

    ''' <summary>
    ''' Parallel to _stateList: entry i is the Id of the state stored at index i, and every add or
    ''' remove touches both lists at the same index, so their counts always match.
    ''' </summary>
    Private _idlist As ArrayList
    ''' <summary>
    ''' Index into both lists, or -1 when empty; entries above it are redo steps left behind by
    ''' Undo.
    ''' </summary>
    Private _currentState As Integer

    Public Sub New()
        _stateList = New ArrayList
        _idlist = New ArrayList
        _currentState = -1
    End Sub

    ''' <summary>
    ''' Rebuilds the history written by SaveXML: the index comes from the CurrentState attribute,
    ''' and each child element is loaded as an UndoState and stored serialized, just as Add stores
    ''' it.
    ''' </summary>
    Public Sub New(ByVal undoHandlerNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm)
        Dim id As String = ""

        _stateList = New ArrayList
        _idlist = New ArrayList

        Dim parentNode As System.Xml.XmlElement

        ' The XmlElement indexer picks the first child element named UndoHandler; if there is
        ' none, parentNode is Nothing and the next line throws.
        parentNode = undoHandlerNode(XML_TYPE_UNDO_HANDLER)

        id = parentNode.GetAttribute(XML_CURRENT_STATE)
        ' GetAttribute returns an empty string for a missing attribute, which CInt rejects, so a
        ' file without CurrentState fails to load.
        _currentState = CInt(id)

        ' Children are read in document order, the order SaveXML wrote them, so the restored index
        ' points at the same state as before saving.
        For Each xmlItemElement As Xml.XmlElement In parentNode.ChildNodes
            Dim undoState As UndoState

            undoState = New UndoState(xmlItemElement, progressForm)
            _stateList.Add(Serialize(undoState))
            _idlist.Add(undoState.Id)
        Next
    End Sub

    ''' <summary>
    ''' Gets next undo step state
    ''' </summary>
    Public ReadOnly Property NextUndoId() As String
        Get
            ' With UndoStackSize 0 the history is switched off: both Id properties return empty,
            ' Add stores nothing, and Undo and Redo return False.
            If [Global]._preferences.UndoStackSize = 0 Then Return ""
            Dim id As String
            ' At the top, Undo appends the live state and returns the entry at the current index;
            ' after an undo it returns the entry one below. Example: three states at index 2 give
            ' the third Id, and four states at index 2 give the second.
            If _currentState = _stateList.Count - 1 AndAlso _currentState >= 0 Then
                id = CStr(_idlist.Item(_currentState))
            ElseIf _currentState > 0 Then
                id = CStr(_idlist.Item(_currentState - 1))
            Else
                id = ""
            End If
            Return id
        End Get
    End Property

    ''' <summary>
    ''' Gets next redo step state
    ''' </summary>
    Public ReadOnly Property NextRedoId() As String
        Get
            If [Global]._preferences.UndoStackSize = 0 Then Return ""
            ' Returns the Id at the current index, not the one Redo restores: with four states at
            ' index 2 this is the third state's Id, while Redo returns the fourth.
            If _currentState < _stateList.Count - 1 AndAlso _currentState >= 0 Then
                Return CStr(_idlist.Item(_currentState))
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets current state count
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return _stateList.Count
        End Get
    End Property

    ''' <summary>
    ''' Gets current state index
    ''' </summary>
    Public ReadOnly Property CurrentIndex() As Integer
        Get
            Return _currentState
        End Get
    End Property

    ''' <summary>
    ''' Return a list containing all UndoState Ids
    ''' </summary>
    Public ReadOnly Property StateIdList() As ArrayList
        Get
            ' Clone makes a shallow copy, so callers can change the returned list without altering
            ' the handler's Ids.
            Return CType(_idlist.Clone, ArrayList)
        End Get

    End Property

    ''' <summary>
    ''' Save undo handler - undo/redo stack
    ''' </summary>
    Public Sub SaveXML(ByVal parentNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm)
        Dim undoState As UndoState
        Dim obj As Object
        Dim myElement2 As System.Xml.XmlElement

        Try
            myElement2 = parentNode.OwnerDocument.CreateElement(XML_TYPE_UNDO_HANDLER)
            parentNode.AppendChild(myElement2)

            myElement2.SetAttribute(XML_VERSION, _FILE_VERSION)
            myElement2.SetAttribute(XML_CURRENT_STATE, _currentState.ToString)

            ' Each stored stream is deserialized into a fresh UndoState only to write it, leaving
            ' the stored copy untouched.
            For Each obj In _stateList
                undoState = Deserialize(obj)
                undoState.SaveXML(myElement2, progressForm)
            Next

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Add a state to undo history
    ''' </summary>
    Public Sub Add(ByVal state As UndoState)
        If [Global]._preferences.UndoStackSize = 0 Then Return
        Dim dT As Date = Now
        ' The entry at the current index and all entries above it are dropped before the push.
        ' Example: after Undo on three states, four are held at index 2; Add removes entries 2 and
        ' 3, moves to index 1, then appends at index 2.
        If _stateList.Count > _currentState + 1 Then
            _stateList.RemoveRange(_currentState, _stateList.Count - _currentState)
            _idlist.RemoveRange(_currentState, _idlist.Count - _currentState)
            _currentState = _currentState - 1
            _stateList.TrimToSize()
            _idlist.TrimToSize()
        End If

        ' Stored as a serialized copy, so later edits to the live runs do not change the history.
        _stateList.Add(Serialize(state))
        _idlist.Add(state.Id)
        _currentState = _currentState + 1

        ' A stack size of 1 keeps only the newest state by dropping the oldest.
        If [Global]._preferences.UndoStackSize = 1 AndAlso _stateList.Count > 1 Then
            _stateList.RemoveAt(0)
            _idlist.RemoveAt(0)
            _currentState = _currentState - 1
        End If
    End Sub

    ''' <summary>
    ''' Fill lastState parameter with last state in undo history and move one undo step back
    ''' </summary>
    Public Function Undo(ByVal currentState As UndoState, ByRef lastState As UndoState) As Boolean
        Dim retval As Boolean = False
        If [Global]._preferences.UndoStackSize = 0 Then Return False
        If _stateList.Count = 0 Then Return False
        Dim dT As Date = Now
        ' When no redo is pending, the state passed in is appended first so Redo can return to it.
        ' Example: three states at index 2 become four at index 3, and the step back returns the
        ' third.
        If _currentState = _stateList.Count - 1 Then
            _stateList.Add(Serialize(currentState))
            _idlist.Add(currentState.Id)
            _currentState = _currentState + 1
        End If
        ' At index 0 there is nothing older, so False is returned and lastState is left as passed.
        If _stateList.Count > 0 AndAlso _currentState > 0 Then
            _currentState = _currentState - 1
            lastState = Deserialize(_stateList.Item(_currentState))
            retval = True
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Fill state parameter with state from redo history (recently undone state)
    ''' </summary>
    Public Function Redo(ByRef state As UndoState) As Boolean
        Dim retval As Boolean = False
        If [Global]._preferences.UndoStackSize = 0 Then Return False
        Dim dT As Date = Now
        ' If undoes were made..
        If _stateList.Count > _currentState + 1 Then
            _currentState = _currentState + 1
            state = Deserialize(_stateList.Item(_currentState))
            retval = True
        End If
        ' Re-do offcourse
        If retval AndAlso _currentState = _stateList.Count - 1 Then
            RemoveLast()
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Removes last state from history
    ''' </summary>
    Public Sub RemoveLast()
        ' Removes the entry at the current index, which is the last one whenever no redo is
        ' pending, then steps down one.
        If _stateList.Count > 0 AndAlso _currentState >= 0 Then
            _stateList.RemoveAt(_currentState)
            _idlist.RemoveAt(_currentState)
            _currentState = _currentState - 1
        End If
    End Sub

    ''' <summary>
    ''' Serialize UndoState to an object
    ''' </summary>
    Private Function Serialize(ByVal state As UndoState) As Object
        ' BinaryFormatter writes the whole object graph reachable from the state, so every run it
        ' references must be serializable or this call throws.
        Dim formatter As New BinaryFormatter
        Dim stream As New MemoryStream()

        formatter.Serialize(stream, state)
        Return stream
    End Function

    ''' <summary>
    ''' De-serialize object to an UndoState
    ''' </summary>
    Private Function Deserialize(ByVal stream As Object) As UndoState
        Dim retval As UndoState
        Dim formatter As New BinaryFormatter
        Dim file As MemoryStream = CType(stream, MemoryStream)

        ' Serialize leaves the position at the end; rewinding lets the same stream be read
        ' repeatedly, each read yielding a new UndoState.
        file.Position = 0
        retval = CType(formatter.Deserialize(file), UndoState)

        Return retval
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes every stored stream, then sets both lists to Nothing, so any later use of the
        ' handler fails.
        For Each state As MemoryStream In _stateList
            state.Dispose()
        Next
        _stateList = Nothing
        _idlist = Nothing
    End Sub
End Class

''' <summary>
''' Class containing undo history state
''' </summary>
<Serializable()> _
Public Class UndoState : Implements IDisposable
    Public Const XML_TYPE_UNDO_STATE As String = "UndoState"
    Public Const XML_VERSION As String = "Version"
    Const _FILE_VERSION As String = "1"

    Private _filename As String
    Private _description As String
    Private _runs As ArrayList
    Private _currentRun As Run
    Private _id As String

    ''' <summary>
    ''' Captures the file name, description, current run and runs; UndoHandler.Add serializes the
    ''' state at once, fixing it at that moment.
    ''' </summary>
    Public Sub New(ByVal id As String, ByVal runCollection As RunCollection)
        _id = id
        _filename = runCollection.FileName
        _description = runCollection.Description
        _currentRun = runCollection.CurrentRun
        _runs = runCollection.GetRuns
    End Sub

    Public Sub New(ByVal undoStateNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm)
        ' Reads the Name attribute written by SaveXML and rebuilds the run collection from the
        ' first child element.
        _id = undoStateNode.GetAttribute("Name")
        Dim state As New RunCollection(CType(undoStateNode.FirstChild, System.Xml.XmlElement), progressForm)
        _filename = state.FileName
        _description = state.Description
        _currentRun = state.CurrentRun
        _runs = state.GetRuns
    End Sub

    ''' <summary>
    ''' Get current state
    ''' </summary>
    Public ReadOnly Property GetState() As RunCollection
        Get
            ' Each read builds a new RunCollection from the stored fields and then restores which
            ' run is current.
            Dim runCollection As New RunCollection(_filename, _description, _runs)
            runCollection.SetCurrentRun = _currentRun
            Return runCollection
        End Get
    End Property

    ''' <summary>
    ''' Get state Id
    ''' </summary>
    ''' <returns>a string containing the Id for this UndoState</returns>
    Public ReadOnly Property Id() As String
        Get
            Return _id
        End Get
    End Property

    Public Sub SaveXML(ByVal parentNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm)

        Dim stateXML As System.Xml.XmlElement
        Dim myElement As System.Xml.XmlElement

        myElement = parentNode.OwnerDocument.CreateElement(XML_TYPE_UNDO_STATE)
        parentNode.AppendChild(myElement)

        myElement.SetAttribute(XML_VERSION, _FILE_VERSION)
        myElement.SetAttribute("Name", _id)
        ' The run collection element is the only child appended, so the XML constructor finds it
        ' through FirstChild.
        stateXML = GetState.CreateRunCollectionElement(parentNode.OwnerDocument, False, progressForm)
        myElement.AppendChild(stateXML)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _currentRun Is Nothing Then _currentRun.Dispose()
        For Each run As Run In _runs
            run.Dispose()
        Next
    End Sub
End Class
