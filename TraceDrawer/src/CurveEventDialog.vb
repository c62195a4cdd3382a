Imports System

''' <summary>
''' A dialog to show the curve events
''' </summary>
''' <remarks></remarks>
Public Class CurveEventDialog

  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  ''' <summary>
  ''' Show the dialog
  ''' </summary>
  ''' <param name="parent">Sets the owner form</param>
  ''' <remarks></remarks>
  Public Overloads Sub Show(ByVal parent As Form)
    ' PopulateDialog runs before MyBase.Show, so the grid is already bound to fresh data when it
    ' first becomes visible; each call to Show rebuilds the table from the current run.
    PopulateDialog()
    MyBase.Show(parent)
  End Sub

  ''' <summary>
  ''' Execute code to populate the dialog
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub PopulateDialog()
    Dim curve As Curve
    Dim oddRun As Boolean = True
    Dim events As CurveEvent
    ' The Time column is typed Double, so the grid sorts it numerically, while Curve and Name are
    ' plain string columns.
    Dim dt As New DataTable
    dt.Columns.Add("Curve")
    dt.Columns.Add("Time", GetType(Double))
    dt.Columns.Add("Name")
    ' Rows are added curve by curve, so all events of one curve sit next to each other;
    ' CellPainting relies on this grouping because it only compares each row with the row above.
    For Each curve In _runCollection.CurrentRun.Curves
      For Each events In curve.CurveEvents
        ' Times are rounded before they are stored, so 1.23456 with two decimals is kept as 1.23;
        ' the column Format below only affects display.
        dt.Rows.Add(curve.Name, Math.Round(events.EventTime, _preferences.NumberOfDecimals), events.Name)
      Next
    Next

    _eventDataGridView.DataSource = dt
    ' Index 1 is the Time column, matching the order of the dt.Columns.Add calls above.
    _eventDataGridView.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
    _eventDataGridView.Columns(1).DefaultCellStyle.Format = _preferences.NumberFormat
    _eventDataGridView.AutoResizeColumns()

  End Sub

  ''' <summary>
  ''' Paints the Curve column so that a name shows only on the first of several adjacent rows with
  ''' the same curve; all other columns keep default painting.
  ''' </summary>
  Private Sub _eventDataGridView_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles _eventDataGridView.CellPainting
    Try
      Static bg As Color = _eventDataGridView.RowsDefaultCellStyle.BackColor
      If e.ColumnIndex = 0 Then
        ' RowIndex -1 is the column header, which keeps its default look.
        If e.RowIndex = -1 Then
          Exit Sub
        End If

        ' Column 0 is forced to white so the grey alternating row colour does not band the grouped
        ' curve names.
        _eventDataGridView.Rows.Item(e.RowIndex).Cells(0).Style.BackColor = Color.White

        ' The first data row has no row above to compare with, so its name is always drawn.
        If e.RowIndex = 0 Then
          e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ContentForeground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
          e.Handled = True
          Exit Sub
        End If
        ' The comparison uses the row currently above, so after sorting by another column, names
        ' are only hidden where equal names happen to be adjacent.
        If CStr(e.Value) = CStr(_eventDataGridView.Rows.Item(e.RowIndex - 1).Cells(0).Value) Then
          ' ContentForeground is left out, so background and selection are drawn but the repeated
          ' name text is not.
          e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        Else
          e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.ContentBackground Or DataGridViewPaintParts.ContentForeground Or DataGridViewPaintParts.ErrorIcon Or DataGridViewPaintParts.Focus Or DataGridViewPaintParts.SelectionBackground)
        End If

        ' Marking the event handled stops the grid from drawing the cell again over the custom
        ' painting.
        e.Handled = True
      End If
    Catch exc As Exception
      ' Painting errors go to OnException rather than propagating out of the paint handler.
      OnException(exc)
    End Try
  End Sub

  Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
    Me.Close()
  End Sub
End Class
