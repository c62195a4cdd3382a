' Three checks of list and dialog behaviour run on real, shown forms. The first drives the
' in-place editor through a cancelled and then an accepted end of edit, and the end-of-editing
' handler decides which. The second sorts one column twice with the same sorter. The third opens
' the licence dialog modally with a made-up key while a timer, ticking inside the dialog's modal
' loop, steps through a small state machine: click OK, read and dismiss the message box, record
' whether the dialog is still open, then click Cancel.
Imports System.Linq
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The in-place list editor, the column sorter and the licence dialog's refusal of a made-up key.
''' </summary>
Public Class EditingListAndLicenceTests

    <Fact>
    Public Sub CancelledEditKeepsEditorAndOldText()
        ' The list and editor sit on a form that is shown, because a control's Visible reads true
        ' only while its parent is visible, and the editor's visibility is what the test checks.
        Using form As New Form()
            Dim list As New ListViewEx With {.View = View.Details, .Editable = True}
            Dim editor As New TextBox With {.Visible = False}
            list.Columns.Add("Name", 60)
            list.Columns.Add("Conc", 60)
            list.Items.Add(New ListViewItem(New String() {"A", "1"}))
            form.Controls.Add(list)
            form.Controls.Add(editor)
            form.Show()
            ' The handler cancels on "x" and otherwise appends "0", so an accepted "2" lands as
            ' "20". That shows the cell takes the handler's DisplayText, not the raw editor text.
            AddHandler list.OnSubItemEndEditing,
                Sub(sender As Object, e As SubItemEndEditingEventArgs)
                    If e.DisplayText = "x" Then e.Cancel = True Else e.DisplayText = e.DisplayText & "0"
                End Sub

            ' Edits column 1 of the first row, the "Conc" cell that starts as "1".
            list.StartEditing(editor, list.Items(0), 1)
            editor.Text = "x"
            ' False from EndEditing marks the cancelled end: the editor stays up and the cell
            ' keeps its old "1".
            Assert.False(list.EndEditing(True))
            Assert.True(editor.Visible)
            Assert.Equal("1", list.Items(0).SubItems(1).Text)

            editor.Text = "2"
            Assert.True(list.EndEditing(True))
            Assert.False(editor.Visible)
            Assert.Equal("20", list.Items(0).SubItems(1).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ColumnClickSortsNumbersAndSecondClickReverses()
        Using form As New Form()
            Dim list As New ListView With {.View = View.Details}
            list.Columns.Add("Time")
            form.Controls.Add(list)
            form.Show()
            ' Added as "100", "20", "3", which is also their text order, so an ascending result of
            ' "3", "20", "100" shows the comparison is numeric.
            For Each text As String In New String() {"100", "20", "3"}
                list.Items.Add(text)
            Next
            Dim sorter As New ListViewColumnSorter()

            sorter.SortListView(list, 0)
            Assert.Equal(New String() {"3", "20", "100"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
            ' A second call on the same column reverses the direction the sorter keeps from the
            ' first call.
            sorter.SortListView(list, 0)
            Assert.Equal(New String() {"100", "20", "3"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' OK with a made-up key shows the checker's message and leaves the dialog open and the state
    ''' the check leaves unchanged; Cancel then closes it as Cancel.
    ''' </summary>
    <Fact>
    Public Sub MadeUpKeyIsRefusedWithTheCheckersMessage()
        ' Emptied first so the final Assert.Empty shows the refused key registered no company.
        [Global]._companyIds.Clear()
        Dim message As String = Nothing
        Dim stillOpen As Boolean
        Dim dialog As New LicenseForm()
        Dim timer As New Timer With {.Interval = 200}
        Dim stage As Integer = 0
        AddHandler timer.Tick,
            Sub()
                ' Any other visible modal form is the message box raised over the dialog; it is
                ' Nothing until that box appears.
                Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot dialog AndAlso f.Modal AndAlso f.Visible)
                Select Case stage
                    Case 0
                        ' Clicked after the tick returns, since the click waits for the message box.
                        stage = 1
                        dialog.BeginInvoke(New MethodInvoker(AddressOf dialog.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick))
                    Case 1
                        If box Is Nothing Then Return
                        ' Reads the message box form's private text field by reflection; stage 1
                        ' keeps returning until the box exists.
                        message = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                        box.Controls.OfType(Of Button).First().PerformClick()
                        stage = 2
                    Case 2
                        ' Waits until the box has closed, so dialog.Visible is read after the
                        ' refusal has been handled.
                        If box IsNot Nothing Then Return
                        stillOpen = dialog.Visible
                        ' Stopped before Cancel so no later tick acts on a closed dialog.
                        timer.Stop()
                        dialog.Controls.OfType(Of Button).First(Function(b) b.Text = "Cancel").PerformClick()
                End Select
            End Sub
        timer.Start()

        ' Blocks in the modal loop until the timer's Cancel click closes the dialog.
        Dim result As DialogResult = dialog.ShowDialog("<LTV-ABCDEFGH>")

        Assert.Contains("License invalid", message)
        Assert.True(stillOpen)
        Assert.Equal(DialogResult.Cancel, result)
        Assert.Empty([Global]._companyIds)
    End Sub

End Class
