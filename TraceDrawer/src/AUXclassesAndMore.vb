Imports System.Drawing
Imports System.Collections
Imports System.Windows.Forms

Imports System
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Environment
Imports System.Reflection


#Region " GartelorSplitter "
''' <summary>
''' Three independent helpers. A splitter paints a centred grip of six small squares along its long
''' axis, and mouse enter and leave switch it to a darker highlighted look. A session store holds
''' String, Integer, Boolean and Double values by key in a Hashtable and writes the whole object to
''' a per-user file with binary serialization. Loading reads that file back through a binder that
''' admits only the expected types. A text box removes its context menu and swallows Enter when it
''' is single-line.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(GartelorSplitter), "GartelorSplitter.bmp")> _
Public Class GartelorSplitter
    Inherits System.Windows.Forms.Splitter

#Region " Private variables "
    ''' <summary>
    ''' Set by OnMouseEnter and cleared by OnMouseLeave; OnPaint reads it to choose a black pen and
    ''' to add the two guide lines.
    ''' </summary>
    Private _highlight As Boolean
#End Region

#Region " Members that initalizes control "
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Releases the designer container before the base splitter disposes itself.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (Components Is Nothing) Then
                Components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Private Components As System.ComponentModel.IContainer
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Components = New System.ComponentModel.Container()
        '
        'GartelorSplitter
        '
        Me.Text = "GartelorSplitter"

    End Sub

#End Region

#Region " Paint Member "
    ''' <summary>
    ''' Draws on top of the base painting. Each mouse enter, mouse leave or resize invalidates the
    ''' control, so the grip is redrawn against the current size and hover state.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim pen As System.Drawing.Pen
        If _highlight Then
            pen = System.Drawing.Pens.Black
        Else
            ' Without hover the grip is only slightly darker than the background, so it stays
            ' faint.
            pen = New Pen(ControlPaint.Dark(Me.BackColor, 0.1F))
        End If

        Dim r As Rectangle
        Dim i As Integer
        ' Only the four edge docks draw a grip. Fill and None leave the base painting alone.
        Select Case Dock
            Case DockStyle.Bottom, DockStyle.Top
                ' The square size follows the splitter's thickness less 3, floored at 1 so a very
                ' thin splitter still draws something.
                i = Me.Height - 3
                If i < 1 Then i = 1
                ' The six squares are centred on the width. For example, with Width 200 and Height
                ' 8, i is 5 and x starts at 100 - 18 - 1 = 81. Each offset of 7 then gives x
                ' values of 81, 88, 95, 102, 109 and 116.
                r = New Rectangle(CInt(Me.Width / 2) - 3 * (i + 1) - 1, 1, i, i)
                e.Graphics.DrawRectangle(pen, r)
                r.Offset(r.Width + 2, 0)
                e.Graphics.DrawRectangle(pen, r)
                r.Offset(r.Width + 2, 0)
                e.Graphics.DrawRectangle(pen, r)
                r.Offset(r.Width + 2, 0)
                e.Graphics.DrawRectangle(pen, r)
                r.Offset(r.Width + 2, 0)
                e.Graphics.DrawRectangle(pen, r)
                r.Offset(r.Width + 2, 0)
                e.Graphics.DrawRectangle(pen, r)

                If Me._highlight Then
                    ' The lines run along the middle, stopping 7*(i+2) from the centre on each
                    ' side. With the example above, they run 2→51 and 149→198 at y 4.
                    e.Graphics.DrawLine(pen, 2, CInt(Me.Height / 2), CInt(Me.Width / 2) - 7 * (i + 2), CInt(Me.Height / 2))
                    e.Graphics.DrawLine(pen, CInt(Me.Width / 2) + 7 * (i + 2), CInt(Me.Height / 2), Me.Width - 2, CInt(Me.Height / 2))
                End If
            Case DockStyle.Left, DockStyle.Right
                i = Me.Width - 3
                If i < 1 Then i = 1
                ' The same layout turned on its side: the squares are stacked down the centre of
                ' the height, and their size follows the width.
                r = New Rectangle(1, CInt(Me.Height / 2) - 3 * (i + 1) - 1, i, i)
                e.Graphics.DrawRectangle(pen, r)
                r.Offset(0, r.Height + 2)
                e.Graphics.DrawRectangle(pen, r)
                r.Offset(0, r.Height + 2)
                e.Graphics.DrawRectangle(pen, r)
                r.Offset(0, r.Height + 2)
                e.Graphics.DrawRectangle(pen, r)
                r.Offset(0, r.Height + 2)
                e.Graphics.DrawRectangle(pen, r)
                r.Offset(0, r.Height + 2)
                e.Graphics.DrawRectangle(pen, r)
                If Me._highlight Then
                    e.Graphics.DrawLine(pen, CInt(Me.Width / 2), 2, CInt(Me.Width / 2), CInt(Me.Height / 2) - 7 * (i + 2))
                    e.Graphics.DrawLine(pen, CInt(Me.Width / 2), CInt(Me.Height / 2) + 7 * (i + 2), CInt(Me.Width / 2), Me.Height - 2)
                End If
        End Select
        If Not pen Is System.Drawing.Pens.Black Then pen.Dispose()
    End Sub
