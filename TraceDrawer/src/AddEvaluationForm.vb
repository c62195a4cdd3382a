''' <summary>
''' Runs a modal picker for adding an evaluation: the user chooses an evaluation tool in the combo
''' box and a target data item in the tree. ShowDialog first calls Initialize, which fills the combo
''' box and preselects an entry. That selection fires the combo box handler, which rebuilds the tree
''' through PopulateDataTreeView. The OK handler accepts only a leaf node and sets _okClicked. After
''' the modal loop ends, ShowDialog reads the chosen tool name and run ID into its ByRef arguments
''' and saves the tool name to session state.
''' </summary>
Public Class AddEvaluationForm

  ''' <summary>
  ''' Session-state key for the last confirmed tool name. Initialize reads it and ShowDialog writes
  ''' it.
  ''' </summary>
  Private Const _EVAL_ITEM_NAME As String = "selectedEvalItemType"

  ''' <summary>
  ''' Set only by the OK handler after validation, so Cancel leaves the ByRef arguments untouched.
  ''' </summary>
  Private _okClicked As Boolean
  ''' <summary>
  ''' The run of the leaf accepted by the OK handler; Mono forgets the tree's selection once the
  ''' dialog's handle is gone.
  ''' </summary>
  Private _selectedRun As Run
  ''' <summary>
  ''' Category roots are created once per Initialize call and reused by each rebuild; the OK handler
  ''' compares against them by reference to reject a root as the target.
  ''' </summary>
  Private _evalNode, _overlayNode, _runNode As TreeNode

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call

  End Sub

#Region " Public methods"

  Public Overloads Function ShowDialog(ByVal owner As Form, _
                                       ByRef evalItemName As String, _
                                       ByRef runId As String) As DialogResult

    ' Must run before the form is shown, because the preselection here is what first populates the
    ' tree.
    Call Initialize()

    MyBase.ShowDialog(owner)

    If _okClicked = True Then

      evalItemName = _evalItemComboBox.SelectedItem.ToString
      ' Every leaf's Tag holds a Run, and OK guarantees a leaf is selected.
      runId = _selectedRun.ID

      _sessionState.AddState(_EVAL_ITEM_NAME, evalItemName)
      _sessionState.Save()
    End If

    Return (Me.DialogResult)

  End Function

#End Region

#Region " Private methods"

  Private Sub Initialize()

    Dim selectedEvalItemName As String = ""

    Dim node As TreeNode
    Dim evalItem As IEvaluationTool

    _evalNode = New TreeNode("Evaluations")
    _overlayNode = New TreeNode("Overlays")
    _runNode = New TreeNode("Runs")

    _evalItemComboBox.Sorted = True

    ' Only tools with ShowInGUI appear; the combo box is sorted, so index 0 in the fallback below
    ' is the alphabetically first name.
    For Each evalItem In _applicationEvalTools.Items
      If evalItem.ShowInGUI = True Then
        _evalItemComboBox.Items.Add(evalItem.Name)
      End If
    Next

    ' When the current run is itself an evaluation, "Summary" is preselected; if no such entry
    ' exists, nothing is selected here.
    If TypeOf _runCollection.CurrentRun Is IEvaluationTool Then
      For i As Integer = 0 To _evalItemComboBox.Items.Count - 1
        If CType(_evalItemComboBox.Items(i), String) = "Summary" Then
          _evalItemComboBox.SelectedIndex = i
          Exit For
        End If
      Next

    ElseIf (_sessionState.TryGetState(_EVAL_ITEM_NAME, selectedEvalItemName) = True) AndAlso _
            _evalItemComboBox.Items.Contains(selectedEvalItemName) Then

      _evalItemComboBox.SelectedItem = selectedEvalItemName

    Else

      _evalItemComboBox.SelectedIndex = 0

    End If

    _dataTreeView.Nodes(0).EnsureVisible()

    ' Looks for the current run among second-level nodes by reference; Exit For leaves only the
    ' inner loop.
    For Each node In _dataTreeView.Nodes
      For Each child As TreeNode In node.Nodes
        If child.Tag Is _runCollection.CurrentRun Then
          _dataTreeView.SelectedNode = child
          child.EnsureVisible()
          Exit For
        End If
      Next
    Next

  End Sub

  Private Sub PopulateDataTreeView(ByVal evalItem As IEvaluationTool)

    ' Persists across calls and across dialog sessions: True while the tree shows the
    ' Overlays/Runs layout, False while it shows the Summary layout.
    Static _currentNodeIsOverlay As Boolean

    Dim newNode, selectedNode As TreeNode
    Dim preserveSelectedNode As Boolean
    Dim run As Run

    ' Suppresses redraw while nodes are cleared and re-added.
    _dataTreeView.BeginUpdate()

    selectedNode = _dataTreeView.SelectedNode

    ' "Summary" lists only finalized evaluations; every other tool targets overlays or plain runs.
    If evalItem.Name.Equals("Summary") Then

      _dataTreeView.Nodes.Clear()
      _evalNode.Nodes.Clear()
      _dataTreeView.Nodes.Add(_evalNode)

      For Each run In _runCollection.GetRuns
        If _runCollection.GetRunType(run) = RunCollection.DataType.Evaluation AndAlso _
            CType(run, IEvaluationTool).Finalized Then

          newNode = New TreeNode(run.DisplayName)
          newNode.Tag = run
          _evalNode.Nodes.Add(newNode)
        End If
      Next

      _evalNode.ExpandAll()

      If _currentNodeIsOverlay = True Then preserveSelectedNode = True

      _currentNodeIsOverlay = False

    Else

      ' Rebuilds only when switching from the Summary layout, so moving between two non-Summary
      ' tools keeps the tree and its selection.
      If _currentNodeIsOverlay = False Then

        _dataTreeView.Nodes.Clear()

        _overlayNode.Nodes.Clear()
        _runNode.Nodes.Clear()
        _dataTreeView.Nodes.Add(_overlayNode)
        _dataTreeView.Nodes.Add(_runNode)

        For Each run In _runCollection.GetRuns
          If _runCollection.GetRunType(run) = RunCollection.DataType.Overlay Then
            newNode = New TreeNode(run.DisplayName)
            newNode.Tag = run
            _overlayNode.Nodes.Add(newNode)

          ElseIf _runCollection.GetRunType(run) = RunCollection.DataType.Run Then
            newNode = New TreeNode(run.DisplayName)
            newNode.Tag = run
            _runNode.Nodes.Add(newNode)
          End If

        Next

        _overlayNode.ExpandAll()
        _runNode.ExpandAll()

        If _currentNodeIsOverlay = False Then preserveSelectedNode = True

        _currentNodeIsOverlay = True

      End If
    End If

    ' After a layout switch the selection is cleared because the old node is gone; otherwise the
    ' earlier node is reselected.
    If preserveSelectedNode = True Then
      _dataTreeView.SelectedNode = Nothing
    Else
      _dataTreeView.SelectedNode = selectedNode
    End If

    _dataTreeView.EndUpdate()

  End Sub

#End Region

#Region " Event handlers"

  Private Sub _evalItemComboBox_SelectedIndexChanged(ByVal sender As Object, _
                                                     ByVal e As System.EventArgs) _
                                                     Handles _evalItemComboBox.SelectedIndexChanged
    Try

      ' The displayed name is the lookup key into _applicationEvalTools.
      _evalItemDescriptionLabel.Text = _
          _applicationEvalTools.Item(_evalItemComboBox.SelectedItem.ToString).ToolDescription
      PopulateDataTreeView(_applicationEvalTools.Item(_evalItemComboBox.SelectedItem.ToString))

    Catch ex As Exception
      OnException(ex)
    End Try

  End Sub

  Private Sub _cancelButton_Click(ByVal sender As System.Object, _
                                  ByVal e As System.EventArgs) Handles _cancelButton.Click
    Try
      DialogResult = System.Windows.Forms.DialogResult.Cancel
    Catch ex As Exception
      OnException(ex)
    End Try
  End Sub

  Private Sub _okButton_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles _okButton.Click

    Try
      Dim selectedNode As TreeNode = _dataTreeView.SelectedNode

      ' A missing selection or a category root keeps the dialog open and returns focus to the
      ' tree.
      If selectedNode Is Nothing OrElse selectedNode Is _runNode OrElse _
          selectedNode Is _overlayNode OrElse selectedNode Is _evalNode Then

        MsgBox("An item to apply the evaluation to must be selected.", _
               MsgBoxStyle.Information, "TraceDrawer")
        _dataTreeView.Focus()
        Exit Sub
      End If

      _okClicked = True
      _selectedRun = CType(selectedNode.Tag, Run)
      ' Assigning DialogResult ends the modal loop in ShowDialog.
      DialogResult = System.Windows.Forms.DialogResult.OK

    Catch ex As Exception
      OnException(ex)
    End Try

  End Sub

#End Region

  Private Sub _dataTreeView_DoubleClick(ByVal sender As System.Object, _
                                        ByVal e As System.EventArgs) Handles _dataTreeView.DoubleClick

    ' Double-click goes through the same validation as OK, so double-clicking a root shows the
    ' message.
    _okButton_Click(sender, e)

  End Sub
End Class
