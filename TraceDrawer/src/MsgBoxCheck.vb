''' <summary>
''' Shows a modal message with an optional system icon and a "do not show again" check box,
''' reporting the check box state through a ByRef argument. The constructor builds the controls and
''' sets a base window size. Each ShowDialog call resets that size, fills in caption, text and icon,
''' then sizes the label to the text and grows the window to fit before showing it modally over the
''' owner. The OK button sets DialogResult, which closes the dialog and becomes the return value.
''' </summary>
Public Class MsgBoxCheck

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Initialize()
    End Sub

#Region " Private Code "

    ''' <summary>
    ''' Called again by every ShowDialog so that a window enlarged by an earlier long message starts
    ''' from 208 by 144 again.
    ''' </summary>
    Private Sub Initialize()
        Me.Size = New System.Drawing.Size(208, 144)
    End Sub

#End Region

#Region " Public Code "

    Overloads Function ShowDialog(ByVal text As String, ByVal icon As System.Windows.Forms.MessageBoxIcon, ByVal caption As String, ByRef doNotShowAgain As Boolean, ByVal owner As System.Windows.Forms.Form) As DialogResult
        Dim image As System.Drawing.Icon = Nothing

        Initialize()

        Me.Text = caption

        _textLabel.Text = text
        ' Cleared on each call, so an earlier tick is not carried into this showing;
        ' doNotShowAgain is written only after the dialog closes.
        _doNotCheckBox.Checked = False

        ' Stop shares the Error icon; None, or any unlisted value, leaves image as Nothing, which
        ' hides the picture box and moves the text to left 8.
        Select Case icon
            Case System.Windows.Forms.MessageBoxIcon.Asterisk
                image = System.Drawing.SystemIcons.Asterisk
            Case System.Windows.Forms.MessageBoxIcon.Error
                image = System.Drawing.SystemIcons.Error
            Case System.Windows.Forms.MessageBoxIcon.Exclamation
                image = System.Drawing.SystemIcons.Exclamation
            Case System.Windows.Forms.MessageBoxIcon.Hand
                image = System.Drawing.SystemIcons.Hand
            Case System.Windows.Forms.MessageBoxIcon.Information
                image = System.Drawing.SystemIcons.Information
            Case System.Windows.Forms.MessageBoxIcon.None
                image = Nothing
            Case System.Windows.Forms.MessageBoxIcon.Question
                image = System.Drawing.SystemIcons.Question
            Case System.Windows.Forms.MessageBoxIcon.Stop
                image = System.Drawing.SystemIcons.Error
            Case System.Windows.Forms.MessageBoxIcon.Warning
                image = System.Drawing.SystemIcons.Warning
        End Select

        If image Is Nothing = False Then
            _iconPictureBox.Visible = True
            If _iconPictureBox.Image IsNot Nothing Then
                _iconPictureBox.Image.Dispose()
            End If
            _iconPictureBox.Image = image.ToBitmap()
            _textLabel.Left = _iconPictureBox.Left + _iconPictureBox.Width + 8
        Else
            _iconPictureBox.Visible = False
            _textLabel.Left = 8
        End If

        ' The first measure gives the unwrapped width and widens the window to it plus an 8 pixel
        ' margin. For example, with an icon the label left is 16+34+8=58, so 300 pixels of text
        ' gives a client width of 366. The second measure wraps at that width to get the height.
        Dim size As System.Drawing.SizeF
        Using g As System.Drawing.Graphics = Me.CreateGraphics()
            size = g.MeasureString(_textLabel.Text, _textLabel.Font)
            _textLabel.Width = CInt(Math.Ceiling(size.Width))
            Me.ClientSize = New Size(_textLabel.Left + _textLabel.Width + 8, Me.ClientSize.Height)
            size = g.MeasureString(_textLabel.Text, _textLabel.Font, _textLabel.Width)
        End Using
        _textLabel.Height = CInt(Math.Ceiling(size.Height))

        ' The window grows only when the text is taller than the 34 pixel icon; otherwise the
        ' height set by Initialize is kept.
        If _textLabel.Height > _iconPictureBox.Height Then
            Me.ClientSize = New Size(Me.ClientSize.Width, _textLabel.Top + _textLabel.Height + 6 + _doNotCheckBox.Height + _okButton.Height + 8)
        End If

        _okButton.Left = CInt(Me.Width / 2 - _okButton.Width / 2)


        ' Blocks until the form closes; DialogResult is OK after the button is clicked, and Cancel
        ' if the dialog is closed from the title bar.
        MyBase.ShowDialog(owner)
        doNotShowAgain = _doNotCheckBox.Checked

        Return Me.DialogResult
    End Function

#End Region

#Region " Event Handlers "
    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
#End Region

End Class
