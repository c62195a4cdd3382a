''' <summary>
''' Shows the terms as a modal dialog and returns the action the user chose. Each button handler
''' stores its choice in _action and sets DialogResult, which closes the dialog so that ShowDialog
''' can return the stored value. Every handler passes its exceptions to OnException.
''' </summary>
Public Class ImExportForm

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub


    Public Enum UserAction
        SaveFile
        EmailFile
        Cancel
    End Enum


    Private _action As UserAction

    ''' <summary>
    ''' Shadows the base ShowDialog so that callers get a UserAction instead of a DialogResult,
    ''' because the base call blocks until a handler closes the dialog.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal parent As System.Windows.Forms.Form) As UserAction

        Try
            _action = UserAction.Cancel
            MyBase.ShowDialog(parent)
            Return _action

        Catch ex As Exception
            OnException(ex)
        End Try

    End Function


    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click

        Try
            _action = UserAction.Cancel
            MyBase.DialogResult = Windows.Forms.DialogResult.Cancel

        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub


    Private Sub _saveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _saveButton.Click

        Try
            _action = UserAction.SaveFile
            MyBase.DialogResult = Windows.Forms.DialogResult.OK

        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub


    Private Sub _mailButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _mailButton.Click

        Try
            _action = UserAction.EmailFile
            ' Save and mail both close the dialog with OK, so callers must read the returned
            ' UserAction to tell them apart.
            MyBase.DialogResult = Windows.Forms.DialogResult.OK

        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub


    Private Sub _agreeCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _agreeCheckBox.CheckedChanged

        Try
            ' Both buttons follow the checkbox, so unchecking it disables them again.
            _saveButton.Enabled = _agreeCheckBox.Checked
            _mailButton.Enabled = _agreeCheckBox.Checked

        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub


    Private Sub RichTextBox1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles RichTextBox1.LinkClicked

        Try
            ' Appends a fixed subject as a query string to the clicked link text before
            ' Process.Start opens it, then brings the dialog back in front.
            System.Diagnostics.Process.Start(e.LinkText & "?subject=Interaction Map calculation service")
            Me.Activate()

        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub


End Class
