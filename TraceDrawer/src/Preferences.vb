Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Configuration
Imports ZedGraph

''' <summary>
''' Holds per-user display and file-format settings. Construct with True for defaults only, or False
''' to overlay the saved file on them. Save writes the whole object with BinaryFormatter, so every
''' field's type must stay serializable, and renaming or retyping fields can make older files fail
''' to deserialize, which Load answers by deleting the file.
''' </summary>
<Serializable()> _
Public Class Preferences
	Implements System.ICloneable

#Region "Fields"
	<NonSerialized()> Private Const _xmlSerialization As Boolean = False
	Private _highlightCheckColor As Color = Color.FromName("controldark")
    Private _selectedCheckColor As Color = System.Drawing.Color.LightBlue
    Private _numberOfDecimals As Integer = 2
    Private _miniatureWidth As Integer = 150
    Private _miniatureHeight As Integer = 100
    Private _advancedLTOpen As Boolean = False
    Private _maximizedOpenDialog As Boolean = False
    Private _SOAPFileFormat As Boolean = False
    Private _encryptData As Boolean = True
    ''' <summary>
    ''' The default logo path is built from the executable's folder, not the working directory.
    ''' Its parts are combined one by one, so it holds the system's separator: the image loaders
    ''' (Image.FromFile, New Bitmap) pass it to GDI+, which does not map backslashes under Mono.
    ''' </summary>
    Private _printLogo As String = System.IO.Path.Combine(Application.StartupPath, "ApplicationData", "logo.bmp")
    Private _addRunNameToCurve As Boolean = False
    ''' <summary>
    ''' Has no initializer; the private constructor sets it from the application settings.
    ''' </summary>
    Private _undoStackSize As Integer
    Private _chartFonts As ChartFontInfo
    Private _showRightTopAxis As Boolean = True
    Private _chartAxisInfo As ChartAxisInfo
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Builds the defaults that both the public constructor and deserialized copies start from.
    ''' </summary>
    Private Sub New()
        Dim undoStackSize As String = ConfigurationManager.AppSettings("undoStackSize")
        ' Only "0" and "1" are taken as given; a missing key or any other value, e.g. "5", yields
        ' 2. A loaded file later replaces this value.
        Select Case undoStackSize
            Case Nothing
                _undoStackSize = 2
            Case "0"
                _undoStackSize = 0
            Case "1"
                _undoStackSize = 1
            Case Else
                _undoStackSize = 2
        End Select

        ' A temporary control supplies ZedGraph's default pane fonts, with font scaling turned
        ' off, as the starting font set.
        Dim zedGraphControl As New ZedGraphControl
        zedGraphControl.GraphPane.IsFontsScaled = False
        _chartFonts = New ChartFontInfo(zedGraphControl.GraphPane)
        zedGraphControl.Dispose()
        _chartAxisInfo = New ChartAxisInfo
    End Sub

    Public Sub New(ByVal defaultValues As Boolean)
        Me.New()
        ' With False, values from the saved file replace the defaults; if there is no file they
        ' stay.
        If Not defaultValues Then
            Load()
        End If
    End Sub

    ''' <summary>
    ''' Makes a copy by serializing to memory and reading it back, so it needs the same serializable
    ''' types as Save; any failure is rethrown wrapped, with the original as InnerException.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim memory As MemoryStream = Nothing
        Try
            memory = New MemoryStream
            Dim binary As New BinaryFormatter
            binary.Serialize(memory, Me)
            ' Rewinds so Deserialize reads from the start of what was just written.
            memory.Position = 0
            Return CType(binary.Deserialize(memory), Preferences)
        Catch ex As Exception
            Throw New Exception("Failed to clone preferences.", ex)
        Finally
            memory.Close()
            memory = Nothing
        End Try
    End Function
#End Region

