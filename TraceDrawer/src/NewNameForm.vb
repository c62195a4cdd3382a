Imports System.ComponentModel
Imports Stor

Public Class NewNameForm

    Private _run As Run
    Private _oldName As String
    Private _newName As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' Prefills the box with the current name, sizes the form to fit it and shows it modally;
    ''' newName is written back only on OK, so after Cancel the caller's string is unchanged.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal parent As Form, ByVal run As Run, ByRef newName As String) As DialogResult
        _run = run
        _oldName = newName
        _nameTBox.Text = newName
        Owner = parent
        Dim originalWidth As Integer = Width
        ' Measured text width plus the box's left margin on both sides plus 5; e.g. text 400.2
        ' wide with Left 8 gives 401 + 16 + 5 = 422, then kept between the original width and the
        ' parent's width.
        Using g As System.Drawing.Graphics = CreateGraphics()
            Width = CInt(Math.Ceiling(g.MeasureString(newName, _nameTBox.Font).Width)) + _nameTBox.Left * 2 + 5
        End Using
        If Width < originalWidth Then
            Width = originalWidth
        Else
            If Width > parent.Width Then
                Width = parent.Width
            End If
        End If
        MyBase.ShowDialog()
        If DialogResult = DialogResult.OK Then
            newName = _newName
        End If
        Return DialogResult
    End Function

    Private Sub _cancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
		Try
			DialogResult = DialogResult.Cancel
		Catch ex As Exception
			OnException(ex)
		End Try
	End Sub

    Private Sub _okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _okButton.Click
		Try
			_newName = _nameTBox.Text
			' An unchanged name, compared case-sensitively, closes as Cancel, so the caller skips
			' the rename.
			If _newName.Equals(_oldName) Then
				DialogResult = DialogResult.Cancel
				Return
			End If
            ' A name already in the run keeps the dialog open, because DialogResult stays unset.
            If _run.ContainsCurve(_newName) Then
                MsgBox("Name already exsts.", MsgBoxStyle.Information, "TraceDrawer")
				Return
			End If
			DialogResult = DialogResult.OK
		Catch ex As Exception
			OnException(ex)
		End Try
	End Sub
End Class
