#Region "Imports"

Imports Microsoft.Win32
Imports System
Imports System.Collections
Imports System.Drawing
Imports System.Resources
Imports System.Windows.Forms
Imports System.IO
Imports ZedGraph
Imports SourceGrid2
Imports System.Xml.Serialization

#End Region

Partial Friend Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI

#Region "Fields"

    '--fields for the miniature chart--

    Private WithEvents _miniChart As MiniatureChart

    '--fields for the cursor labels containing the current cursor position--

    Private WithEvents _cursor1FeedbackControl As Control
    ''' <summary>
    ''' The two cursor feedback controls show the current position of the first and second cursor,
    ''' so each cursor has its own label.
    ''' </summary>
    Private WithEvents _cursor2FeedbackControl As Control

    '--menu items of the chart--

    Private WithEvents _zoomToExtentsMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' These context menu items belong to the chart and are declared WithEvents, so their Click
    ''' handlers are bound through Handles clauses instead of AddHandler.
    ''' </summary>
    Private WithEvents _copyChartMenuItem As ToolStripMenuItem
    Private WithEvents _textExportChartMenuItem As ToolStripMenuItem
    Private WithEvents _axisModificationMenuItem As ToolStripMenuItem
    Private WithEvents _fontModificationMenuItem As ToolStripMenuItem
    Private WithEvents _textBoxAddMenuItem As ToolStripMenuItem
    Private WithEvents _textBoxRemoveMenuItem As ToolStripMenuItem
    Private WithEvents _arrowAddMenuItem As ToolStripMenuItem
    Private WithEvents _arrowRemoveMenuItem As ToolStripMenuItem
    ' The chart's own "hide selected" item; _hideSelectedMenuItem belongs to the curve list's ContextMenu
    Private WithEvents _hideSelectedChartMenuItem As ToolStripMenuItem

    '--fields related to the Chart as graphical object

    Private _pictureItem As ImageObj
    ''' <summary>
    ''' These tables hold the text boxes and arrows added to the chart; the add and remove menu
    ''' items above work on them.
    ''' </summary>
    Private _textItems As Hashtable
    Private _arrowItems As Hashtable
    Private _addArrowItem As ArrowObj           'contains the current selected arrow
    Private _addTextItem As TextObj             'contains the current selected text item
    Private _isStarting As Boolean = True       'Field used to control the selection of '(New)'
    Private _moveCursorsToPoint As Boolean = False      'Field used to know if a cursor has to move to a distinct point on the current curve
    Private _moveCursorsToNumberFormat As Boolean = False 'Field that controls whether numbers need to be formatted as a duration
    Private _clickedPoint As PointF = New PointF  'Contains the clicked point in the user coordinate system
    Private _isDragCurve As Boolean = False               'Boolean flag used to store whether a curve needs to be dragged
    Private _isDragCursor As Boolean = False              'Boolean flag used to store whether a cursor needs to be dragged
    Private _isDragobject As Boolean = False              'Flag used to control dragging objects
    Private _isArrow As Boolean = False                   'Flag used to control dragging arrows
    Private _isArrowStart As Boolean = False              'Flag used to control moving of arrowstarts
    Private _isArrowEnd As Boolean = False                'Flag used to control moving of arrowends

    ''' <summary>
    ''' The public constructors clear this flag as their last step, so it stays True during
    ''' InitializeComponent and Initialize, and also if a file load throws before the flag is reset.
    ''' </summary>
    Private _isInitiating As Boolean = True             'flag used to control whether the application is starting.

#End Region

