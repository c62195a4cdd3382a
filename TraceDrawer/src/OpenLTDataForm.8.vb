Option Strict On

Imports TD.Plot
Imports TD.SandDock
Imports TD.Util
Imports System.Windows.Forms
Imports ZedGraph


Partial Public Class OpenLTDataForm
  Inherits System.Windows.Forms.Form

  Private Enum FileType
    Tabbed
    LigandTracer
    LigandTracerExport
    IMAPExport
    LigandTracer2
  End Enum

  Private Enum EventType
    System
    User
  End Enum

  Private Enum Nuclide
    None
    C11
    C14
    Cr51
    F18
    I125
    In111
    Lu177
    P32
    S35
    Custom
  End Enum

  ''' <summary>
  ''' Each curve's events are sorted by time and then reversed, so the loop handles them from the
  ''' latest to the earliest. Every event except the earliest is used to split off a piece, named
  ''' after the curve and that event. The earliest event is never split at; it only names what is
  ''' left of the original curve.
  ''' </summary>
  Private Sub _cutCurveButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _cutCurveButton.Click

    Dim firstCurve As Curve = Nothing
    Dim events As ArrayList
    Dim i As Integer

    Dim oldCurves As New ArrayList
    Dim curveEvent As CurveEvent = Nothing

    Dim curve As Curve


    Dim curveEvents As New ArrayList
    Try
      EnableGUI(False)

      For Each curve In _run.Curves

        events = curve.CurveEvents
        events.Sort(New CurveEventTimeComparer)
        events.Reverse()
        curve.RemoveGaps()

        For i = 0 To events.Count - 1


          curveEvent = DirectCast(events(i), CurveEvent)

          ' The last index holds the earliest event, so it is skipped here. curveEvent still holds
          ' that event after the loop, and it is used for the rename below.
          If (i < events.Count - 1) Then

            curve.SplitReverse(curveEvent.EventTime, firstCurve, curve.Name & "-" & curveEvent.Name, False)
            firstCurve.RemoveGaps()
            oldCurves.Add(firstCurve)

          End If


        Next
        ' Example: a curve A with events e1, e2 and e3 at times 10, 20 and 30 is split at 30 and
        ' then at 20. The pieces are named A-e3 and A-e2, and the remaining curve becomes A-e1.
        If events.Count > 0 Then curve.Name = curve.Name & "-" & curveEvent.Name
        curve.RemoveGaps()
        oldCurves.Add(curve)
      Next

      ' Pieces were added latest first, followed by the remainder. Reversing the whole list puts
      ' each curve's pieces earliest first, and it also reverses the order of the original curves.
      oldCurves.Reverse()
      _run.RemoveAllCurves()
      _run.AddCurves(oldCurves)
      PopulateCurvesListView()


      ' The new curve set gets the zero-start offsets the checkboxes call for before the chart is
      ' redrawn.
      _xZeroCheckBox_CheckedChanged(Me, New EventArgs)
      UpdateChart(True)
      _chart.GraphPane.AxisChange()
      _chart.Refresh()

    Catch e1 As Exception
      OnException(e1)
    Finally
      EnableGUI(True)
    End Try
  End Sub



  ''' <summary>
  ''' Both checkboxes share this handler. Offsets on both axes are cleared first, so unticking a box
  ''' restores the original positions and repeated events never stack offsets.
  ''' </summary>
  Private Sub _xZeroCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _yZeroCheckBox.CheckedChanged, _xZeroCheckBox.CheckedChanged
    Try
      _run.ClearAllCurveOffsets(True, True)
      If _xZeroCheckBox.Checked Then
        _run.SetOffsetAllCurvesZeroStartX()
      End If
      If _yZeroCheckBox.Checked Then
        _run.SetOffsetAllCurvesZeroStartY()
      End If

      _chart.GraphPane.AxisChange()

      _chart.Refresh()
    Catch ex As Exception
      OnException(ex)
    End Try


  End Sub
End Class
