#Region " Imports "

Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing

#End Region

Partial Public Class ProgressForm

	''' <summary>
	''' Drives a fixed dialog that reports a long task. The constructors set the caption, the
	''' operation text and which optional controls are shown, and Show stamps the start time and
	''' starts the one-second timer. Callers then push text and progress through the properties on
	''' the UI thread, or through the ThreadSafe methods from other threads. Each update rewrites
	''' the elapsed-time label from the shared start time, and the timer keeps it current between
	''' updates until the form closes.
	''' </summary>
	Private _abortButtonVisible As Boolean
	Private _startTime As Date

	Public Sub New(ByVal text As String, ByVal abortButton As Boolean, ByVal timedOperation As Boolean)

		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
		Initialize(text, abortButton, timedOperation)
	End Sub

	Public Sub New(ByVal text As String, ByVal abortButton As Boolean)
		Me.New(text, abortButton, False)
	End Sub

	Public Sub New(ByVal text As String)
		Me.New(text, False)
	End Sub

#Region " Abort event "

	Public Delegate Sub AbortEventHandler()
	Public Event Abort As AbortEventHandler

#End Region

#Region " Show (Parent as Form) "

	''' <summary>
	''' Stamps the start time before starting the timer, so every tick and update measures from the
	''' moment the dialog is shown; the inherited Show overloads without a parent do neither.
	''' </summary>
	Overloads Sub Show(ByVal parent As Form)

		Me._startTime = Now
		Me._durationTimer.Start()
		MyBase.Show(parent)
	End Sub

#End Region

#Region " Initialize "

	''' <summary>
	''' fitProgressMode decides whether the abort button stays visible; the form keeps its bottom
	''' row while the button or the time labels of a timed operation are shown.
	''' </summary>
	Private Sub Initialize(ByVal text As String, ByVal fitProgressMode As Boolean, ByVal timedOperation As Boolean)

		' Puts the picture box exactly where the bar is, so ProgressUnknown can swap one for the
		' other in place.
		Me._progressPictureBox.Location = Me._progressBar.Location
		'Set our initial values
		Me.Text = text
		Me.ProgressOperation = text
		_abortButtonVisible = fitProgressMode

		Me._progressBar.Value = 0
		Me._progressBar.Maximum = 100

		If Not Me._abortButtonVisible Then
			Me._abortButton.Visible = False
			' Without the time row either, shrinks the outer height to 90 pixels, which clips the
			' bottom row that holds the button and the time labels.
			If Not timedOperation Then Me.Height = 90
		End If

		If Not timedOperation Then
			Me._timeNameLabel.Visible = False
			Me._timeLabel.Visible = False
		End If
	End Sub

#End Region

	Private Sub UpdateTimer()

		Dim myTime As TimeSpan

		myTime = Now.Subtract(Me._startTime)
		' Example: 1 hour, 5 minutes and 9 seconds elapsed gives "1:05:09".
		Me._timeLabel.Text = String.Format("{0}:{1}:{2}", myTime.Hours.ToString("0"), myTime.Minutes.ToString("00"), myTime.Seconds.ToString("00"))

        ' Pumps pending window messages so the labels repaint even while the caller keeps the UI
        ' thread busy with its work.
        System.Windows.Forms.Application.DoEvents()
	End Sub

#Region " Properties "
  
  Public Property ProgressUnknown() As Boolean
    Get
      Return Me._progressBar.Style = ProgressBarStyle.Marquee
    End Get

    Set(ByVal value As Boolean)
      If value Then
        Me._progressBar.Style = ProgressBarStyle.Marquee
        Me._progressPictureBox.Visible = True
        Me._progressBar.Visible = False
      Else
        Me._progressBar.Style = ProgressBarStyle.Blocks
        Me._progressBar.Visible = True
        Me._progressPictureBox.Visible = False
      End If
    End Set
  End Property

	'Set/Get the maximum value of progress.  You can't set it to Zero
	Public Property ProgressMax() As Integer

		Get
			Return Me._progressBar.Maximum
		End Get

		Set(ByVal value As Integer)
			' Zero becomes 1, so setting ProgressMax to 0 leaves Maximum at 1.
			If value = 0 Then value = 1
			Me._progressBar.Maximum = value
		End Set
	End Property

	'Set the operation that is being performed
	Public WriteOnly Property ProgressOperation() As String

		Set(ByVal value As String)
			Me._operationLabel.Text = value
			UpdateTimer()

			Me.Refresh()
		End Set
	End Property

	'Set/Get the current position of the progress
	Public Property Progress() As Integer

		Get
			Return Me._progressBar.Value
		End Get

		Set(ByVal value As Integer)
			If (Me._progressBar.Style = ProgressBarStyle.Marquee) Then
				'In this case the progressbar is performing a task measured by 
				'pictures and not by the amount of work done.
				Return
			End If

			' Skips the assignment and the timer refresh when nothing changed.
			If Me._progressBar.Value = value Then Return

			' Values at or past the maximum are clamped, e.g. 150 with Maximum 100 shows 100.
			If value >= Me._progressBar.Maximum Then
				Me._progressBar.Value = Me._progressBar.Maximum
			Else
				Me._progressBar.Value = value
			End If

			UpdateTimer()
		End Set
	End Property

	Public Property ProgressAbortButtonText() As String
		Get
			Return Me._abortButton.Text
		End Get

		Set(ByVal value As String)
			Me._abortButton.Text = value
			Me.Refresh()
		End Set
	End Property

#End Region

#Region " Thread-safe calls "

	Public Sub ProgressOperationThreadSafe(ByVal operation As String)

		' From a worker thread it re-invokes itself on the UI thread and blocks until that call
		' finishes; on the UI thread it does what the ProgressOperation setter does.
		If Me.InvokeRequired Then
			Me.Invoke(New ProgressUpdateOperationDelegate(AddressOf ProgressOperationThreadSafe), New Object() {operation})
		Else
			Me._operationLabel.Text = operation
			UpdateTimer()
			Me.Refresh()
		End If
	End Sub

	Private Delegate Sub ProgressUpdateOperationDelegate(ByVal operation As String)

	Private Delegate Sub UpdateProgressDelegate(ByVal progress As Integer)

	Public Sub ProgressThreadSafe(ByVal progress As Integer)

		If Me.InvokeRequired Then
			Me.Invoke(New UpdateProgressDelegate(AddressOf ProgressThreadSafe), New Object() {progress})
		Else
			' Clamps the same way as Progress, but without the Marquee and unchanged-value checks,
			' and it always repaints.
			If progress > Me._progressBar.Maximum Then
				Me._progressBar.Value = Me._progressBar.Maximum
			Else
				Me._progressBar.Value = progress
			End If

			UpdateTimer()
			Me.Refresh()
		End If


	End Sub

#End Region

	Private Sub ProgressForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

		' Stops the timer so no tick rewrites the label after closing begins.
		Me._durationTimer.Stop()
	End Sub


	Private Sub _durationTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _durationTimer.Tick

		Dim myTime As TimeSpan

		Try
			myTime = Now.Subtract(Me._startTime)
			Me._timeLabel.Text = String.Format("{0}:{1}:{2}", myTime.Hours.ToString("0"), myTime.Minutes.ToString("00"), myTime.Seconds.ToString("00"))

		Catch ex As Exception
			OnException(ex)
		End Try

	End Sub

	Private Sub _abortButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _abortButton.Click
		' Only notifies subscribers; the form stays open and the work keeps running unless a
		' handler acts.
		RaiseEvent Abort()
	End Sub

End Class
