Imports System.Text.RegularExpressions

''' <summary>
''' The license key dialog of the start (Global.main) and of Tools › License key. It shows the
''' stored license text, and the user may add or replace keys in it. OK checks every bracketed key
''' of the text, such as "&lt;LTV-ABCDEFGH&gt;", with LicenseCheck.CheckLicenseString: the first key
''' that fails is named with the checker's message and the dialog stays open, as it does for a text
''' without keys. When all keys pass, the text is stored with SetLicenseString and the company ids
''' and the factory and demo flags are set from the keys exactly as main's own key loop sets them,
''' since main does not read the keys again after the dialog.
''' </summary>
Public Class LicenseForm

    ''' <summary>
    ''' Window the dialog is shown for; main passes Nothing.
    ''' </summary>
    Private _owner As IWin32Window

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Centres the dialog on the given screen, the one holding the splash at start.
    ''' </summary>
    Public Sub New(ByVal screen As Screen, ByVal owner As Object)
        Me.New()
        _owner = TryCast(owner, IWin32Window)
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(screen.WorkingArea.Left + (screen.WorkingArea.Width - Me.Width) \ 2, _
                                screen.WorkingArea.Top + (screen.WorkingArea.Height - Me.Height) \ 2)
    End Sub

    Public Overloads Function ShowDialog(ByVal license As String) As DialogResult
        _licenseTextBox.Text = license
        Return MyBase.ShowDialog(_owner)
    End Function

    Private Sub _okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim companyId As LicenseCheck.CompanyIdentification
        Dim timeLimited As Boolean
        Dim expiryDate As DateTime
        Dim softwareMode As LicenseCheck.SoftwareMode
        Dim message As String = Nothing
        Dim companyIds As New List(Of LicenseCheck.CompanyIdentification)
        Dim factoryMode As Boolean = False
        Dim demoMode As Boolean = False

        Try
            ' The same key pattern as main, so every key accepted here is found there again.
            Dim keys As MatchCollection = Regex.Matches(_licenseTextBox.Text, "<\w+-\w+>")
            If keys.Count = 0 Then
                MsgBox("Enter a license key.", MsgBoxStyle.Information, APPLICATION_NAME)
                _licenseTextBox.Focus()
                Return
            End If

            For Each key As Match In keys
                If LicenseCheck.CheckLicenseString(key.Value, companyId, timeLimited, expiryDate, softwareMode, message) <> LicenseCheck.LicenseStatus.OK Then
                    MsgBox(key.Value & vbNewLine & message, MsgBoxStyle.Exclamation, APPLICATION_NAME)
                    _licenseTextBox.Focus()
                    Return
                End If
                companyIds.Add(companyId)
                Select Case softwareMode
                    Case LicenseCheck.SoftwareMode.DemoMode
                        demoMode = True
                    Case LicenseCheck.SoftwareMode.FactoryMode
                        factoryMode = True
                End Select
            Next

            SetLicenseString(_licenseTextBox.Text.Trim)
            _companyIds.Clear()
            _companyIds.AddRange(companyIds)
            _factoryMode = factoryMode
            _demoMode = demoMode
            DialogResult = DialogResult.OK
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

End Class
