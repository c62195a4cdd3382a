' This control contains a color display panel, font button, font description label and angle text box.

Public Class FontColorSelector
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' The shared instance that the font dialog and the angle box write into. The caller that
    ''' assigned it through FontInfo sees those edits.
    ''' </summary>
    Private _fontInfo As FontInfo
    ''' <summary>
    ''' True until Initialize has set up the default FontInfo. It makes PopulateControls and the
    ''' angle handler return at once while designer values are loaded.
    ''' </summary>
    Private _initializing As Boolean = True

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Initialize()
    End Sub

    ' used to signal that the font or color has be changed.
    Event OnFontAndColorChanged(ByVal sender As Object, ByVal args As System.EventArgs)

    ' used to signal that the angle has changed.
    Event OnAngleChanged(ByVal sender As Object, ByVal args As System.EventArgs)

    ''' <summary>
    ''' Gets/sets the FontInfo object associated with this control.
    ''' </summary>
    Public Property FontInfo() As FontInfo
        Get
            Return _fontInfo
        End Get
        Set(ByVal Value As FontInfo)
            _fontInfo = Value
            ' Assigning refreshes the controls. Nothing blanks the label and turns the colour
            ' panel white.
            PopulateControls()
        End Set
    End Property

    ''' <summary>
    ''' Checks that the data controls contain valid data.
    ''' </summary>
    Public Function ValidInput() As Boolean
        Dim angle As Integer
        ' On failure the box text is selected and focused so the user can retype. The parsed value
        ' in angle is not used.
        If Not CheckNumericInput(_angleTextBox, angle) Then
            _angleTextBox.SelectAll()
            _angleTextBox.Focus()
            Return False
        End If

        Return True
    End Function

    Private Sub Initialize()

        If _fontInfo Is Nothing Then
            ' A default instance is created so the font button never works on Nothing.
            _fontInfo = New FontInfo
        End If

        ' The flag is cleared before PopulateControls so the controls show the default FontInfo
        ' in place of the designer's text.
        _initializing = False

        PopulateControls()
    End Sub


    ' Update the data controls to match the current font info.
    Private Sub PopulateControls()
        If _initializing Then
            Exit Sub
        End If

        If _fontInfo Is Nothing Then
            _fontDescriptionLabel.Text = ""
            _colorPanel.BackColor = Color.White
        Else
            If _fontInfo.Font Is Nothing Then
                _fontDescriptionLabel.Text = ""
            Else
                Dim tempFamily As Drawing.FontFamily = _fontDescriptionLabel.Font.FontFamily
                ' Shows the chosen family and style at the label's own size so large fonts still
                ' fit. The text gives the name and point size, such as "Arial, 16 pt".
                _fontDescriptionLabel.Font = New Font(_fontInfo.Font.FontFamily, _fontDescriptionLabel.Font.Size, _fontInfo.Font.Style)
                _fontDescriptionLabel.Text = _fontInfo.Font.Name & ", " & _fontInfo.Font.Size.ToString() & " pt"
            End If

            _colorPanel.BackColor = _fontInfo.Color

            ' Writing the text raises TextChanged, which can raise OnAngleChanged.
            _angleTextBox.Text = _fontInfo.Angle.ToString()
        End If
    End Sub

    ' Show the font dialog and update the font and color info.
    Private Sub _fontButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fontButton.Click
        Try
            Using fontDialog As New System.Windows.Forms.FontDialog
                ' The dialog opens on the current font and colour. ShowColor adds the colour list.
                fontDialog.Font = _fontInfo.Font
                fontDialog.Color = _fontInfo.Color
                fontDialog.ShowColor = True
                fontDialog.ShowEffects = True
                fontDialog.FontMustExist = True

                ' Only OK writes back and raises the event; a cancelled dialog changes nothing, but
                ' the controls are still repopulated.
                If fontDialog.ShowDialog() = DialogResult.OK Then
                    _fontInfo.Font = fontDialog.Font
                    _fontInfo.Color = fontDialog.Color

                    RaiseEvent OnFontAndColorChanged(Me, New System.EventArgs)
                End If

                PopulateControls()
            End Using

        Catch exception As System.Exception
            ' Any failure goes to OnException instead of escaping the click handler.
            OnException(exception)
        End Try
    End Sub

    Private Sub _angleTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _angleTextBox.TextChanged
        Try
            If _initializing Then
                Exit Sub
            End If

            ' The angle is handed to CheckNumericInput, and the event is raised only when that
            ' check succeeds.
            If CheckNumericInput(_angleTextBox, _fontInfo.Angle) Then
                RaiseEvent OnAngleChanged(Me, New System.EventArgs)
            End If
        Catch exception As System.Exception
            OnException(exception)
        End Try
    End Sub
End Class
