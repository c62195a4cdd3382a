''' <summary>
''' Edits one TickInfo in place: each checkbox and text-box event writes straight into the object
''' held in _tickInfo, so the caller's object changes as the user types. PopulateControl copies the
''' object's values into the controls, both at construction and whenever a new TickInfo is assigned.
''' The _initializing flag keeps the text handlers from writing back during the first population.
''' Typed text is parsed, but range limits are applied only in ValidInput, which callers run before
''' accepting the values; it focuses the first bad box.
''' </summary>
Public Class ChartTickControl
    Inherits System.Windows.Forms.UserControl

    Private _tickInfo As TickInfo
    ''' <summary>
    ''' Only the two TextChanged handlers check this flag; the CheckedChanged handlers run during
    ''' population too and write the values they were given back into _tickInfo.
    ''' </summary>
    Private _initializing As Boolean = True

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Initialize()
    End Sub

#End Region

    Public Property TickInfo() As TickInfo
        Get
            Return _tickInfo
        End Get
        Set(ByVal Value As TickInfo)
            ' Stash the new value
            _tickInfo = Value

            ' Populate the form with the new value
            PopulateControl()
        End Set
    End Property

    ''' <summary>
    ''' Stops at the first failure and reports the rule it broke through the ByRef flags, which are
    ''' written only on failure. Distance must be above zero and is checked only when its box is
    ''' enabled; size may be zero but not negative. For example, size "-1" returns False with
    ''' mustBePositive True and mustBeNonZero False.
    ''' </summary>
    Public Function ValidInput(ByRef mustBePositive As Boolean, ByRef mustBeNonZero As Boolean) As Boolean
        ' Make sure the user inputs are reasonable...
        Dim value As Double = 0


        ' The box is enabled only while ticks are visible and automatic spacing is off, as set by
        ' the checkbox handlers.
        If Me._distanceTextBox.Enabled Then
            ' The user is not requesting this be autoscaled
            ' Make sure the user inputs are reasonable...
            If (Me._distanceTextBox.Text = "") OrElse Not CheckNumericInput(Me._distanceTextBox, value) OrElse value <= 0 Then
                Me._distanceTextBox.SelectAll()
                Me._distanceTextBox.Focus()
                mustBeNonZero = True
                mustBePositive = True
                Return False

            End If
        End If

        ' Size is checked even when its box is disabled because ticks are hidden.
        If Me._sizeTextBox.Text = "" OrElse Not CheckNumericInput(Me._sizeTextBox, value) OrElse value < 0 Then
            Me._sizeTextBox.SelectAll()
            Me._sizeTextBox.Focus()
            mustBeNonZero = False
            mustBePositive = True
            Return False
        End If

        Return True
    End Function
    Private Sub Initialize()
        ' Initialize various form objects having to do with this object

        ' Default minimum values in case none is available
        If _tickInfo Is Nothing Then
            ' A default object ensures the event handlers never dereference Nothing.
            _tickInfo = New TickInfo(True)
        End If

        ' Populate the form with the current values
        PopulateControl()

        ' We've completed initializing the form
        _initializing = False
    End Sub
    Private Sub PopulateControl()
        ' Populates the form with the information from _tickInfo.  This function is called
        ' both from the Initialize function and from the TickInfo Set property
        ' when a new object is set.

        ' Default minimum values in case none is available
        If _tickInfo Is Nothing Then
            _tickInfo = New TickInfo(True)
        End If

        _sizeTextBox.Text = _tickInfo.Size.ToString
        _gridlineCheckBox.Checked = _tickInfo.GridLineVisible
        _distanceTextBox.Text = _tickInfo.Distance.ToString

        ' Visible is set after AutoDistance, so when its CheckedChanged fires, its enable rules
        ' for the other controls replace those set by the auto-distance handler.
        _autoDistCheckBox.Checked = _tickInfo.AutoDistance

        _visibleCheckBox.Checked = _tickInfo.Visible

    End Sub

    Private Sub _visibleCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _visibleCheckBox.CheckedChanged
        Try

            ' Turn the ticks on or off
            _tickInfo.Visible = _visibleCheckBox.Checked

            ' Hiding ticks disables every other control; the distance box also stays disabled
            ' while automatic spacing is on.
            _autoDistCheckBox.Enabled = _visibleCheckBox.Checked
            _distanceTextBox.Enabled = (_visibleCheckBox.Checked AndAlso Not _autoDistCheckBox.Checked)
            _gridlineCheckBox.Enabled = _visibleCheckBox.Checked
            _sizeTextBox.Enabled = _visibleCheckBox.Checked

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _autoDistCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _autoDistCheckBox.CheckedChanged
        Try
            ' Turns on or off the automatic tick placement option
            _tickInfo.AutoDistance = _autoDistCheckBox.Checked
            ' This rule looks at both the auto checkbox and visibility.
            _distanceTextBox.Enabled = (_visibleCheckBox.Checked AndAlso Not _autoDistCheckBox.Checked)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _gridlineCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _gridlineCheckBox.CheckedChanged
        Try
            ' Turns on or off the gridline option
            _tickInfo.GridLineVisible = _gridlineCheckBox.Checked
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub


    Private Sub _distanceTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _distanceTextBox.TextChanged
        ' tick distance  has changed...

        Try
            ' Skips the first population, when the text comes from _tickInfo itself.
            If _initializing Then Return
            Dim value As Double
            ' Text that fails to parse leaves the previous distance in place; zero or negative
            ' values are stored here and rejected only by ValidInput.
            If CheckNumericInput(Me._distanceTextBox, value) Then
                ' New value; use it
                _tickInfo.Distance = value
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub


    Private Sub _sizeTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _sizeTextBox.TextChanged
        ' tick size  has changed...

        Try
            If _initializing Then Return
            Dim value As Double
            ' As with distance, unparsable text keeps the old size, and a negative size is stored
            ' until ValidInput rejects it.
            If CheckNumericInput(Me._sizeTextBox, value) Then
                ' New value; use it
                _tickInfo.Size = value
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

End Class
