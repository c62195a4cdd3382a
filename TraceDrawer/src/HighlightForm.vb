''' <summary>
''' Lets the user pick a highlight color from an empty entry followed by the default palette,
''' drawing each entry as a swatch and its name. ShowDialog fills the list, preselects the entry
''' matching the given color, and shows the form modally. The button handlers set DialogResult,
''' which closes the form. The chosen color is written back through the ByRef argument only on OK.
''' </summary>
Public Class HighlightForm

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Function ShowDialog(ByVal parent As Form, ByRef newColor As Color) As DialogResult
        Dim colors As New List(Of Color)
        ' The empty color comes first so the list can offer no highlight, which the draw handler
        ' labels None.
        colors.Add(Color.Empty)
        colors.AddRange(ColorRotator.GetDefaultColors)
        _colorComboBox.DataSource = colors

        ' Falls back to index 0, the empty entry, when no item matches; matching compares ARGB
        ' values, so named and unnamed colors with equal values match.
        Dim selIndex As Integer = 0
        For i As Integer = 0 To _colorComboBox.Items.Count - 1
            If (DirectCast(_colorComboBox.Items(i), Color).ToArgb.Equals(newColor.ToArgb)) Then
                selIndex = i
                Exit For
            End If
        Next

        _colorComboBox.SelectedIndex = selIndex

        MyBase.ShowDialog(parent)
        ' On Cancel newColor is left untouched, so the caller keeps its previous color.
        If (Me.DialogResult = Windows.Forms.DialogResult.OK) Then
            newColor = DirectCast(_colorComboBox.SelectedItem, Color)
        End If
        Return Me.DialogResult
    End Function


    Private Sub _colorComboBox_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs) Handles _colorComboBox.DrawItem
        Try
            e.DrawBackground()

            ' Index is -1 when there is no item to draw, so only the background and focus are
            ' painted.
            If (e.Index >= 0) Then
                Dim itemColor As Color = CType(_colorComboBox.Items.Item(e.Index), Color)
                ' Draw the ComboBox item.
                Using brush As New SolidBrush(itemColor)
                    Dim colorRectangle As Rectangle = e.Bounds
                    ' The swatch is a 14x14 square at the item's top-left, and the text starts 15
                    ' pixels to the right of it.
                    colorRectangle.Height = 14
                    colorRectangle.Width = 14
                    e.Graphics.FillRectangle(brush, colorRectangle)
                    Dim textBounds As Rectangle = e.Bounds
                    textBounds.Offset(15, 0)
                    ' Color.Empty has alpha 0, so its swatch fills transparent and the name text
                    ' is what identifies it.
                    If (itemColor = Color.Empty) Then
                        ' Draw string with black brush - same as ForeColor
                        e.Graphics.DrawString("None", e.Font, Brushes.Black, textBounds)
                    Else
                        ' Draw string with black brush - same as ForeColor
                        e.Graphics.DrawString(itemColor.Name, e.Font, Brushes.Black, textBounds)
                    End If

                End Using


            End If

            e.DrawFocusRectangle()
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    Private Sub _cancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        Try
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub


    Private Sub _okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Try
            ' Setting DialogResult on a modal form closes it and ends the MyBase.ShowDialog call.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub
End Class