#Region "Properties"
    Public Property ChartAxisInfo() As ChartAxisInfo
        Get
            Return _chartAxisInfo
        End Get
        Set(ByVal Value As ChartAxisInfo)
            ' Stores the given instance and resets it: both axes unlocked and ranged 0 to 1, so
            ' the stored axis settings never keep a locked scale or an earlier range.
            _chartAxisInfo = Value
            _chartAxisInfo.XAxisInfo.LockScale = False
            _chartAxisInfo.YAxisInfo.LockScale = False
            _chartAxisInfo.XAxisInfo.AxisMin = 0
            _chartAxisInfo.XAxisInfo.AxisMax = 1
            _chartAxisInfo.YAxisInfo.AxisMin = 0
            _chartAxisInfo.YAxisInfo.AxisMax = 1
        End Set
    End Property

    Public Property ShowRightTopAxis() As Boolean
        Get
            Return _showRightTopAxis
        End Get
        Set(ByVal Value As Boolean)
            _showRightTopAxis = Value
        End Set
    End Property

    Public ReadOnly Property ChartAxisInfoClone() As ChartAxisInfo
        Get
            ' Load takes this and ChartFontInfoClone rather than the plain properties.
            Return CType(_chartAxisInfo.Clone, ChartAxisInfo)
        End Get
    End Property

    Public Property ChartFontInfo() As ChartFontInfo
        Get
            Return _chartFonts
        End Get
        Set(ByVal Value As ChartFontInfo)
            _chartFonts = Value
        End Set
    End Property

    Public ReadOnly Property ChartFontInfoClone() As ChartFontInfo
        Get
            Return CType(_chartFonts.Clone, ChartFontInfo)
        End Get
    End Property

    Public Property PrintLogo() As String
        Get
            Return _printLogo
        End Get
        Set(ByVal Value As String)
            _printLogo = Value
        End Set
    End Property

    Public Property AddRunNameToCurves() As Boolean
        Get
            Return _addRunNameToCurve
        End Get
        Set(ByVal value As Boolean)
            _addRunNameToCurve = value
        End Set
    End Property

    Public Property UndoStackSize() As Integer
        Get
            Return _undoStackSize
        End Get
        Set(ByVal value As Integer)
            _undoStackSize = value
        End Set
    End Property

    Public Property HighlightCheckColor() As Color
        Get
            Return _highlightCheckColor
        End Get
        Set(ByVal value As Color)
            _highlightCheckColor = value
        End Set
    End Property

    Public Property SelectedColor() As Color
        Get
            Return _selectedCheckColor
        End Get
        Set(ByVal value As Color)
            _selectedCheckColor = value
        End Set
    End Property

    Public Property MiniatureHeight() As Integer
        Get
            Return _miniatureHeight
        End Get
        Set(ByVal Value As Integer)
            _miniatureHeight = Value
        End Set
    End Property

    Public Property MiniatureWidth() As Integer
        Get
            Return _miniatureWidth
        End Get
        Set(ByVal Value As Integer)
            _miniatureWidth = Value
        End Set
    End Property

    Public ReadOnly Property NumberFormat() As String
        Get
            ' Pads "0." with zeros to 2 + decimals characters: 2 gives "0.00", 0 gives "0.", and
            ' -1 also gives "0." because the width is below the length; -3 makes the width
            ' negative and PadRight throws ArgumentOutOfRangeException.
            Return "0.".PadRight(2 + _numberOfDecimals, "0"c)
        End Get
    End Property

    Public ReadOnly Property NumberFormatScientific() As String
        Get
            ' Appends an exponent pattern, e.g. "0.00e0" for two decimals.
            Return NumberFormat & "e0"
        End Get
    End Property

    Public Property NumberOfDecimals() As Integer
        Get
            Return _numberOfDecimals
        End Get
        Set(ByVal Value As Integer)
            _numberOfDecimals = Value
        End Set
    End Property

    Public Property AdvancedLTOpenDialog() As Boolean
        Get
            ' Reads True only when _factoryMode is also True; since Load copies through this
            ' getter, a saved True becomes False whenever _factoryMode is False in the saved
            ' object.
            Return _advancedLTOpen AndAlso _factoryMode
        End Get
        Set(ByVal Value As Boolean)
            _advancedLTOpen = Value
        End Set
    End Property

    Public Property MaximizedOpenDialog() As Boolean
        Get
            Return _maximizedOpenDialog
        End Get
        Set(ByVal Value As Boolean)
            _maximizedOpenDialog = Value
        End Set
    End Property

    Public Property SOAPFileFormat() As Boolean
        Get
            Return _SOAPFileFormat
        End Get
        Set(ByVal value As Boolean)
            _SOAPFileFormat = value
        End Set
    End Property

    Public Property EncryptedFileFormat() As Boolean
        Get
            Return _encryptData
        End Get
        Set(ByVal value As Boolean)
            _encryptData = value
        End Set
    End Property