#Region "Construction and initialization"

    ''' <summary>
    ''' Both public constructors chain to this one, so the designer layout always exists before they
    ''' set bounds or load data. AutoScaleMode is set to None before InitializeComponent so the
    ''' designer sizes are used as they stand and not rescaled for the system font or DPI.
    ''' </summary>
    Private Sub New()
        'necessary to support the GUI design
        AutoScaleMode = Windows.Forms.AutoScaleMode.None
        'method that is needed for the GUI design
        InitializeComponent()
        'must be set at the startup, although it's always best to set the zoomallowed at the end of an operation such as addingcurves etc.
        _isZoomAllowed = True
    End Sub

    ''' <summary>
    ''' Places the form inside the given screen's working area, offset by _SCROLL_MARGIN and 20
    ''' pixels smaller than that area, and then maximizes it, so these bounds only show once the
    ''' user restores the window.
    ''' </summary>
    Public Sub New(ByVal screen As Screen)
        Me.New()
        Me.Top = screen.WorkingArea.Top + _SCROLL_MARGIN
        Me.Left = screen.WorkingArea.Left + _SCROLL_MARGIN
        Me.Width = screen.WorkingArea.Width - 20
        Me.Height = screen.WorkingArea.Height - 20
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        ' Initialize runs while _isInitiating is still True, and the flag is cleared only after it
        ' returns, so code that checks the flag can tell start-up work from later user actions.
        Initialize(True)
        _isInitiating = False
    End Sub

    ''' <summary>
    ''' The file is loaded before Initialize(True) runs, which is the reverse of the screen-only
    ''' constructor's order.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal screen As Screen)
        Me.New()
        Try
            Me.Top = screen.WorkingArea.Top + _SCROLL_MARGIN
            Me.Left = screen.WorkingArea.Left + _SCROLL_MARGIN
            Me.Width = screen.WorkingArea.Width - 20
            Me.Height = screen.WorkingArea.Height - 20
            Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
            ' The extension is upper-cased before the compare, so "trace.ltv" and "trace.Ltv" both
            ' give ".LTV" and go to OpenFileWithProgressForm. Any other extension, or a name with
            ' no extension, is tried as a run file instead.
            Try
                If Path.GetExtension(fileName).ToUpper.Equals(".LTV") Then
                    Me.OpenFileWithProgressForm(fileName)
                Else
                    ' OpenRunWithProgressForm returns False when it cannot read the file, and the user
                    ' then gets an information box naming only the file, not its folder. Initialize
                    ' still runs afterwards on an empty chart.
                    If Me.OpenRunWithProgressForm(fileName) = False Then
                        MessageBox.Show(Me, "Unknown file format for file: " & Path.GetFileName(fileName), "TraceDrawer", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                    End If
                End If
            Catch loadEx As Exception
                OnException(loadEx)
            End Try
            Me.Initialize(True)
            Me._isInitiating = False
        Catch ex As Exception
            ' Any exception from positioning or Initialize ends up here, which skips
            ' Initialize and the reset of _isInitiating for this form.
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes on disposing
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed objects are released only when disposing is True. On the finalizer path only the
        ' base class is disposed.
        If disposing Then
            ' remove the handlers of the curvecheckboxes to avoid memory leaks
            For Each c As CurveCheckBox In _curveChecks.Values
                ' Each curve checkbox is detached from this form's CurveOrderChanged handler and
                ' from the handlers removed by AddCheckboxHandlers(c, False) before it is
                ' disposed. Its Tag is cleared so it no longer holds a reference to its curve.
                RemoveHandler c.CurveOrderChanged, AddressOf OnCurveOrderChanged
                AddCheckboxHandlers(c, False)
                c.Tag = Nothing
                c.Dispose()
            Next
            ' remove the handlers of the miniatureCharts to avoid memory leaks
            For Each d As MiniatureChart In _miniatureCollection.Values
                ' The miniature charts are detached through AddMiniChartHandlers with False before
                ' disposal, in the same way as the checkboxes above.
                AddMiniChartHandlers(d, False)
                d.Dispose()
            Next

            ' components is the designer's container for non-visual parts such as the image lists,
            ' and it is only created when the designer needs it, so it is checked for Nothing
            ' first.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base Dispose is always called, whatever the value of disposing, so the window handle
        ' and child controls are released in both paths.
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