#End Region

#Region " Mouse Enter / Mouse Leave / OnResize "
    ''' <summary>
    ''' Invalidate queues a repaint, so the grip switches to the highlighted look at once.
    ''' </summary>
    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        Me._highlight = True
        Me.Invalidate()
    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        Me._highlight = False
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' The grip is placed from the current size, so any resize must repaint it.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        Me.Invalidate()
    End Sub
#End Region
End Class
#End Region

#Region "SessionState"
'   Purpose: To store session related stuff
<Serializable()> _
Public Class SessionState

#Region "Private variables"
    ''' <summary>
    ''' A constant is not instance data, so it is never written into the serialized file.
    ''' </summary>
    Private Const _FILENAME As String = "session.data"
    'PRIVATE VARIABLES
    Private _hash As Hashtable
#End Region

#Region "Members that initalizes control"
    ''' <summary>
    ''' Starts with an empty table. Only _hash makes up the saved state.
    ''' </summary>
    Public Sub New()
        _hash = New Hashtable()
    End Sub
#End Region

#Region "public members"
    'Add state
    Public Sub AddState(ByVal key As String, ByVal value As String)
        ' Removing first stops Hashtable.Add from throwing on a duplicate key, so the last write
        ' wins. A key holds one value, and storing an Integer under a String's key replaces it.
        If _hash.ContainsKey(key) Then _hash.Remove(key)
        _hash.Add(key, value)
    End Sub

    'Add State
    Public Sub AddState(ByVal key As String, ByVal value As Integer)
        If _hash.ContainsKey(key) Then _hash.Remove(key)
        _hash.Add(key, value)
    End Sub

    'Add State
    Public Sub AddState(ByVal key As String, ByVal value As Boolean)
        If _hash.ContainsKey(key) Then _hash.Remove(key)
        _hash.Add(key, value)
    End Sub

    'Add state
    Public Sub AddState(ByVal key As String, ByVal value As Double)
        If _hash.ContainsKey(key) Then _hash.Remove(key)
        _hash.Add(key, value)
    End Sub

    'Try Get State
    Public Function TryGetState(ByVal key As String, ByRef state As String) As Boolean
        ' Returns False, leaving state untouched, when the key is missing or holds another type.
        ' For example, a key stored as Integer 5 read through the Double overload returns False,
        ' because a boxed Integer is not a Double.
        If _hash.ContainsKey(key) = False Then Return False
        Dim obj As Object = _hash(key)
        If TypeOf obj Is String Then
            state = DirectCast(obj, String)
            Return True
        End If
        Return False
    End Function

    'Try Get State
    Public Function TryGetState(ByVal key As String, ByRef state As Integer) As Boolean
        If _hash.ContainsKey(key) = False Then Return False
        Dim obj As Object = _hash(key)
        If TypeOf obj Is Integer Then
            state = DirectCast(obj, Integer)
            Return True
        End If
        Return False
    End Function

    'Try Get Satet
    Public Function TryGetState(ByVal key As String, ByRef state As Boolean) As Boolean
        If _hash.ContainsKey(key) = False Then Return False
        Dim obj As Object = _hash(key)
        If TypeOf obj Is Boolean Then
            state = DirectCast(obj, Boolean)
            Return True
        End If
        Return False
    End Function

    'Try Get State
    Public Function TryGetState(ByVal key As String, ByRef state As Double) As Boolean
        If _hash.ContainsKey(key) = False Then Return False
        Dim obj As Object = _hash(key)
        If TypeOf obj Is Double Then
            state = DirectCast(obj, Double)
            Return True
        End If
        Return False
    End Function

    'GET STATE
    Public Function GetState(ByVal key As String, ByVal defaultvalue As String) As String
        ' Falls back to the default both when the key is absent and when it holds a value of
        ' another type.
        If _hash.ContainsKey(key) = False Then Return defaultvalue
        Dim obj As Object = _hash(key)
        If TypeOf obj Is String Then
            Return DirectCast(obj, String)
        End If
        Return defaultvalue
    End Function

    'GET STATE
    Public Function GetState(ByVal key As String, ByRef defaultValue As Integer) As Integer
        If _hash.ContainsKey(key) = False Then Return defaultValue
        Dim obj As Object = _hash(key)
        If TypeOf obj Is Integer Then
            Return CType(obj, Integer)
        End If
        Return defaultValue
    End Function

    'GET STATE
    Public Function GetState(ByVal key As String, ByRef defaultValue As Boolean) As Boolean
        If _hash.ContainsKey(key) = False Then Return defaultValue
        Dim obj As Object = _hash(key)
        If TypeOf obj Is Boolean Then
            Return CType(obj, Boolean)
        End If
        Return defaultValue
    End Function

    'GET STATE
    Public Function GetState(ByVal key As String, ByRef defaultValue As Double) As Double
        If _hash.ContainsKey(key) = False Then Return defaultValue
        Dim obj As Object = _hash(key)
        If TypeOf obj Is Double Then
            Return CType(obj, Double)
        End If
        Return defaultValue
    End Function

    'DELETE STATE
    Public Sub DeleteState(ByVal key As String)
        ' A missing key is a no-op.
        If _hash.ContainsKey(key) = False Then Return
        _hash.Remove(key)
    End Sub

    'CLEAR
    Public Sub Clear()
        ' Swaps in a fresh table rather than emptying the old one.
        _hash = New Hashtable()
    End Sub

    'SAVE
    Public Sub Save()
        SaveFile()
    End Sub

    'LOAD
    Public Function Load() As SessionState
        ' Returns a separate object and leaves this instance unchanged, so the caller must keep
        ' the returned reference.
        Return LoadFile()
    End Function
#End Region

#Region "Private members"

    'READ FORM FILE
    Private Function LoadFile() As SessionState
        Dim fileName As String = ""
        Dim fs As FileStream = Nothing

        Try
            fileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Gartelor Instruments AB\TraceDrawer")
            ' The file sits in a fixed folder under the user's application data. SaveFile builds
            ' the same path, so the two must stay in step.
            fileName = Path.Combine(fileName, _FILENAME)

            'No stored state..
            If File.Exists(fileName) = False Then Return New SessionState()

            fs = New FileStream(fileName, FileMode.Open)

            Dim formatter As New BinaryFormatter()
            ' The binder rejects any type outside the session's own set, so the file can rebuild
            ' nothing else.
            formatter.Binder = New SessionStateBinder()
            Dim state As SessionState = CType(formatter.Deserialize(fs), SessionState)

            If state Is Nothing Then Return New SessionState()

            Return state
        Catch ex As Exception
            ' Any failure, such as a corrupt file, a type the binder refuses or an I/O error, is
            ' logged. The file is then deleted, so the next start begins with empty state.
            _log.ExceptionLog(ex)
            If Not fs Is Nothing Then fs.Close()
            File.Delete(fileName)
            Return New SessionState() 'This should not fail..
        Finally
            If Not fs Is Nothing Then fs.Close()
        End Try

    End Function

    'SAVE FILE
    Private Sub SaveFile()
        Dim fs As FileStream = Nothing
        Dim fileName As String
        Try
            fileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Gartelor Instruments AB\TraceDrawer")
            ' Creating an existing directory does nothing. It is needed because FileStream will
            ' not create missing folders.
            Directory.CreateDirectory(fileName)
            fileName = Path.Combine(fileName, _FILENAME)

            'No statets to store..
            If _hash.Count < 1 AndAlso File.Exists(fileName) Then
                ' An empty table with an existing file removes the file. An empty table with no
                ' file falls through and writes a file holding an empty table.
                File.Delete(fileName)
                Exit Sub
            End If

            ' FileMode.Create truncates any earlier file, so nothing from a longer previous save
            ' remains.
            fs = New FileStream(fileName, FileMode.Create)
            Dim formatter As IFormatter = New BinaryFormatter()

            ' Serializes the whole instance, which in practice means _hash and the boxed values
            ' inside it.
            formatter.Serialize(fs, Me)

        Catch ex As Exception
            _log.ExceptionLog(ex)
        Finally
            If (Not fs Is Nothing) Then fs.Close()
        End Try
    End Sub

    'Only lets the types a session file holds be read back
    Private NotInheritable Class SessionStateBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' Matches on the type's full name only and ignores the assembly name. Any other name
        ''' throws, which LoadFile catches, and it then deletes the file.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Beyond the value types, the list covers what a Hashtable writes: its comparer and
            ' hash-provider fields, and Object arrays for its keys and values.
            Dim allowed As Type() = {GetType(SessionState), GetType(Hashtable), GetType(IComparer), GetType(IHashCodeProvider), GetType(IEqualityComparer), _
                                     GetType(String), GetType(Integer), GetType(Boolean), GetType(Double), GetType(Object())}
            For Each t As Type In allowed
                If t.FullName = typeName Then Return t
            Next
            Throw New SerializationException("Unexpected type in session file: " & typeName)
        End Function
    End Class
