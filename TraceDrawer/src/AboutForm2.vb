''' <summary>
''' Fills the labels once at construction, then lets the caller show the form as a timed, topmost
''' splash with no close button, or as a closable window or modal dialog. Overloads that take
''' daysLeft reveal the red trial label first. The timer tick and the close button both end in
''' Close, and Closing turns the timer off. Each link label launches its own text, and failures go
''' to the log.
''' </summary>
Public Class AboutForm2


    Private Sub Initailize()

        Me.Text = "About TraceDrawer 1.6"

        _applicationNameLabel.Text = "TraceDrawer"
        _versionLabel.Text = "1.6"
        _companyLabel.Text = COMPANY_NAME
        _companyLink.Text = COMPANY_LINK

        _configVersionLabel.Text = CONFIG_VERSION
        ' When the company constant matches the vendor already shown by Label2, the company label
        ' and link are hidden so the name is not shown twice.
        If _companyLabel.Text.Equals("Gartelor Instruments AB") Then
            _companyLabel.Visible = False
            _companyLink.Visible = False
        End If

        Me.ForeColor = Color.FromArgb(27, 45, 27)

    End Sub

    Public Function ShowSplash(ByVal seconds As Single) As IntPtr

        _closeButton.Visible = False

        ' Interval is in milliseconds, so 2.5 seconds becomes 2500; a value below 1 is rejected by
        ' the Timer.
        _closeTimer.Interval = seconds * 1000
        _closeTimer.Enabled = True
        Me.TopMost = True
        Me.Show()
        ' Reading Handle after Show returns the created window handle of the splash to the caller.
        Return Me.Handle

    End Function

    Public Overloads Sub ShowDialog()

        _closeButton.Visible = True
        MyBase.ShowDialog()

    End Sub

    Public Function ShowSplash(ByVal seconds As Single, ByVal daysLeft As Integer) As IntPtr

        ShowTrialLabel(daysLeft)
        _closeButton.Visible = False

        _closeTimer.Interval = seconds * 1000
        _closeTimer.Enabled = True
        Me.TopMost = True
        Me.Show()
        Return Me.Handle

    End Function

    Public Overloads Sub ShowDialog(ByVal parent As Form, ByVal daysLeft As Integer)

        ShowTrialLabel(daysLeft)
        _closeButton.Visible = True
        MyBase.ShowDialog(parent)

    End Sub

    Public Overloads Sub ShowDialog(ByVal parent As Form)

        _closeButton.Visible = True
        MyBase.ShowDialog(parent)

    End Sub

    Public Overloads Sub Show(ByVal parent As Form, ByVal daysLeft As Integer)

        ShowTrialLabel(daysLeft)
        _closeButton.Visible = True
        MyBase.Show(parent)

    End Sub

    Public Overloads Sub Show(ByVal parent As Form)

        _closeButton.Visible = True
        MyBase.Show(parent)

    End Sub

    Private Sub ShowTrialLabel(ByVal daysLeft As Integer)

        _trialLabel.Visible = True
        ' A count of 1 gives "1 day left on trial."; 0 or 14 use the plural form.
        If daysLeft = 1 Then
            _trialLabel.Text = String.Format("{0} day left on trial.", daysLeft.ToString)
        Else
            _trialLabel.Text = String.Format("{0} days left on trial.", daysLeft.ToString)
        End If

    End Sub


#Region "Handlers"

    Private Sub AboutForm_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) _
    Handles MyBase.Closing

        ' Stops a pending tick from firing after the form was closed by the button or by the
        ' owner.
        If _closeTimer IsNot Nothing Then
            _closeTimer.Enabled = False
        End If

    End Sub

    Private Sub _closeTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _closeTimer.Tick

        ' Disabled first so the tick closes the form only once.
        _closeTimer.Enabled = False
        _closeButton_Click(sender, e)

    End Sub

    Private Sub _closeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _closeButton.Click

        Me.Close()

    End Sub

    Private Sub _companyLink_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) _
     Handles _companyLink.LinkClicked

        Try
            ' The displayed text is passed to the system's opener, which opens it with the default
            ' handler for that kind of target.
            OpenDocument(_companyLink.Text)
        Catch ex As Exception
            _log.ExceptionLog(ex)
        End Try

    End Sub

    Private Sub _garvolixLinkLabel_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) _
    Handles _garvolixLinkLabel.LinkClicked

        Try
            OpenDocument(_garvolixLinkLabel.Text)
        Catch ex As Exception
            _log.ExceptionLog(ex)
        End Try

    End Sub


#End Region

End Class
