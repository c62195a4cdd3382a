Imports SourceGrid2
Imports TraceDrawer.Entities
Imports System.ComponentModel
Imports System.IO
Imports ZedGraph
Imports System.Runtime.InteropServices
Imports System.Resources

Partial Friend Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI

    Private Sub UpdateUndoStack()
        ' Only the sizes 0 and 1 change anything here: 0 calls ClearUndo(False), 1 calls
        ' ClearUndo(True), and any larger size leaves the undo history as it is.
        Select Case _preferences.UndoStackSize
            Case 0
                _runCollection.ClearUndo(False)
            Case 1
                _runCollection.ClearUndo(True)
        End Select
    End Sub

    Private Sub _licenseKeyMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _licenseKeyMenuItem.Click
        Try
            EnableGUI(True)
            Dim l As New LicenseForm
            ' The license dialog is only offered when the project holds no runs. A loaded project
            ' only gets the information message.
            If _runCollection.Count > 0 Then
                MsgBox("To enable a license key change, create a new empty project.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                If (l.ShowDialog(GetLicenseString)) = System.Windows.Forms.DialogResult.OK Then
                    'Update eval tool menu       
                    AddFactoryTools()
                    ' After a license change the factory tools are rebuilt, so the old application
                    ' evaluation items are taken off the miniature context menu and their click
                    ' handlers detached. FindAllOpenAndEvaluateItems then repopulates them, and no
                    ' item ends up with duplicate handlers.
                    For Each m As MenuItem In _applicationEvalTools.MenuItems
                        ' Mono's Remove throws for an item the menu does not hold, where .NET ignores it.
                        If _miniaturContextMenu.MenuItems.Contains(m) Then _miniaturContextMenu.MenuItems.Remove(m)
                        RemoveHandler m.Click, AddressOf OnMiniEvalItemMenuItem_Click
                    Next
                    FindAllOpenAndEvaluateItems()
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _openMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _openMenuItem.Click
        Try
            EnableGUI(False)

            ' A False result from the dirty check aborts the open. The Finally block still
            ' re-enables the GUI.
            If Not CheckDirtyAndHandleSave() Then
                Exit Sub
            End If

            ' Show the open file dialog
            _openFileDialog.Title = "Open project"
            _openFileDialog.InitialDirectory = _workingDirectory
            _openFileDialog.FileName = ""
            _openFileDialog.CheckFileExists = True
            _openFileDialog.CheckPathExists = True
            _openFileDialog.Filter = String.Format("TraceDrawer (*.ltv)|*.ltv")

            'Makes sure file exists and is a .ltv type.
            If _openFileDialog.ShowDialog() = DialogResult.OK Then
                _workingDirectory = Path.GetDirectoryName(_openFileDialog.FileName)
                ' The extension test is case-insensitive because it compares the upper-cased
                ' extension, so "run.Ltv" is accepted and "run.txt" is rejected.
                If Not Path.GetExtension(_openFileDialog.FileName).ToUpper = ".LTV" Then
                    MsgBox("Only files of type *.LTV can be opened.", MsgBoxStyle.Information, "TraceDrawer")
                    Exit Sub
                End If
                ' Existing data is cleared and the GUI initialised before loading, so the new file
                ' replaces the project instead of being added to it.
                ResetData()
                Initialize(True)
                OpenFileWithProgressForm(_openFileDialog.FileName)
            End If

            ' This check also runs when the dialog was cancelled, so it reports the failure state
            ' held by the current collection.
            If _runCollection.FailedToOpenFile Then
                MsgBox("Failed to open the following item(s):" + ControlChars.Lf + _runCollection.FailedToOpenFileDetails, _
                MsgBoxStyle.Exclamation, "TraceDrawer")
            End If

            ' Initialize everything
            Initialize(True)

        Catch ex As RunCollectionException
            ' Both exception types produce the same critical message naming the chosen file. Other
            ' RunCollectionException types are swallowed without a message.
            If ex.Type = RunCollectionException.RunCollectionExceptionType.FailedToOpenFile Then
                ShowExceptionMessage(ex, _openFileDialog.FileName, MsgBoxStyle.Critical)
            ElseIf ex.Type = RunCollectionException.RunCollectionExceptionType.UnknownFileFormat Then
                ShowExceptionMessage(ex, _openFileDialog.FileName, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _openAndMergeMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _openAndMergeMenuItem.Click
        Dim newRunCollection As RunCollection = Nothing
        Dim fileSelected As Boolean = False

        Try
            EnableGUI(False)

            ' Show the open file dialog
            _openFileDialog.Title = "Open project"
            _openFileDialog.InitialDirectory = _workingDirectory
            _openFileDialog.FileName = ""
            _openFileDialog.CheckFileExists = True
            _openFileDialog.CheckPathExists = True
            _openFileDialog.Filter = String.Format("TraceDrawer (*.ltv)|*.ltv")

            'Makes sure file exists and is a .ltv type.
            Do While _openFileDialog.ShowDialog() = DialogResult.OK
                _workingDirectory = Path.GetDirectoryName(_openFileDialog.FileName)
                If Not Path.GetExtension(_openFileDialog.FileName).ToUpper = ".LTV" Then
                    MsgBox("Only files of type *.LTV can be opened.", MsgBoxStyle.Information, "TraceDrawer")
                Else
                    ' The comparison is an exact, case-sensitive string match against the current
                    ' project's file name.
                    If _openFileDialog.FileName.Equals(_runCollection.FileName) Then
                        MsgBox("Cannot merge file with itself.", MsgBoxStyle.Information, "TraceDrawer")
                    Else
                        fileSelected = True
                        Exit Do
                    End If
                End If
            Loop

            If fileSelected Then
                ' The merge file is loaded into a separate collection, returned through
                ' newRunCollection, so its runs can be renamed before they join the current
                ' project.
                OpenFileWithProgressForm(_openFileDialog.FileName, newRunCollection)

                ' The undo point is recorded before any run is added, so undoing restores the
                ' project as it was before the merge.
                AddUndo(UNDO_MERGE_FILE & newRunCollection.FileName)

                ' Check for doubled names
                Dim i As Integer
                Dim baseName As String
                For Each r As Run In newRunCollection.GetRuns
                    ' The suffix is always built from the original ID, so suffixes never stack.
                    ' Example: if "A" and "A(1)" already exist, the loop tries "A(1)" and then
                    ' settles on "A(2)".
                    i = 1
                    baseName = r.ID
                    Do While _runCollection.ContainsRun(r.ID)
                        r.UpdateID(String.Format("{0}({1})", baseName, i.ToString()))
                        i += 1
                    Loop
                    ' Display names are made unique separately from IDs, through the collection's
                    ' own helper.
                    r.DisplayName = _runCollection.GetUniqueDisplayname(r.DisplayName)
                    ' Add Run
                    _runCollection.AddRun(r)
                Next
            End If

            If _runCollection.FailedToOpenFile Then
                MsgBox("Failed to open the following item(s):" + ControlChars.Lf + _runCollection.FailedToOpenFileDetails, _
                MsgBoxStyle.Exclamation, "TraceDrawer")
            End If

            ' Initialize everything
            Initialize(True)

        Catch ex As RunCollectionException
            If ex.Type = RunCollectionException.RunCollectionExceptionType.FailedToOpenFile Then
                ShowExceptionMessage(ex, _openFileDialog.FileName, MsgBoxStyle.Critical)
            ElseIf ex.Type = RunCollectionException.RunCollectionExceptionType.UnknownFileFormat Then
                ShowExceptionMessage(ex, _openFileDialog.FileName, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _saveMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _saveMenuItem.Click
        Try
            EnableGUI(False)
            ' Save the project
            SaveCollection(False)
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _exitMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _exitMenuItem.Click
        Try
            ' Close raises the Closing event, where unsaved changes are checked and the close can
            ' still be cancelled.
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _exportChartMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _exportChartMenuItem.Click
        Try
            Dim f As New ExportChartForm()
            f.ShowDialog(Me, _chart)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#Region "Clipboard Metafile Helper Class"
    ' Clipboard metafile helper class - allows to put the metafile in any
    ' size on the clipboard in Windows, i.e. preserve object size when
    ' pasting it into e.g. Microsoft Word. The class uses const and Win32
    ' calls. If GDI+ ever supports the clipboard natively then this class
    ' won't be needed anymore.
    Public Class ClipboardMetafileHelper

        ''' <summary>
        ''' Win32 clipboard and enhanced-metafile functions declared for P/Invoke. Auto selects the
        ''' ANSI or Unicode entry point for the platform.
        ''' </summary>
        Declare Auto Function OpenClipboard Lib "user32.dll" (ByVal hWndNewOwner As IntPtr) As Boolean
        Declare Auto Function EmptyClipboard Lib "user32.dll" () As Boolean
        Declare Auto Function SetClipboardData Lib "user32.dll" (ByVal uFormat As Integer, ByVal hMem As IntPtr) As IntPtr
        Declare Auto Function CloseClipboard Lib "user32.dll" () As Boolean
        Declare Auto Function CopyEnhMetaFile Lib "gdi32.dll" (ByVal hemfSrc As IntPtr, ByVal hNULL As IntPtr) As IntPtr
        Declare Auto Function DeleteEnhMetaFile Lib "gdi32.dll" (ByVal hemf As IntPtr) As Boolean

        ''' <summary>
        ''' Returns True only when SetClipboardData hands back the same handle that was passed in.
        ''' Any earlier failure leaves the result False.
        ''' </summary>
        Shared Function PutEnhMetafileOnClipboard(ByVal hWnd As IntPtr, ByVal mf As Imaging.Metafile) As Boolean

            Dim bResult As Boolean = False
            Dim hEMF, hEMF2 As IntPtr
            ' GetHenhmetafile yields a native handle. A zero handle skips all clipboard work and
            ' the method returns False.
            Dim hemfClip As IntPtr = mf.GetHenhmetafile()
            ' invalid handle?
            Dim tempHandle As New IntPtr(0)
            Dim tempHandle2 As New IntPtr(0)
            If (Not hemfClip.Equals(tempHandle)) Then
                ' create a copy (otherwise you'll get an 
                ' "object is currently in use elsewhere" exception on Dispose()
                hEMF = CopyEnhMetaFile(hemfClip, tempHandle2)
                If (Not hEMF.Equals(tempHandle2)) Then
                    If OpenClipboard(hWnd) Then
                        If EmptyClipboard() Then
                            hEMF2 = SetClipboardData(14, hEMF)
                            ' 14 is the clipboard format for metafiles
                            bResult = hEMF2.Equals(hEMF)
                        End If
                        CloseClipboard()
                    End If
                    If hEMF2.Equals(tempHandle2) Then
                        DeleteEnhMetaFile(hEMF)
                    End If
                End If
                ' The handle taken from the Metafile is always deleted here, whatever the
                ' clipboard outcome. The clipboard keeps only the copy made by CopyEnhMetaFile.
                DeleteEnhMetaFile(hemfClip)
            End If
            Return (bResult)
        End Function
    End Class
#End Region

    Private Sub _saveAsMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _saveAsMenuItem.Click
        Try
            EnableGUI(False)
            ' Save the project
            SaveCollection(True)
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _newMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _newMenuItem.Click
        Try
            If CheckDirtyAndHandleSave() Then
                ResetData()

                'Initialize everything
                Initialize(True)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub MainForm_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim userPassedLicense As Boolean = True
        Dim runFinalized As Boolean = True
        Try
            ' Both flags start True and are only cleared when the current run is an
            ' IEvaluationTool. runFinalized becomes False when that tool reports Finalized, which
            ' stops Delete from removing curves. userPassedLicense becomes False for any
            ' evaluation tool, which stops F2 renaming.
            If TypeOf _runCollection.CurrentRun Is IEvaluationTool Then
                userPassedLicense = False
                If DirectCast(_runCollection.CurrentRun, IEvaluationTool).Finalized Then
                    runFinalized = False
                End If
            End If
            Select Case e.KeyData
                Case Keys.Delete
                    ' Delete on a focused miniature removes runs. Delete on a focused curve check
                    ' box removes the selected curves. Any other focused control leaves the key
                    ' unhandled.
                    If TypeOf Me.ActiveControl Is MiniatureChart Then
                        _removeButton_Click(sender, New EventArgs)
                        e.Handled = True
                    ElseIf TypeOf Me.ActiveControl Is CurveCheckBox Then
                        If runFinalized = False Then
                            Exit Sub
                        End If
                        _removeSelectedCurveMenuItem_Click(sender, New EventArgs)
                        e.Handled = True
                    End If
                Case Keys.F2
                    If TypeOf Me.ActiveControl Is CurveCheckBox Then
                        If userPassedLicense = False Then
                            Exit Sub
                        End If
                        ' The focused check box's text is passed as the name of the curve to
                        ' rename.
                        RenameCurve(Me.ActiveControl.Text)
                        e.Handled = True
                    End If
            End Select
        Catch ex As Exception
            OnException(ex)
        Finally
            _curveCheckFlowpanel.ResumeLayout()
            EnableGUI(True)
        End Try
    End Sub

    Private Sub MainForm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            ' If minimized return
            Select Case Me.WindowState
                Case FormWindowState.Minimized
                    Return
            End Select
            ' Keeps the curve list narrower than the main panel by the splitter's MinExtra.
            ' Example: main panel width 800 and curve list width 820 give a curve list width of
            ' 800 - MinExtra.
            If _curveListPanel.Width >= _mainPanel.Width Then
                _curveListPanel.Width = _mainPanel.Width - _curveListGartelorSplitter.MinExtra
            End If
            If _evaluationCollapsiblePanel.Height < _evaluationCollapsiblePanel.MinimizedHeight Then
                Dim minimizedHeight As Integer
                'Get the min height for the evalpanel
                If _evaluationCollapsiblePanel.isMinimized Then
                    minimizedHeight = _evaluationCollapsiblePanel.MinimizedHeight
                Else : minimizedHeight = _evaluationRVSplitter.MinSize
                End If
                ' A negative value is the shortfall. Subtracting it from SplitPosition moves the
                ' split by that amount. Example: height 40 against a minimum of 60 gives -20, so
                ' SplitPosition grows by 20. The taller of the run and overlay panels gives up the
                ' space.
                Dim dirty As Integer = _evaluationCollapsiblePanel.Height - minimizedHeight
                'Check if dirty value is less than 0, if so change splitterposition
                If dirty < 0 Then
                    'Decide which side of supa-splitter needs to be moved.
                    If _runCollapsiblePanel.Height > _overlayCollapsiblePanel.Height Then
                        With _runRVSplitter
                            .SplitPosition = .SplitPosition - dirty
                        End With
                    Else
                        With _evaluationRVSplitter
                            .SplitPosition = .SplitPosition - dirty
                        End With
                    End If
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub MainForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' Closing is cancelled when the dirty check returns False. Shutdown work only runs
            ' once closing is allowed.
            If Not CheckDirtyAndHandleSave() Then
                e.Cancel = True
                Exit Sub
            End If
            ApplicationShutown()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#Region "MiniatureChart events"

    'Event when a miniature is updated
    Private Sub OnMiniChart_Update(ByVal sender As Object, ByVal e As MiniChartUpdateEventArgs)
        Try
            EnableGUI(False)
            Dim m As MiniatureChart = CType(sender, MiniatureChart)
            ' Updates from miniatures of non-current runs only refresh the main menu. For the
            ' current run, the first update also resets the GUI before the overview is
            ' repopulated.
            If m.Run Is _runCollection.CurrentRun Then
                If e.FirstRun Then
                    ResetGUI()
                End If
                PopulateOverview()
            End If
            UpdateMainMenu()
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the runs between the current run and the clicked run, both ends included, to the
    ''' selection, skipping runs of another DataType. Existing entries are kept, and IDs already
    ''' present are not added twice. Example: with the current run at index 5 and the clicked run at
    ''' 2, the step is -1 and indices 5, 4, 3, 2 are visited. A clicked run of a different DataType
    ''' replaces the whole selection with that run alone.
    ''' </summary>
    Private Sub SelectRuns(ByVal clickedRun As Run)
        'Get runs between selected ID and current run.
        If clickedRun.DataType.Equals(_runCollection.CurrentRun.DataType) Then
            Dim index As Integer = _runCollection.GetRuns.IndexOf(clickedRun)
            Dim currentRunIndex As Integer = _runCollection.GetRuns.IndexOf(_runCollection.CurrentRun)
            Dim step_ As Integer = 1
            If currentRunIndex > index Then step_ = -1
            For i As Integer = currentRunIndex To index Step step_
                Dim r As Run = CType(_runCollection.GetRuns(i), Run)
                If clickedRun.DataType.Equals(r.DataType) Then
                    If Not _selectedRuns.ContainsKey(r.ID) Then
                        _selectedRuns.Add(r.ID, r)
                    End If
                End If
            Next
            'ID is from different datatype, discard all selected runs
        Else
            _selectedRuns = New Hashtable
            _selectedRuns.Add(clickedRun.ID, clickedRun)
        End If
    End Sub

    'Event when miniature is clicked
    Private Sub OnMiniChart_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            EnableGUI(False)

            _miniChart = CType(sender, MiniatureChart)
            Dim clickedRun As Run = _miniChart.Run
            Dim selectedRun As Run = Nothing

            ' Right-click keeps a multi-selection when the clicked run is already in it, so a
            ' context menu can act on the whole selection. Otherwise the clicked run becomes the
            ' only selection.
            If e.Button = Windows.Forms.MouseButtons.Right Then
                If Not _selectedRuns.ContainsKey(clickedRun.ID) Then
                    _selectedRuns = New Hashtable
                    _selectedRuns.Add(clickedRun.ID, clickedRun)
                End If
            Else
                Dim modifiers As Keys = ModifierKeys
                ' Ctrl+Shift extends the selection. Shift alone replaces it with the range. Ctrl
                ' toggles one run. No modifier selects only the clicked run. Modifier matching is
                ' exact, so Alt combinations fall through to plain selection.
                If modifiers = (Keys.Control Or Keys.Shift) Then
                    'Get runs between selected ID and current run.
                    SelectRuns(clickedRun)
                ElseIf modifiers = Keys.Shift Then
                    'Selected runs should be reset
                    _selectedRuns = New Hashtable
                    'Get runs between selected ID and current run.
                    SelectRuns(clickedRun)
                ElseIf modifiers = Keys.Control Then
                    'Check if ID has already been selected before, if so remove it.
                    If _selectedRuns.ContainsKey(clickedRun.ID) Then
                        _selectedRuns.Remove(clickedRun.ID)
                    Else
                        'Check if an ID has been selected of different type, if so remove all.
                        'Assume that all selected runs are from same type, so take the first one
                        For Each selectedRun In _selectedRuns.Values
                            Exit For
                        Next
                        If selectedRun IsNot Nothing AndAlso clickedRun.DataType.Equals(selectedRun.DataType) Then
                        Else
                            _selectedRuns = New Hashtable
                        End If
                        _selectedRuns.Add(clickedRun.ID, clickedRun)
                    End If
                Else
                    _selectedRuns = New Hashtable
                    _selectedRuns.Add(clickedRun.ID, clickedRun)
                End If
            End If

            ' Re-clicking the current run passes False and skips the GUI reset and repopulation.
            ' Switching runs passes True and rebuilds the overview and menu.
            If _runCollection.CurrentRun Is _miniChart.Run Then
                SetRunAsCurrentRun(clickedRun, False)

            Else
                ' Set the clicked run as our new current run in the run collection
                SetRunAsCurrentRun(clickedRun, True)

                ' Update GUI
                ResetGUI()
                PopulateOverview()

                UpdateMainMenu()
            End If


        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub OnMiniChart_OrderChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Reordering thumbnails rebuilds every miniature, and reordering curves rebuilds the
            ' check-box panel below.
            UpdateMiniatures()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

    Private Sub OnCurveOrderChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            UpdateCurvesCheckFlowPanel()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub



    Private Sub _toolBar_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles _toolBar.ButtonClick
        Try
            EnableGUI(False)
            ' Focus moves to the toolbar before the action runs, so it leaves whichever control
            ' held it. Each button then runs exactly one action. Select Case True matches the
            ' first case whose button is the clicked one.
            Me._toolBar.Focus()
            Select Case True
                Case e.Button Is _newToolBarButton
                    ' Toolbar buttons reuse the menu handlers. Those handlers disable and
                    ' re-enable the GUI themselves, and this Finally re-enables it again
                    ' afterwards.
                    _newMenuItem_Click(_newToolBarButton, New EventArgs())
                Case e.Button Is _openToolBarButton
                    _openMenuItem_Click(_openToolBarButton, New EventArgs())
                Case e.Button Is _saveToolBarButton
                    _saveMenuItem_Click(_saveToolBarButton, New EventArgs())
                Case e.Button Is _printToolBarButton
                    PrintProject()
                Case e.Button Is _undoToolBarButton
                    Undo()
                Case e.Button Is _redoToolBarButton
                    Redo()
                Case e.Button Is _propertiesToolBarButton
                    EnableGUI(False)
                    ShowRunPropertiesDialog(_runCollection.CurrentRun, True)
                Case e.Button Is _addEvaluationButton
                    AddEvaluationItem()
            End Select
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one line per visible curve and per value kind (NaN, positive infinity, negative
    ''' infinity), listing every offending Y index. Invisible curves are skipped, and the result is
    ''' an empty string when nothing is found. Example: a visible curve "c" with YArray {1, NaN, 2,
    ''' NaN} produces "c: NaN found at , 1, 3".
    ''' </summary>
    Public Shared Function CheckCurveForInvalidData(ByVal crvs As ArrayList) As String
        Dim output As String = ""
        For Each crv As Curve In crvs
            If crv.Visible Then
                Dim indexes As String = ""
                Dim index As Integer = -1
                ' The search starts at index + 1, beginning from 0, so each match is reported
                ' once. A match at the last element moves the start to the array length, where
                ' IndexOf returns -1 and ends the loop.
                Do
                    index = Array.IndexOf(crv.YArray, Double.NaN, index + 1)
                    If Not index = -1 Then
                        indexes &= ", " & index.ToString
                    End If
                Loop Until index = -1
                If indexes.Length > 0 Then
                    output &= String.Format("{0}: NaN found at {1}{2}" _
                    , crv.Name, indexes, Environment.NewLine)
                End If
                indexes = ""
                index = -1
                Do
                    index = Array.IndexOf(crv.YArray, Double.PositiveInfinity, index + 1)
                    If Not index = -1 Then
                        indexes &= ", " & index.ToString
                    End If
                Loop Until index = -1
                If indexes.Length > 0 Then
                    output &= String.Format("{0}: Pos INF found at {1}{2}" _
                    , crv.Name, indexes, Environment.NewLine)
                End If
                indexes = ""
                index = -1
                Do
                    index = Array.IndexOf(crv.YArray, Double.NegativeInfinity, index + 1)
                    If Not index = -1 Then
                        indexes &= ", " & index.ToString
                    End If
                Loop Until index = -1
                If indexes.Length > 0 Then
                    output &= String.Format("{0}: Neg INF found at {1}{2}" _
                    , crv.Name, indexes, Environment.NewLine)
                End If
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Each member's number is fixed explicitly, so the numbers stay the same if members are
    ''' reordered.
    ''' </summary>
    Public Enum DisplayProperty
        ChartTitle = 0
        ChartXAxis = 1
        ChartYAxis = 2
        RunDescription = 3
        CurveColor = 4
        CurveType = 5
        CurveWidth = 6
        CurveStartX = 7
        CurveStartY = 8
        CurveEndX = 9
        PointVisible = 10
        PointFill = 11
        PointType = 12
        PointSize = 13
    End Enum

    Private Enum EventDisplayType
        None = 0
        Marker = 1
        MarkerAndName = 2
    End Enum

    Public Enum GeneralTabPages
        Appearance = 0
        Modification = 1
        Scale = 2
        CurveIntervals = 3
    End Enum

    Private Enum Tool
        None = 0
        CurveExtents = 1
        CurveScale = 2
        CurveStartPoint = 3
        NormalizeCurves = 4
        CurveSplit = 5
        CurveSubtraction = 6
        CurveOffset = 7
        CurveInterval = 8
        CurveConcat = 9
        DataReduction = 10
        CutSpikes = 11
        Derivative = 12
    End Enum

    Private Enum ZedgraphLineType
        Solid = 0
        Dash = 1
        Dot = 2
        DashDot = 3
        DashDotDot = 4
    End Enum

    Private Enum ZedgraphSymbolType
        Square = 0
        Diamond = 1
        Triangle = 2
        Circle = 3
        XCross = 4
        Plus = 5
        Star = 6
        TriangleDown = 7
        HDash = 8
        VDash = 9
    End Enum
End Class