#End Region

#Region "Subs And Functions"
    ''' <summary>
    ''' Writes the whole object to a fixed file in the user's application-data folder; errors reach
    ''' the caller.
    ''' </summary>
    Public Sub Save()
        Dim binary As BinaryFormatter
        Dim preferencesFile As String = Nothing
        Dim preferencesFileStream As FileStream = Nothing
        Try
            preferencesFile = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Gartelor Instruments AB\TraceDrawer")
            ' Creates the folder if missing; an existing folder is left as it is.
            IO.Directory.CreateDirectory(preferencesFile)
            preferencesFile = IO.Path.Combine(preferencesFile, "TraceDrawer.preferences")
            ' FileMode.Create replaces any earlier preferences file.
            preferencesFileStream = New FileStream(preferencesFile, FileMode.Create)
            binary = New BinaryFormatter
            binary.Serialize(preferencesFileStream, Me)
            ' Dirty flags are cleared only after Serialize has succeeded, so a failed save leaves
            ' them set.
            _chartAxisInfo.IsDirty = False
            _chartFonts.IsDirty = False
        Catch ex As Exception
            ' Rethrows with the original stack, after the Finally closes the stream.
            Throw
        Finally
            If preferencesFileStream IsNot Nothing Then
                preferencesFileStream.Close()
                preferencesFileStream = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the file Save writes and copies each value into this instance, keeping the constructor
    ''' defaults when no file exists.
    ''' </summary>
    Private Sub Load()
        Dim preferencesFile As String = Nothing
        Dim preferencesFileStream As FileStream = Nothing
        Try
            preferencesFile = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Gartelor Instruments AB\TraceDrawer")
            preferencesFile = IO.Path.Combine(preferencesFile, "TraceDrawer.preferences")
            If Not IO.File.Exists(preferencesFile) Then
                Return
            End If
            ' FileMode.Open requires the file to exist, which the check above ensures.
            preferencesFileStream = New FileStream(preferencesFile, FileMode.Open)
            Dim binary As New BinaryFormatter
            Dim preferences As Preferences
            preferences = CType(binary.Deserialize(preferencesFileStream), Preferences)
            ' Values are copied field by field into this instance, since a constructor cannot
            ' replace itself with the deserialized object.
            Me._highlightCheckColor = preferences.HighlightCheckColor
            Me._selectedCheckColor = preferences.SelectedColor
            Me._miniatureHeight = preferences.MiniatureHeight
            Me._miniatureWidth = preferences.MiniatureWidth
            Me._numberOfDecimals = preferences.NumberOfDecimals
            Me._SOAPFileFormat = preferences.SOAPFileFormat
            Me._encryptData = preferences.EncryptedFileFormat
            Me._printLogo = preferences.PrintLogo
            Me._addRunNameToCurve = preferences.AddRunNameToCurves
            Me._undoStackSize = preferences.UndoStackSize
            Me._advancedLTOpen = preferences.AdvancedLTOpenDialog
            Me._maximizedOpenDialog = preferences.MaximizedOpenDialog
            Me._showRightTopAxis = preferences.ShowRightTopAxis
            ' Font and axis settings come in through the Clone-based properties, then their dirty
            ' flags are cleared so freshly loaded settings count as unchanged.
            Me._chartFonts = preferences.ChartFontInfoClone
            Me._chartAxisInfo = preferences.ChartAxisInfoClone
            Me._chartAxisInfo.IsDirty = False
            Me._chartFonts.IsDirty = False
        Catch ex As Exception
            If preferencesFileStream IsNot Nothing Then
                preferencesFileStream.Close()
                IO.File.Delete(preferencesFile)
            End If
        Finally
            If preferencesFileStream IsNot Nothing Then
                preferencesFileStream.Close()
                preferencesFileStream = Nothing
            End If
        End Try
    End Sub
#End Region

End Class
