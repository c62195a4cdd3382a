Imports ZedGraph
Imports System.Xml

Partial Friend Class MainForm
    Inherits Form
    Implements IMainGUI

#Region " Methods "

    ''' <summary>
    ''' Puts the shared evaluation tool menu items at the top of the miniature context menu, with
    ''' one separator below them, and sets each item's Enabled state. The list is reversed before
    ''' the loop and reversed again after it, so the shared list ends in its starting order. Every
    ''' item is inserted at index 0, so the first one inserted lands lowest. Items are skipped if
    ''' their text is "Summary" or if the menu already holds them, so a repeat call attaches no
    ''' second Click handler.
    ''' </summary>
    Private Sub AddEvaluationItemsToContextMenu(ByVal enableMenu As Boolean)
        ' The separator goes in only once, and only when at least one new item is added.
        Dim addSeperator As Boolean = True
        Global._applicationEvalTools.MenuItems.Reverse()
        For Each evalMenuItem As MenuItem In Global._applicationEvalTools.MenuItems
            ' Items that are already present, and the "Summary" item, are not inserted, but the
            ' Enabled assignment below still applies to them.
            If (Not evalMenuItem.Text.Equals("Summary")) AndAlso (Not Me._miniaturContextMenu.MenuItems.Contains(evalMenuItem)) Then
                If addSeperator Then
                    addSeperator = False
                    ' The separator is inserted at index 0 before any tool item. Later inserts at
                    ' index 0 push it down, so it ends up under the block of tool items. With A, B
                    ' and C walked as C, B, A, the menu becomes "-", then "C, -", then "B, C, -",
                    ' then "A, B, C, -".
                    Me._miniaturContextMenu.MenuItems.Add(0, New MenuItem("-"))
                End If
                Me._miniaturContextMenu.MenuItems.Add(0, evalMenuItem)
                ' The handler finds the tool by the item's Text, so the item captions must match
                ' the names the evaluation tool registry knows.
                AddHandler evalMenuItem.Click, AddressOf OnMiniEvalItemMenuItem_Click
            End If
            evalMenuItem.Enabled = enableMenu
        Next
        Global._applicationEvalTools.MenuItems.Reverse()
    End Sub


    Private Sub _miniRemoveMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _miniRemoveMenuItem.Click
        ' Forwards to the toolbar remove button's handler, so removal from the context menu
        ' follows exactly the same path.
        _removeButton_Click(sender, e)
    End Sub

    Private Sub _miniPropertiesMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _miniPropertiesMenuItem.Click
        Try
            ' The Finally block turns the GUI back on even when the properties dialog throws.
            EnableGUI(False)
            ShowRunPropertiesDialog(Global._runCollection.CurrentRun, True)
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _sortByNameMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _sortByNameMenuItem.Click
        Try
            ' The sort applies only to the data type of the current run. A summary is sorted as
            ' part of the evaluation group, because Summary is mapped to Evaluation first.
            Dim dataType As RunCollection.DataType = Global._runCollection.GetRunType(Global._runCollection.CurrentRun)
            If dataType = RunCollection.DataType.Summary Then dataType = RunCollection.DataType.Evaluation
            Global._runCollection.Sort(RunCollection.SortType.Name, dataType)
            ' The miniatures are rebuilt after the collection has been reordered, so the list
            ' shows the new order.
            UpdateMiniatures()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _sortByTypeMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _sortByTypeMenuItem.Click
        Try
            ' This is the same Summary-to-Evaluation mapping as in the name sort; only the sort
            ' key differs.
            Dim dataType As RunCollection.DataType = Global._runCollection.GetRunType(Global._runCollection.CurrentRun)
            If dataType = RunCollection.DataType.Summary Then dataType = RunCollection.DataType.Evaluation
            Global._runCollection.Sort(RunCollection.SortType.Type, dataType)
            UpdateMiniatures()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _sortByColorMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _sortByColorMenuItem.Click
        Try
            ' This is the same Summary-to-Evaluation mapping as in the name sort; here the runs
            ' are ordered by color.
            Dim dataType As RunCollection.DataType = Global._runCollection.GetRunType(Global._runCollection.CurrentRun)
            If dataType = RunCollection.DataType.Summary Then dataType = RunCollection.DataType.Evaluation
            Global._runCollection.Sort(RunCollection.SortType.Color, dataType)
            UpdateMiniatures()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub


    Private Sub _highlightSelectedMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _highlightSelectedMenuItem.Click
        ' The dialog starts from the current run's mark color. Every selected run then gets the
        ' markColor value, and each run's miniature highlight is redrawn separately.
        Dim highlightF As New HighlightForm
        Try
            Dim markColor As Color = Global._runCollection.CurrentRun.MarkColor
            If highlightF.ShowDialog(Me, markColor) = DialogResult.OK Then
                ' Replace the selected runs color
                For Each selectedRun As Run In Me._selectedRuns.Values
                    selectedRun.MarkColor = markColor
                    UpdateMiniChartHighlight(selectedRun)
                Next
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _duplicateMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _duplicateMenuItem.Click
        Try
            EnableGUI(False)
            ' The undo point is recorded before the duplication, so undo returns to the state
            ' before the copy. If the collection refuses the copy, the RunCollectionException
            ' branch removes that point again, so no empty step is left on the stack.
            AddUndo(UNDO_DUPLICATE_ITEM & Global._runCollection.CurrentRun.DisplayName)
            Global._runCollection.DuplicateCurrentRun()
            ' After a successful duplicate the GUI is rebuilt, with False passed to Initialize, so
            ' the new copy appears.
            Initialize(False)
        Catch ex As RunCollectionException
            ' Refusals known to the collection become information messages. Any other
            ' RunCollectionException type goes to the general exception handler, and the undo
            ' point is still removed in every case.
            Select Case ex.Type
                Case RunCollectionException.RunCollectionExceptionType.ForbiddenToDuplicateRun
                    MsgBox("It is not allowed to duplicate run items.", MsgBoxStyle.Information, "TraceDrawer")
                Case RunCollectionException.RunCollectionExceptionType.ForbiddenToDuplicateFinalizedItems
                    MsgBox("It is not allowed to duplicate finalized items.", MsgBoxStyle.Information, "TraceDrawer")
                Case RunCollectionException.RunCollectionExceptionType.ForbiddenToDuplicateSummary
                    MsgBox("It is not allowed to duplicate summaries.", MsgBoxStyle.Information, "TraceDrawer")
                Case Else
                    OnException(ex)
            End Select
            RemoveLastAddUndoPoint()
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' This Click handler is attached with AddHandler in AddEvaluationItemsToContextMenu, not with
    ''' Handles. It looks up the tool by the clicked item's text and then creates an evaluation item
    ''' for the current run. The early Return statements sit inside the Try, so the Finally block
    ''' still turns the GUI back on.
    ''' </summary>
    Private Sub OnMiniEvalItemMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            EnableGUI(False)

            ' The menu caption is the only link to the tool, so the name check below fails if a
            ' caption differs from the registered tool name.
            Dim evalItemName As String = CStr(CType(sender, MenuItem).Text)
            If Not Global._applicationEvalTools.Contains(evalItemName) Then
                MsgBox("The evaluation item """ & evalItemName & """ cannot be found.", MsgBoxStyle.Information, "TraceDrawer")
                Return
            End If
            ' Evaluation items can only be built from a Run or an Overlay; any other kind of
            ' current item, for example an evaluation, is turned away with a message.
            If Not (TypeOf Global._runCollection.CurrentRun Is Overlay OrElse _
                    TypeOf Global._runCollection.CurrentRun Is Run) Then
                MsgBox("The selected data """ & Global._runCollection.CurrentRun.DisplayName _
                        & """ is not a run or an overlay.", MsgBoxStyle.Information, "TraceDrawer")
                Return
            End If
            CreateAndOpenEvaluationItem( _
                    evalItemName, _
                    Global._runCollection.CurrentRun)

        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _checkForInvalidCurveDataMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _checkForInvalidCurveDataMenuItem.Click
        Try
            ' CheckCurveForInvalidData gives back an empty string when all curves of the current
            ' run pass, and a report otherwise; that length decides which message box appears.
            Dim msg As String = CheckCurveForInvalidData(Global._runCollection.CurrentRun.Curves)
            If msg.Length > 0 Then
                MessageBox.Show(Me, msg, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Me, "Curves OK", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _viewEventsMenuItem_Click( _
                ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles _viewEventsMenuItem.Click
        Try
            ' The event dialog is opened modeless and owned by the main form, so this handler
            ' returns at once and several dialogs can be open together.
            Dim eventDialog As New CurveEventDialog()
            eventDialog.Show(Me)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads an XML file the user picks and computes an integer checksum over it with
    ''' InteractionMapExportData. The result is copied to the clipboard and shown with the file
    ''' path. Cancelling the dialog does nothing, and load or checksum errors go to OnException.
    ''' </summary>
    Private Sub _imapChecksumMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _imapChecksumMenuItem.Click
        Dim checkSum As Integer
        Dim filename As String = ""
        Try
            Dim openDialog As New OpenFileDialog
            openDialog.Title = "Open Interaction Map export xml file"
            openDialog.Multiselect = False
            If openDialog.ShowDialog() = DialogResult.OK Then
                Dim xmlDoc As New XmlDocument
                xmlDoc.Load(openDialog.FileName)
                ' The exporter is built with this fixed numeric argument before CheckSum is called
                ' on the loaded document.
                Dim expData As New InteractionMapExport.InteractionMapExportData(17732521)
                checkSum = expData.CheckSum(xmlDoc)
                Clipboard.SetText(checkSum.ToString)
                MsgBox(openDialog.FileName & vbNewLine & _
                        "Checksum: " & checkSum.ToString & " (Added to clipboard)", _
                        MsgBoxStyle.Information, "TraceDrawer")
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Help menu handler with no Handles clause, so it must be attached with AddHandler. Each
    ''' regional help item carries its file path in Tag. A missing or empty Tag does nothing, and a
    ''' path whose file does not exist gives the "Unable to open" message.
    ''' </summary>
    Private Sub OnRegionalHelpFileClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim filename As String = ""
        Try
            If TypeOf sender Is MenuItem Then
                Dim helpMenuItem As MenuItem = DirectCast(sender, MenuItem)
                ' CStr keeps a missing Tag as Nothing, which the next check catches before the
                ' path is used.
                filename = CStr(helpMenuItem.Tag)
                If Not filename Is Nothing AndAlso filename.Length > 0 Then
                    If Not OpenPdfHtmlFile(filename) Then
                        MessageBox.Show(Me, "Unable to open the file: " & filename, Me.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            End If
        Catch ex As IO.IOException
            MessageBox.Show(Me, "Unable to open the file: " & filename, Me.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As ComponentModel.Win32Exception
            MessageBox.Show(Me, "Unable to find a program to open the file: " & filename, Me.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub


#Region "Show Events handling"

    ''' <summary>
    ''' Switches event display to None. All three event handlers follow the same steps: disable the
    ''' GUI, return early if the mode is unchanged, set exactly one checked item, store the mode in
    ''' the session state, and redraw the chart unless the GUI is still being set up. An Exit Sub
    ''' inside the Try still runs the Finally block, so the GUI is always turned back on.
    ''' </summary>
    Private Sub _eventNoneMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _eventNoneMenuItem.Click
        Try
            ' Disable the GUI
            EnableGUI(False)
            ' Check if the selected item is allready checked
            If _showEventType = EventDisplayType.None Then
                Exit Sub
            End If
            ' update checked states
            _eventNoneMenuItem.Checked = True
            _eventMarkerMenuItem.Checked = False
            _eventNameMenuItem.Checked = False
            ' Update the EventDisplayType
            _showEventType = EventDisplayType.None
            ' Add the state
            Global._sessionState.AddState(_STATE_SHOW_EVENT_TYPE, _showEventType.ToString)
            ' Check if the method is used durring initiation of the GUI
            If _isInitiating Then
                Exit Sub
            End If
            ' True is passed as in every display-mode handler, so the chart is redrawn with the
            ' new event mode.
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the None handler, but switches event display to Marker.
    ''' </summary>
    Private Sub _eventMarkerMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _eventMarkerMenuItem.Click
        Try
            ' Disable the GUI
            EnableGUI(False)
            ' Check if the selected item is allready checked
            If _showEventType = EventDisplayType.Marker Then
                Exit Sub
            End If
            ' update checked states
            _eventNoneMenuItem.Checked = False
            _eventMarkerMenuItem.Checked = True
            _eventNameMenuItem.Checked = False
            ' Update the EventDisplayType
            _showEventType = EventDisplayType.Marker
            ' Add the state
            Global._sessionState.AddState(_STATE_SHOW_EVENT_TYPE, _showEventType.ToString)
            ' Check if the method is used durring initiation of the GUI
            If _isInitiating Then
                Exit Sub
            End If
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the None handler, but the mode stored is MarkerAndName, which this menu item
    ''' represents.
    ''' </summary>
    Private Sub _eventNameMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _eventNameMenuItem.Click
        Try
            ' Disable the GUI
            EnableGUI(False)
            ' Check if the selected item is allready checked
            If _showEventType = EventDisplayType.MarkerAndName Then
                Exit Sub
            End If
            ' update checked states
            _eventNoneMenuItem.Checked = False
            _eventMarkerMenuItem.Checked = False
            _eventNameMenuItem.Checked = True
            ' Update the EventDisplayType
            _showEventType = EventDisplayType.MarkerAndName
            ' Add the state
            Global._sessionState.AddState(_STATE_SHOW_EVENT_TYPE, _showEventType.ToString)
            ' Check if the method is used durring initiation of the GUI
            If _isInitiating Then
                Exit Sub
            End If
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

#End Region

#Region "Show Interval handling"

    ''' <summary>
    ''' Switches interval display to None. It follows the same steps as the event handlers but uses
    ''' the interval fields, menu items and session-state key, so event and interval modes are set
    ''' independently.
    ''' </summary>
    Private Sub _intervalNoneMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _intervalNoneMenuItem.Click
        Try
            ' Disable the GUI
            EnableGUI(False)
            ' Check if the selected item is allready checked
            If _showIntervalType = EventDisplayType.None Then
                Exit Sub
            End If
            ' update checked states
            _intervalNoneMenuItem.Checked = True
            _intervalMarkerMenuItem.Checked = False
            _intervalNameMenuItem.Checked = False
            ' Update the EventDisplayType
            _showIntervalType = EventDisplayType.None
            ' Add the state
            Global._sessionState.AddState(_STATE_SHOW_INTERVAL_TYPE, _showIntervalType.ToString)
            ' Check if the method is used durring initiation of the GUI
            If _isInitiating Then
                Exit Sub
            End If
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Interval counterpart of the event Marker handler.
    ''' </summary>
    Private Sub _intervalMarkerMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _intervalMarkerMenuItem.Click
        Try
            ' Disable the GUI
            EnableGUI(False)
            ' Check if the selected item is allready checked
            If _showIntervalType = EventDisplayType.Marker Then
                Exit Sub
            End If
            ' update checked states
            _intervalNoneMenuItem.Checked = False
            _intervalMarkerMenuItem.Checked = True
            _intervalNameMenuItem.Checked = False
            ' Update the EventDisplayType
            _showIntervalType = EventDisplayType.Marker
            ' Add the state
            Global._sessionState.AddState(_STATE_SHOW_INTERVAL_TYPE, _showIntervalType.ToString)
            ' Check if the method is used durring initiation of the GUI
            If _isInitiating Then
                Exit Sub
            End If
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Interval counterpart of the event MarkerAndName handler.
    ''' </summary>
    Private Sub _intervalNameMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _intervalNameMenuItem.Click
        Try
            ' Disable the GUI
            EnableGUI(False)
            ' Check if the selected item is allready checked
            If _showIntervalType = EventDisplayType.MarkerAndName Then
                Exit Sub
            End If
            ' update checked states
            _intervalNoneMenuItem.Checked = False
            _intervalMarkerMenuItem.Checked = False
            _intervalNameMenuItem.Checked = True
            ' Update the EventDisplayType
            _showIntervalType = EventDisplayType.MarkerAndName
            ' Add the state
            Global._sessionState.AddState(_STATE_SHOW_INTERVAL_TYPE, _showIntervalType.ToString)
            ' Check if the method is used durring initiation of the GUI
            If _isInitiating Then
                Exit Sub
            End If
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

#End Region

#Region "Legend Visibility"

    ''' <summary>
    ''' Moves the legend to the top of the chart. The four legend handlers keep exactly one of their
    ''' menu items checked by hand, write the LegendPos name to the session state, and redraw the
    ''' chart before CheckChartAndLegendVisibility runs, so that check sees the new layout.
    ''' </summary>
    Private Sub _legendTopMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _legendTopMenuItem.Click
        Try
            EnableGUI(False)
            _legendTopMenuItem.Checked = True
            _legendRightMenuItem.Checked = False
            _legendLeftMenuItem.Checked = False
            _legendBottomMenuItem.Checked = False
            Me._chart.GraphPane.Legend.Position = ZedGraph.LegendPos.Top
            ' The enum name, here "Top", is what gets stored, so whatever reads this key must
            ' parse it back into a LegendPos.
            Global._sessionState.AddState(_STATE_LEGEND_POSITION, ZedGraph.LegendPos.Top.ToString)
            Me._chart.Refresh()
            CheckChartAndLegendVisibility()
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the top handler, with the legend placed on the right.
    ''' </summary>
    Private Sub _legendRightMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _legendRightMenuItem.Click
        Try
            EnableGUI(False)
            _legendTopMenuItem.Checked = False
            _legendRightMenuItem.Checked = True
            _legendLeftMenuItem.Checked = False
            _legendBottomMenuItem.Checked = False
            Me._chart.GraphPane.Legend.Position = ZedGraph.LegendPos.Right
            Global._sessionState.AddState(_STATE_LEGEND_POSITION, ZedGraph.LegendPos.Right.ToString)
            Me._chart.Refresh()
            CheckChartAndLegendVisibility()
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the top handler, with the legend placed on the left.
    ''' </summary>
    Private Sub _legendLeftMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _legendLeftMenuItem.Click
        Try
            EnableGUI(False)
            _legendTopMenuItem.Checked = False
            _legendRightMenuItem.Checked = False
            _legendLeftMenuItem.Checked = True
            _legendBottomMenuItem.Checked = False
            Me._chart.GraphPane.Legend.Position = ZedGraph.LegendPos.Left
            Global._sessionState.AddState(_STATE_LEGEND_POSITION, ZedGraph.LegendPos.Left.ToString)
            Me._chart.Refresh()
            CheckChartAndLegendVisibility()
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the top handler, with the legend placed at the bottom.
    ''' </summary>
    Private Sub _legendBottomMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _legendBottomMenuItem.Click
        Try
            EnableGUI(False)
            _legendTopMenuItem.Checked = False
            _legendRightMenuItem.Checked = False
            _legendLeftMenuItem.Checked = False
            _legendBottomMenuItem.Checked = True
            Me._chart.GraphPane.Legend.Position = ZedGraph.LegendPos.Bottom
            Global._sessionState.AddState(_STATE_LEGEND_POSITION, ZedGraph.LegendPos.Bottom.ToString)
            Me._chart.Refresh()
            CheckChartAndLegendVisibility()
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

#End Region

    Private Sub _printMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _printMenuItem.Click
        Try
            EnableGUI(False)
            ' Printing runs with the GUI disabled, and the Finally block turns it back on even
            ' when PrintProject fails.
            PrintProject()
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _addEvaluationMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _addEvaluationMenuItem.Click
        Try
            EnableGUI(False)
            ' Same wrapper as printing: the GUI is disabled around AddEvaluationItem, and errors
            ' are passed to OnException.
            AddEvaluationItem()
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _addSimulatedDataMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _addSimulatedDataMenuItem.Click
        ' This is not a real file name. Its extension is used to ask the format registry whether a
        ' simulation reader is installed, and the same name is then handed to OpenData to produce
        ' the simulated runs.
        Dim simulationFile As String = "simulation.simulation"
        Dim runList As New ArrayList
        Try
            If Global._applicationFormats.ValidExtension(simulationFile) Then
                runList = OpenData(simulationFile)
                ' The runs from OpenData are added to the collection; if there are none, the empty
                ' list is passed on.
                AddRunListToCollection(runList)
            Else
                MsgBox("The simulation module is not installed.", MsgBoxStyle.Information, "TraceDrawer")
            End If
            ' The main menu is updated on both branches, after runs were added and after the "not
            ' installed" message.
            UpdateMainMenu()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _purgeUndoMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _purgeUndoMenuItem.Click
        Try
            EnableGUI(False)
            ' Purging cannot be undone, so it runs only after the user confirms. Afterwards the
            ' main menu is updated so it matches the emptied undo history.
            If MsgBox("All undo/redo points will be removed. Are you sure?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "TraceDrawer") = MsgBoxResult.Yes Then
                Global._runCollection.ClearUndo(False)
                UpdateMainMenu()
            End If
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Tries Help.pdf, then Help.html, then Help.htm in the Help folder under the startup path, and
    ''' opens the first one that exists. It shows "Unable to find the help file." only when none
    ''' exist. The isPdf flag records which stage was reached, so the Win32Exception handler can ask
    ''' for a PDF reader or for a browser.
    ''' </summary>
    Private Sub _helpDocumentMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _helpDocumentMenuItem.Click
        Dim helpFile As String
        Dim isPdf As Boolean
        Try
            EnableGUI(False)
            isPdf = True
            helpFile = IO.Path.Combine(Application.StartupPath, "Help\Help.pdf")
            If OpenPdfHtmlFile(helpFile) Then
                Return
            End If
            ' Both HTML variants share this flag value, because either one needs a browser.
            isPdf = False
            helpFile = IO.Path.Combine(Application.StartupPath, "Help\Help.html")
            If OpenPdfHtmlFile(helpFile) Then
                Return
            End If
            helpFile = IO.Path.Combine(Application.StartupPath, "Help\Help.htm")
            If OpenPdfHtmlFile(helpFile) Then
                Return
            End If
            MsgBox("Unable to find the help file.", MsgBoxStyle.Exclamation, "TraceDrawer")
        Catch ex As ComponentModel.Win32Exception
            If isPdf Then
                MsgBox("You need a PDF reader to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                MsgBox("You need a html browser to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            End If
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when the file does not exist. Otherwise it hands the path to the shell
    ''' with Process.Start, so the associated program opens it. Exceptions from Process.Start are
    ''' not caught here; callers catch Win32Exception to report a missing program.
    ''' </summary>
    Private Function OpenPdfHtmlFile(ByVal filename As String) As Boolean
        If IO.File.Exists(filename) Then
            OpenDocument(filename)
            Return True
        End If
        Return False
    End Function

    Private Sub _shortCutsMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _shortCutsMenuItem.Click
        Try
            EnableGUI(False)
            ' Only the PDF shortcut sheet is tried; there is no HTML fallback as with the main
            ' help file.
            If IO.File.Exists(IO.Path.Combine(Application.StartupPath, "Help\ShortCuts.pdf")) Then
                OpenDocument(IO.Path.Combine(Application.StartupPath, "Help\ShortCuts.pdf"))
                Return
            End If
            MsgBox("Unable to find the short cuts.", MsgBoxStyle.Exclamation, "TraceDrawer")
        Catch ex As ComponentModel.Win32Exception
            MsgBox("You need a PDF reader to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _aboutMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _aboutMenuItem.Click
        Dim aboutF As New AboutForm2
        Try
            EnableGUI(False)
            ' In the trial build the about form is shown with the number of days left; otherwise
            ' the plain overload is used.
            If Global._trialVersion Then
                aboutF.Show(Me, Global._daysleft)
                Return
            End If
            aboutF.Show(Me)
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _undoMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _undoMenuItem.Click
        Try
            EnableGUI(False)
            ' The undo logic lives in Undo(); this handler only disables the GUI around it and
            ' routes errors to OnException.
            Undo()
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _redoMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _redoMenuItem.Click
        Try
            EnableGUI(False)
            ' Same wrapper as undo, around Redo().
            Redo()
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _preferencesMenuItem_Click( _
                    ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles _preferencesMenuItem.Click
        Try
            EnableGUI(False)
            Dim preferencesD As New PreferencesDialog
            ' The dialog edits the shared preferences object. Only OK triggers the refresh chain
            ' below: the left panel size, the undo stack, a full Initialize, the tool GUI, the
            ' curve check panel, the miniature list and then the chart.
            If preferencesD.ShowDialog(Global._preferences) = DialogResult.OK Then
                ResizeLeftPanel()
                UpdateUndoStack()
                Initialize(False)
                UpdateToolGUI()
                PopulateCurvesCheckFlowPanel()
                UpdateMinichartList()
                RefreshChart()
                ' If the current item is an evaluation tool, its own Update runs last, so it
                ' recalculates with the new preferences after the rest of the GUI has been
                ' rebuilt.
                If TypeOf Global._runCollection.CurrentRun Is IEvaluationTool Then
                    CType(Global._runCollection.CurrentRun, IEvaluationTool).Update()
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

#End Region

End Class