#End Region
End Class
#End Region

#Region "TEXTBOX"
Public Class TextBoxEx
    Inherits System.Windows.Forms.TextBox

#Region "WM"
    ''' <summary>
    ''' Windows sends this message to open a context menu on right-click or the menu key.
    ''' </summary>
    Private Const WM_CONTEXTMENU As Integer = &H7B
#End Region

#Region "private members"
    ''' <summary>
    ''' Only ever set True here, so the Enter check in OnKeyPress always applies to single-line
    ''' boxes.
    ''' </summary>
    Private _noBeep As Boolean = True
#End Region

#Region "Members that initalizes control"
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        Me.Initialize()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (Components Is Nothing) Then Components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Private Components As System.ComponentModel.IContainer

    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Components = New System.ComponentModel.Container()
    End Sub
#End Region

#Region "Members"
    Private Sub Initialize()
        ' Clears any assigned menu. WndProc also blocks the default edit menu that the native
        ' control would show.
        Me.ContextMenu = Nothing
    End Sub
#End Region


#Region "Overrides"
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Dropping the message before the base sees it means no menu ever opens.
        If m.Msg = WM_CONTEXTMENU Then Return
        MyBase.WndProc(m)
    End Sub


    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        ' Keys.Enter is 13, a carriage return. Marking it handled keeps the base control from
        ' acting on Enter in a single-line box. A multiline box lets it through, so new lines
        ' still work.
        If e.KeyChar.Equals(ChrW(CType(System.Windows.Forms.Keys.Enter, Short))) AndAlso Me._noBeep = True AndAlso Not Me.Multiline Then
            e.Handled = True
        End If
    End Sub

#End Region

End Class
#End Region
