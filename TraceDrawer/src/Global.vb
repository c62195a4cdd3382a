Imports System.Globalization
Imports System.Text.RegularExpressions
Namespace Global

''' <summary>
''' Holds the program-wide constants and shared state, and runs startup. main reads the config
''' values, checks the trial file when trial mode is on, shows the splash and validates each license
''' key found in the registry, showing the license dialog when one is needed. It then builds the
''' format and evaluation handlers from the accepted company ids and opens the main form.
''' _companyIds, _factoryMode and _demoMode are filled during that sequence and read afterwards. The
''' other members are helpers: number parsing with unit-prefix suffixes behind the text-box checks,
''' error dialogs that map custom exception types to resource messages, and bitmap and cursor
''' builders.
''' </summary>
Module [Global]

    ''' <summary>
    ''' String keys used as XML names. They are grouped under the XML_TYPE_ constant they follow.
    ''' XML is case-sensitive, so each value must match exactly on write and read.
    ''' </summary>
    Public Const XML_VERSION = "Version"
    Public Const XML_DESCRIPTION = "Description"
    Public Const XML_NAME = "Name"

    Public Const XML_TYPE_RUNCOLLECTION = "RunCollection"
    Public Const XML_RUNS = "Runs"
    Public Const XML_CURRENT_RUN = "CurrentRun"
    Public Const XML_UNDO = "UndoStack"
    Public Const XML_OVERLAY_COUNTER = "OverlayCounter"
    Public Const XML_EVALITEM_COUNTER = "EvalItemCounter"

    Public Const XML_TYPE_RUN = "Run"
    Public Const XML_CURVES = "Curves"
    Public Const XML_PROPERTIES = "Properties"
    Public Const XML_DISPLAY_NAME = "DisplayName"
    Public Const XML_X_UNIT = "XAxisUnit"
    Public Const XML_X_TYPE = "XAxisType"
    Public Const XML_X_AXIS = "XAxis"
    Public Const XML_Y_AXIS = "YAxis"
    Public Const XML_Y_TYPE = "YAxisType"
    Public Const XML_ALLOW_CURVE_ADD = "CurveAdd"
    Public Const XML_COLOR_BY = "ColorBy"
    Public Const XML_SETTINGS = "Settings"
    Public Const XML_TEXTBOXES = "TextBoxes"
    Public Const XML_ARROWS = "Arrows"
    Public Const XML_MINI_CHART_COLOR = "MinichartColor"
    Public Const XML_CREATED_DATE = "CreatedDate"

    Public Const XML_TYPE_OVERLAY = "Overlay"
    Public Const XML_SOURCE_RUNS = "SourceRuns"

    Public Const XML_TYPE_EVALUATION = "Evaluation"
    Public Const XML_EVALUATION_CLASS = "ClassName"
    Public Const XML_EVALUATION_ASSEMBLY = "Assembly"
    Public Const XML_EVALUATION_BASE = "BaseOverlay"
    Public Const XML_EVALUATION_FINALIZED = "Finalized"

    ''' <summary>
    ''' XML_TYPE_CURVE and XML_CURVE below both hold "Curve", so code comparing against either value
    ''' cannot tell them apart.
    ''' </summary>
    Public Const XML_TYPE_CURVE = "Curve"
    Public Const XML_CURVE_INTERVALS = "CurveIntervals"
    Public Const XML_CURVE_EVENTS = "CurveEvents"
    Public Const XML_POINTS = "Points"
    Public Const XML_POINT = "Point"
    Public Const XML_X_DATA = "X"
    Public Const XML_Y_DATA = "Y"

    Public Const XML_SOURCE_RUN = "SourceRun"
    Public Const XML_TARGET = "Target"
    Public Const XML_LIGAND = "Ligand"
    Public Const XML_LIGAND_CONCENTRATION = "LigandConcentration"

    ''' <summary>
    ''' Unlike its neighbours this value is lower case, and a lookup written as "Tag" would not
    ''' match it.
    ''' </summary>
    Public Const XML_TAG = "tag"
    Public Const XML_X_OFFSET = "XOffset"
    Public Const XML_Y_OFFSET = "YOffset"
    Public Const XML_COLOR = "Color"
    Public Const XML_LINE_WIDTH = "LineWidth"
    Public Const XML_LINE_TYPE = "LineType"
    Public Const XML_LINE_VISIBLE = "LineVisible"
    Public Const XML_VISIBLE = "Visible"
    Public Const XML_SYMBOL = "Symbol"
    Public Const XML_SYMBOL_SIZE = "SymbolSize"
    Public Const XML_SYMBOL_VISIBLE = "SymbolVisible"
    Public Const XML_SYMBOL_FILL = "SymbolFill"

    Public Const XML_TYPE_CURVE_EVENT = "CurveEvent"
    Public Const XML_TIME = "Time"

    Public Const XML_TYPE_CURVE_INTERVAL = "CurveInterval"
    Public Const XML_START = "Start"
    Public Const XML_END = "End"
    Public Const XML_BASE_INTERVAL = "BaseInterval"
    Public Const XML_CURVE = "Curve"

    ''' <summary>
    ''' Names for per-interval statistics values.
    ''' </summary>
    Public Const XML_MEAN = "Mean"
    Public Const XML_MIN = "Min"
    Public Const XML_MAX = "Max"
    Public Const XML_SD = "SD"
    Public Const XML_SLOPE = "Slope"
    Public Const XML_NUMBER_OF_POINTS = "NumberOfPoints"

    ''' <summary>
    ''' APPLICATION_NAME is the title of every message box in this module. APPLICATION_VERSION is
    ''' the text GetDaysLeft writes to, and compares against, the trial file.
    ''' </summary>
    Public Const APPLICATION_NAME As String = "TraceDrawer"
    Public Const APPLICATION_VERSION As String = "1.6"
    Public Const APPLICATION_COMPANY As String = "Gartelor Instruments AB"
    Public Const USE_XP_STYLE As Boolean = False
    ''' <summary>
    ''' Joined with a fixed subkey path by GetLicenseString and SetLicenseString. The license text
    ''' is stored under the value named by REGISTY_KEY_LICENSE.
    ''' </summary>
    Public Const REGISTY_KEY_SOFTWARE As String = "SOFTWARE"
    Public Const REGISTY_KEY_LICENSE As String = "License"

    Public Const PROPERTY_CATEGORY_GENERAL As String = "General"
    Public Const PROPERTY_CATEGORY_RUNDATA As String = "Run data"
    Public Const PROPERTY_CATEGORY_RUN As String = "Run"

    ''' <summary>
    ''' Base names of the resource files that GetExceptionType hands to GetMessage, one per custom
    ''' exception type.
    ''' </summary>
    Public Const EXCEPTION_MESSAGES_RESX_RUN_COLLECTION As String = "RunCollectionExceptionMessages"
    Public Const EXCEPTION_MESSAGES_RESX_RUN As String = "RunExceptionMessages"
    Public Const EXCEPTION_MESSAGES_RESX_CURVE As String = "CurveExceptionMessages"
    Public Const EXCEPTION_MESSAGES_RESX_CURVE_INTERVAL As String = "CurveIntervalExceptionMessages"

    ' Used instead of 0 to avoid calculation errors
    Public Const CALCULATION_ERROR As Double = 0.000000000001

    ''' <summary>
    ''' appSettings keys read by ReadCompanyDetails. When a key is absent, the defaults given there
    ''' apply.
    ''' </summary>
    Public Const CONFIG_KEY_COMPANY_NAME = "company"
    Public Const CONFIG_KEY_COMPANY_LINK = "companyLink"
    Public Const CONFIG_KEY_CONFIG_VERSION = "configVersion"
    Public Const _PATH_REGIONAL_HELP = "Regional Help"

    ''' <summary>
    ''' Shared logger that startup, the trial check and every exception path in this module write
    ''' to.
    ''' </summary>
    Friend _log As New FileLogger

    Private _mainForm As MainForm
    Friend _runCollection As RunCollection
    Friend _preferences As Preferences
    Friend _sessionState As SessionState
    Friend _workingDirectory As String
    ''' <summary>
    ''' Length of the trial in days. GetDaysLeft subtracts the whole days elapsed since the trial
    ''' file was last written.
    ''' </summary>
    Friend _trialPeriod As Integer = 90
    ''' <summary>
    ''' Set only when _trialVersion is True. With the default False, main never calls GetDaysLeft
    ''' and this stays 0.
    ''' </summary>
    Friend _daysleft As Integer
    Friend _trialVersion As Boolean = False
    Friend COMPANY_NAME As String
    Friend COMPANY_LINK As String
    Friend CONFIG_VERSION As String

    Friend _applicationFormats As OpenFormatHandler
    Friend _applicationEvalTools As EvaluationToolHandler
    ''' <summary>
    ''' One entry per license key that passed CheckLicenseString. The handlers built in
    ''' FindAllOpenAndEvaluateItems receive this list, so it must be complete before that call.
    ''' </summary>
    Friend _companyIds As New List(Of LicenseCheck.CompanyIdentification)
    ''' <summary>
    ''' Both flags are reset at the start of the license loop. Each ends up True only when at least
    ''' one accepted key reports that mode.
    ''' </summary>
    Friend _factoryMode As Boolean = False
    Friend _demoMode As Boolean = False

    Friend _allowIMExport As Boolean = False

    Public Const SHOW_EVAL_TYPE_IN_MINIATURE As Boolean = False

    ''' <summary>
    ''' Entry point. Order matters: config values first, so the ConfigurationException handler can
    ''' catch errors in the config file, then the trial check, splash, license check, handler setup,
    ''' optional file load and the message loop. Any other exception ends startup through
    ''' OnException.
    ''' </summary>
    <STAThread()>
    Public Sub main(ByVal CmdArgs() As String)
        Dim oCompanyId As LicenseCheck.CompanyIdentification
        Dim oLastDate As DateTime
        Dim bNeedToOpenLicenseDlg As Boolean
        Dim sResult As LicenseCheck.LicenseStatus
        Dim bNoProLicense As Boolean
        Dim sSoftwareMode As LicenseCheck.SoftwareMode
        Dim bLicenseForm As LicenseForm
        Dim oMatchLicens As MatchCollection
        Dim oMatchedString As Match
        Dim sLicense As String
        Dim sTemp As String
        Dim sMessage As String = Nothing
        Try
            ReadCompanyDetails()

            Dim oSplashForm As New AboutForm2
            Dim hSplashScreen As IntPtr
            ' An expired trial (fewer than 1 day left, including the 0 that GetDaysLeft returns
            ' after an internal error) exits before the splash is shown.
            If _trialVersion Then
                _daysleft = GetDaysLeft()
                If _daysleft < 1 Then
                    MsgBox("The trial period for the software has expired.", MsgBoxStyle.Information, APPLICATION_NAME & " " & APPLICATION_VERSION)
                    Exit Sub
                End If
                hSplashScreen = oSplashForm.ShowSplash(3, _daysleft)
                Application.DoEvents()
            Else
                hSplashScreen = oSplashForm.ShowSplash(3)
                Application.DoEvents()
            End If
            ' The screen holding the splash is passed to the license dialog and the main form, so
            ' they open on the same monitor.
            Dim oScreen As Screen = Screen.FromHandle(hSplashScreen)

            _preferences = New Preferences(False)

            ' Let's see if there is a valid license

            sLicense = GetLicenseString()

            _factoryMode = False
            _demoMode = False
            _companyIds.Clear()
            ' Each key in the stored license text is a bracketed token of two word-character
            ' groups joined by a dash, e.g. "<AB12-CD34>". Text outside the brackets is ignored.
            oMatchLicens = Regex.Matches(sLicense, "<\w+-\w+>")
            For Each oMatchedString In oMatchLicens
                sTemp = oMatchedString.Value
                sResult = LicenseCheck.CheckLicenseString(sTemp, oCompanyId, bNoProLicense, oLastDate, sSoftwareMode, sMessage)
                ' The first key that fails stops the loop. Company ids of keys checked before it
                ' stay in _companyIds.
                If sResult <> LicenseCheck.LicenseStatus.OK Then
                    bNeedToOpenLicenseDlg = True
                    Exit For
                End If

                _companyIds.Add(oCompanyId)

                Select Case sSoftwareMode
                    Case LicenseCheck.SoftwareMode.DemoMode
                        _demoMode = True
                    Case LicenseCheck.SoftwareMode.FactoryMode
                        _factoryMode = True
                    Case LicenseCheck.SoftwareMode.StandardMode
                End Select
            Next oMatchedString


            ' An empty or missing license string yields no matches, so the dialog is required.
            If oMatchLicens.Count = 0 Then
                bNeedToOpenLicenseDlg = True
            End If

            If bNeedToOpenLicenseDlg Then
                bLicenseForm = New LicenseForm(oScreen, Nothing)
                bLicenseForm.ShowInTaskbar = True
                bLicenseForm.FormBorderStyle = FormBorderStyle.FixedDialog

                ' Keeps the splash visible briefly, then hides it so the modal license dialog is
                ' not covered by it.
                Threading.Thread.Sleep(1500)

                oSplashForm.Hide()
                Threading.Thread.Sleep(100)

                ' Cancelling or closing the license dialog ends the program without creating the
                ' main form.
                If bLicenseForm.ShowDialog(sLicense) <> DialogResult.OK Then
                    Exit Sub
                End If
            End If

            ' Must run after the license loop, because the handlers are built from the company ids
            ' gathered there.
            FindAllOpenAndEvaluateItems()

            _mainForm = New MainForm(oScreen)

            ' Only the first argument is used, as a file to open. The form is shown but disabled
            ' while LoadFile runs, then hidden and re-enabled so Application.Run can show it
            ' normally.
            If CmdArgs.Length > 0 Then
                oSplashForm.Hide()
                _mainForm.Enabled = False
                _mainForm.Show()
                If IO.File.Exists(CmdArgs(0)) Then
                    _mainForm.LoadFile(CmdArgs(0))
                Else
                    MsgBox("Cannot find file " & CmdArgs(0), MsgBoxStyle.Information, APPLICATION_NAME)
                End If
                _mainForm.Hide()
                _mainForm.Enabled = True
            End If

            Application.Run(_mainForm)
            _mainForm.Dispose()
        Catch ex As Configuration.ConfigurationException
            _log.ExceptionLog(ex)
            MsgBox("The application can't start because an error in a configuration file is detected." & vbNewLine _
                    & "The file and the error is indicated below:" & vbNewLine _
                    & vbNewLine _
                    & ex.Message,
                    MsgBoxStyle.Critical, APPLICATION_NAME)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds both handler objects from the current _companyIds. Calling it again replaces the
    ''' earlier instances.
    ''' </summary>
    Friend Sub FindAllOpenAndEvaluateItems()
        _applicationFormats = New OpenFormatHandler(_companyIds)
        _applicationEvalTools = New EvaluationToolHandler(_companyIds)
    End Sub

    ''' <summary>
    ''' Reads three appSettings values. Missing keys fall back to the constants or literals given,
    ''' and an empty string for the config version.
    ''' </summary>
    Private Sub ReadCompanyDetails()
        COMPANY_NAME = GetAppConfigValue(CONFIG_KEY_COMPANY_NAME, APPLICATION_COMPANY)
        COMPANY_LINK = GetAppConfigValue(CONFIG_KEY_COMPANY_LINK, "www.gartelor.eu")
        CONFIG_VERSION = GetAppConfigValue(CONFIG_KEY_CONFIG_VERSION, "")
    End Sub

    ''' <summary>
    ''' Returns the configured value whenever the key is present, even if it is an empty string. The
    ''' default applies only when the key is missing.
    ''' </summary>
    Private Function GetAppConfigValue(key As String, defaultValue As String) As String
        Dim value As String = Nothing
        If GetAppConfigString(key, value) Then
            Return value
        End If
        Return defaultValue
    End Function

    ''' <summary>
    ''' Gets the value of the key if it exists.
    ''' </summary>
    ''' <param name="key">Key to search for</param>
    ''' <param name="value">Value associated to the key</param>
    ''' <returns>True if the key exists and has a value</returns>
    Private Function GetAppConfigString(key As String, ByRef value As String) As Boolean
        value = ""
        ' With no appSettings entries at all, the lookup is skipped and value stays "".
        If Configuration.ConfigurationManager.AppSettings.HasKeys = False Then
            Return False
        End If
        value = Configuration.ConfigurationManager.AppSettings(key)
        If value IsNot Nothing Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the trial days left, counted from the last write time of a marker file in the common
    ''' application data folder. If the file's content differs from APPLICATION_VERSION, the file is
    ''' deleted and rewritten, which restarts the count. On any exception the error is logged and
    ''' the function returns the Integer default 0.
    ''' </summary>
    Private Function GetDaysLeft() As Integer
        Dim sr As IO.StreamReader = Nothing
        Try
            Dim str As String
            Dim configFile As String = IO.Path.Combine(Application.CommonAppDataPath, "TraceDrawer.data")
            If IO.File.Exists(configFile) Then
                sr = New IO.StreamReader(configFile)
                str = sr.ReadToEnd()
                str = str.Trim
                sr.Close()
                If Not str.ToUpper.Equals(APPLICATION_VERSION.ToUpper) Then
                    IO.File.Delete(configFile)
                    CreateTrialFile(configFile)
                End If
            Else
                CreateTrialFile(configFile)
            End If
            ' Example: written 30.5 days ago, Days is 30, so 90 - 30 = 60 days left. If
            ' CreateTrialFile failed, GetLastWriteTime yields a very old placeholder time for the
            ' missing file, the result is negative and main reports expiry.
            Dim dt As DateTime = IO.File.GetLastWriteTime(configFile)
            Dim left As Integer = _trialPeriod - Now.Subtract(dt).Days
            Return left
        Catch ex As Exception
            _log.ExceptionLog(ex)
        Finally
            If sr IsNot Nothing Then
                sr.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes only the version text. A failure is logged and not rethrown, so the caller carries on
    ''' with whatever state the file is in.
    ''' </summary>
    Private Sub CreateTrialFile(ByVal filename As String)
        Dim sw As IO.StreamWriter = Nothing
        Try
            sw = New IO.StreamWriter(filename)
            sw.Write(APPLICATION_VERSION)
            sw.Close()
        Catch ex As Exception
            _log.ExceptionLog(ex)
        Finally
            If sw IsNot Nothing Then
                sw.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Cuts the single bracketed key that contains the format's company license code out of the
    ''' full license text. When the code is absent, it returns the master key if the text holds it,
    ''' otherwise "". Example: in "&lt;AB-CD&gt;&lt;EF-GH&gt;" with code "EF" at index 8, the start
    ''' becomes 7, "&gt;" is found at 13, and Substring(7, 7) gives "&lt;EF-GH&gt;".
    ''' </summary>
    Public Function GetLicenseString(ByVal format As IOpenFormat) As String
        Dim oResult As String

        Dim oLicense As String = GetLicenseString()
        Dim nCompanyIndex = oLicense.IndexOf(format.CompanyLicenseCode)
        If nCompanyIndex < 0 Then
            If oLicense.Contains(LicenseCheck.GetMasterKey) Then
                Return LicenseCheck.GetMasterKey
            Else
                Return ""
            End If
        End If

        ' Assumes the code comes right after the "<" that opens its key.
        nCompanyIndex -= 1 ' Add the '<'

        Dim nEndPos = oLicense.IndexOf(">", nCompanyIndex)

        oResult = oLicense.Substring(nCompanyIndex, (nEndPos - nCompanyIndex + 1))
        Return oResult.Trim()
    End Function

    ''' <summary>
    ''' Returns "" when the subkey or the value is missing. Otherwise it returns the stored value as
    ''' a string.
    ''' </summary>
    Public Function GetLicenseString() As String
        Dim regKey As Microsoft.Win32.RegistryKey
        regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REGISTY_KEY_SOFTWARE & "\Gartelor Instruments AB\TraceDrawer")
        If regKey Is Nothing Then
            Return ""
        End If
        Return regKey.GetValue(REGISTY_KEY_LICENSE, "")
    End Function

    ''' <summary>
    ''' CreateSubKey opens the subkey if it exists or creates it, so a later GetLicenseString finds
    ''' the value written here. Writing under LocalMachine needs registry write access there.
    ''' </summary>
    Public Sub SetLicenseString(ByVal license As String)
        Dim regKey As Microsoft.Win32.RegistryKey
        regKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(REGISTY_KEY_SOFTWARE)
        regKey = regKey.CreateSubKey("Gartelor Instruments AB\TraceDrawer")
        regKey.SetValue(REGISTY_KEY_LICENSE, license)
    End Sub

    ''' <summary>
    ''' Validates a text box and marks it red when invalid. Blank or whitespace-only text counts as
    ''' valid. The short-circuit OrElse skips parsing then, so in the ByRef variants the caller's
    ''' value is left unchanged.
    ''' </summary>
    Public Function CheckNumericInput(ByVal textbox As TextBox) As Boolean
        Dim dummy As Double = Nothing
        If textbox.Text.Trim = "" _
                OrElse StringToDouble(textbox.Text, dummy) Then
            textbox.ForeColor = TextBox.DefaultForeColor
            Return True
        Else
            textbox.ForeColor = Color.Red
            Return False
        End If
    End Function
    Public Function CheckNumericInput(ByVal textbox As TextBox, ByRef value As Double) As Boolean
        If textbox.Text.Trim = "" _
                OrElse StringToDouble(textbox.Text, value) Then
            textbox.ForeColor = TextBox.DefaultForeColor
            Return True
        Else
            textbox.ForeColor = Color.Red
            Return False
        End If
    End Function
    ''' <summary>
    ''' Parses through StringToInteger, so unit suffixes and decimals make the text invalid even
    ''' though StringToDouble would accept them.
    ''' </summary>
    Public Function CheckNumericInput(ByVal textbox As TextBox, ByRef value As Integer) As Boolean
        If textbox.Text.Trim = "" _
                OrElse StringToInteger(textbox.Text, value) Then
            textbox.ForeColor = TextBox.DefaultForeColor
            Return True
        Else
            textbox.ForeColor = Color.Red
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same rule as the Integer overload of CheckNumericInput. Value is optional, for callers that
    ''' only need the red or valid marking.
    ''' </summary>
    Public Function CheckIntegerInput(ByVal textbox As TextBox, Optional ByRef value As Integer = 0) As Boolean
        If textbox.Text.Trim = "" _
                OrElse StringToInteger(textbox.Text, value) Then
            textbox.ForeColor = TextBox.DefaultForeColor
            Return True
        Else
            textbox.ForeColor = Color.Red
            Return False
        End If
    End Function

    ''' <summary>
    ''' Looks up itemName in the named resource file of the executing assembly. It returns Nothing
    ''' when the item is absent, and turns the two-character sequence "/n" into a line feed, so
    ''' resource texts can hold line breaks.
    ''' </summary>
    Private Function GetMessage(resourceFileName As String, itemName As String) As String
        Try
            Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim myResources As New System.Resources.ResourceManager(resourceFileName, myAssembly)

            Dim sMessage As String = myResources.GetString(itemName)
            If sMessage IsNot Nothing Then
                sMessage = sMessage.Replace("/n", vbLf)
            End If
            Return sMessage

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' When no arguments are given, the message is formatted with 21 empty strings, so placeholders
    ''' {0} to {20} become blank instead of making String.Format throw.
    ''' </summary>
    Public Sub ShowMessage(resourceFileName As String, itemName As String, arguments() As String, style As MsgBoxStyle)
        Dim sMessage As String
        sMessage = GetMessage(resourceFileName, itemName)

        If arguments IsNot Nothing Then
            sMessage = String.Format(sMessage, arguments)
        Else
            sMessage = String.Format(sMessage, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If
        MsgBox(sMessage, style, APPLICATION_NAME)
    End Sub

    ''' <summary>
    ''' Fallback dialog for exceptions without a resource message: the full exception text, then the
    ''' arguments as "Arguments: {a, b}". The Substring drops the trailing ", " left by the loop.
    ''' </summary>
    Private Sub ShowMessage(ex As Exception, arguments() As String)
        Dim sMessage As String
        sMessage = ex.ToString

        If arguments IsNot Nothing Then
            sMessage = vbLf & sMessage & "Arguments: {"
            For nIndex = 0 To arguments.Length - 1
                sMessage &= arguments(nIndex) & ", "
            Next
            sMessage = sMessage.Substring(0, sMessage.Length - 2)
            sMessage &= "}"
        End If

        MsgBox(sMessage, MsgBoxStyle.Critical, APPLICATION_NAME)
    End Sub

    ''' <summary>
    ''' Logs first, then shows the resource message for the exception's Type when it is one of the
    ''' four custom exception types, otherwise the raw exception text.
    ''' </summary>
    Public Sub ShowExceptionMessage(ex As System.Exception, style As MsgBoxStyle)
        Dim sMessageFile As String = Nothing
        Dim type As String = Nothing
        _log.ExceptionLog(ex)
        If GetExceptionType(ex, sMessageFile, type) Then
            ShowMessage(sMessageFile, type, Nothing, style)
            Return
        End If
        ShowMessage(ex, Nothing)
    End Sub

    Public Sub ShowExceptionMessage(ex As System.Exception, arguments() As String, style As MsgBoxStyle)
        Dim sMessageFile As String = Nothing
        Dim type As String = Nothing
        _log.ExceptionLog(ex, arguments)
        If GetExceptionType(ex, sMessageFile, type) Then
            ShowMessage(sMessageFile, type, arguments, style)
            Return
        End If
        ShowMessage(ex, arguments)
    End Sub

    ''' <summary>
    ''' The one- and two-argument overloads wrap their arguments into an array, so log, resource
    ''' message and fallback all see the same list.
    ''' </summary>
    Public Sub ShowExceptionMessage(ex As System.Exception, argument As String, style As MsgBoxStyle)
        Dim sMessageFile As String = Nothing
        Dim type As String = Nothing
        _log.ExceptionLog(ex, New String(0) {argument})
        If GetExceptionType(ex, sMessageFile, type) Then
            ShowMessage(sMessageFile, type, New String(0) {argument}, style)
            Return
        End If
        ShowMessage(ex, New String(0) {argument})
    End Sub

    Public Sub ShowExceptionMessage(ex As System.Exception, argument1 As String, argument2 As String, style As MsgBoxStyle)
        Dim sMessageFile As String = Nothing
        Dim type As String = Nothing
        _log.ExceptionLog(ex, New String(1) {argument1, argument2})
        If GetExceptionType(ex, sMessageFile, type) Then
            ShowMessage(sMessageFile, type, New String(1) {argument1, argument2}, style)
            Return
        End If
        ShowMessage(ex, New String(1) {argument1, argument2})
    End Sub

    ''' <summary>
    ''' Uses the exception's Type value, as text, as the resource item name, and picks the resource
    ''' file by exception class. Any other exception returns False with both outputs set to "".
    ''' </summary>
    Private Function GetExceptionType(ex As System.Exception, ByRef messageFile As String, ByRef type As String) As Boolean
        If TypeOf ex Is RunCollectionException Then
            type = CType(ex, RunCollectionException).Type.ToString
            messageFile = EXCEPTION_MESSAGES_RESX_RUN_COLLECTION
        ElseIf TypeOf ex Is RunException Then
            type = CType(ex, RunException).Type.ToString
            messageFile = EXCEPTION_MESSAGES_RESX_RUN
        ElseIf TypeOf ex Is CurveException Then
            type = CType(ex, CurveException).Type.ToString
            messageFile = EXCEPTION_MESSAGES_RESX_CURVE
        ElseIf TypeOf ex Is CurveIntervalException Then
            type = CType(ex, CurveIntervalException).Type.ToString
            messageFile = EXCEPTION_MESSAGES_RESX_CURVE_INTERVAL
        Else
            type = ""
            messageFile = ""
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Walks the inner-exception chain so an OutOfMemoryException wrapped at any depth gets the
    ''' short out-of-memory dialog instead of the full trace. A full garbage collection runs before
    ''' that dialog is created.
    ''' </summary>
    Public Sub OnException(ex As System.Exception)
        ' Create a trace entry;
        Dim eTmp As System.Exception = ex
        Do While eTmp IsNot Nothing
            If TypeOf eTmp Is OutOfMemoryException Then
                _log.ExceptionLog(ex)
                GC.Collect()
                MsgBox("The system is out of memory. The last operation might have failed." & _
                        vbLf & "Purge the undo stack, save and restart the application if possible.", MsgBoxStyle.Exclamation, APPLICATION_NAME)
                Exit Sub
            End If
            eTmp = eTmp.InnerException
        Loop


        If ex IsNot Nothing Then
            _log.ExceptionLog(ex)
            MsgBox(ex.ToString, MsgBoxStyle.Critical, APPLICATION_NAME)
        Else
            MsgBox("Exception is nothing", MsgBoxStyle.Critical, APPLICATION_NAME)
        End If
    End Sub

    ''' <summary>
    ''' Hands a document, such as a help file, to the system's opener. On Windows that is
    ''' Process.Start of the path. Elsewhere Mono does not start the opener for a document, so
    ''' xdg-open is started with the quoted path, its backslashes turned into "/". A missing opener
    ''' raises Win32Exception as Process.Start does.
    ''' </summary>
    Public Sub OpenDocument(ByVal path As String)
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Process.Start(path)
        Else
            Process.Start("xdg-open", """" & path.Replace("\", "/") & """")
        End If
    End Sub

    ''' <summary>
    ''' Replaces each channel with 255 minus its value and forces full opacity. Example: (10, 200,
    ''' 255) gives (245, 55, 0), whatever the input alpha was.
    ''' </summary>
    Public Function InvertColor(ByVal color As Color) As Color
        Dim r, g, b As Integer

        r = 255 - color.R
        g = 255 - color.G
        b = 255 - color.B
        Return Color.FromArgb(255, r, g, b)

    End Function

    ''' <summary>
    ''' Throwing wrapper around the current-culture parse with suffix support.
    ''' </summary>
    Public Function StringToDouble(text As String) As Double
        Dim dResult As Double
        If StringToDouble(text, dResult) Then
            Return dResult
        End If
        Throw New FormatException("Unable to convert string to double: """ & text & """")
    End Function

    Public Function StringToDouble(text As String, numberFormat As NumberFormatInfo) As Double
        Dim dResult As Double
        If StringToDouble(text, dResult, numberFormat) Then
            Return dResult
        End If
        Throw New FormatException("Unable to convert string to double: " & text)
    End Function

    ''' <summary>
    ''' Uses the current culture's number format.
    ''' </summary>
    Public Function StringToDouble(text As String, ByRef value As Double) As Boolean
        Return StringToDouble(text, value, False)
    End Function

    ''' <summary>
    ''' Parses a number that may end in one unit-prefix letter, which scales the result. The letters
    ''' are case-sensitive: "m" is 0.001 and "M" is 1000000. Example with "." as decimal separator:
    ''' "2.5k" has suffix "k", "2.5" parses to 2.5, and the result is 2500. Empty text sets value to
    ''' 0 and returns False. Any other trailing non-digit, such as "%", returns False.
    ''' </summary>
    Public Function StringToDouble(text As String, ByRef value As Double, numberFormat As NumberFormatInfo) As Boolean
        Dim sSuffix As String
        Dim bFoundSuffix As Boolean
        Dim dMultiplier As Double = 1D

        text = text.Trim
        If text.Length = 0 Then
            value = 0
            Return False
        End If

        ' Only the last character is tested, so "1e5" or "-3" parse as plain numbers through
        ' NumberStyles.Float.
        sSuffix = text.Substring(text.Length - 1)
        If Not IsNumeric(sSuffix) Then
            bFoundSuffix = True
            Select Case sSuffix
                Case "T" : dMultiplier = 1000000000000.0
                Case "G" : dMultiplier = 1000000000
                Case "M" : dMultiplier = 1000000
                Case "k" : dMultiplier = 1000
                Case "m" : dMultiplier = 0.001
                Case "u" : dMultiplier = 0.000001
                Case "n" : dMultiplier = 0.000000001
                Case "p" : dMultiplier = CALCULATION_ERROR
                ' A trailing separator such as "5." is accepted with multiplier 1. This case uses
                ' the current culture's separator even when another numberFormat was passed.
                Case NumberFormatInfo.CurrentInfo.NumberDecimalSeparator : dMultiplier = 1
                Case Else : Return False
            End Select
        End If

        Dim numFmtInf = numberFormat
        If bFoundSuffix Then
            If Not Double.TryParse(text.Trim.Substring(0, text.Length - 1), NumberStyles.Float, numFmtInf, value) Then
                Return False
            End If
        Else
            If Not Double.TryParse(text.Trim, NumberStyles.Float, numFmtInf, value) Then
                Return False
            End If
        End If
        value *= dMultiplier

        Return True
    End Function

    ''' <summary>
    ''' Picks the invariant or the current-culture format for the parse above.
    ''' </summary>
    Public Function StringToDouble(text As String, ByRef value As Double, useInvariantInfo As Boolean) As Boolean
        If useInvariantInfo Then
            Return StringToDouble(text, value, NumberFormatInfo.InvariantInfo)
        Else
            Return StringToDouble(text, value, NumberFormatInfo.CurrentInfo)
        End If
    End Function

    ''' <summary>
    ''' Lenient parse that returns 0 when nothing usable is found. If the whole text fails, the
    ''' first regex match is parsed instead. Example: "12.5 mV" fails on the "V" suffix, the regex
    ''' extracts "12.5", and 12.5 is returned.
    ''' </summary>
    Public Function ConvertToDouble(text As String, numberFormat As NumberFormatInfo) As Double
        Dim result As Double
        If StringToDouble(text, result, numberFormat) Then
            Return result
        ElseIf StringToDouble(System.Text.RegularExpressions.Regex.Match(text, "(\d*(.|,)?[\dE+-]+)").Value, result, numberFormat) Then
            Return result
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Two checks: the text must first pass StringToDouble, then Integer.Parse in the current
    ''' culture must accept the untouched text. "12" gives 12, while "2k" and "1.5" pass the first
    ''' check but fail the second, so they return False. Overflow also returns False.
    ''' </summary>
    Public Function StringToInteger(ByVal text As String, ByRef value As Integer) As Boolean
        Dim dValue As Double
        If Not StringToDouble(text, dValue) Then
            Return False
        End If
        Try
            value = Integer.Parse(text, Globalization.NumberStyles.Integer)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Function StringToInteger(ByVal text As String) As Integer
        Dim nResult As Integer
        If StringToInteger(text, nResult) Then
            Return nResult
        End If
        Throw New FormatException("Unable to convert string to integer: " & text)
    End Function

    ''' <summary>
    ''' Reads a manifest resource of the entry assembly by its full resource name. It returns
    ''' Nothing when no resource has that name.
    ''' </summary>
    Public Function GetBitmap(ByVal owner As Object, ByVal name As String) As Bitmap
        Dim s As System.IO.Stream = Nothing
        Dim bmp As Bitmap = Nothing
        Dim asm As System.Reflection.Assembly
        Dim ns As String

        Try
            asm = owner.GetType().Assembly
            ns = asm.GetName.Name.ToString()
            s = asm.GetManifestResourceStream(name)

            If s IsNot Nothing Then
                bmp = New Bitmap(s)
                s.Close()
            End If
            Return bmp
        Finally
            If s IsNot Nothing Then
                s.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds a cursor at half the image size. Pixels exactly equal to Color.Transparent are
    ''' remapped to transparentColor with alpha 0. The halved sizes come from Double division
    ''' converted to Integer, e.g. 32x32 gives 16x16. The icon handle is taken from a clone before
    ''' the intermediate bitmaps are disposed.
    ''' </summary>
    Public Function DrawPictureCursor(ByVal image As Bitmap, ByVal transparentColor As Color) As Cursor
        Dim cursorImage, bmpCursor As Image
        Dim cursorBitmap As Bitmap
        Dim callb As Image.GetThumbnailImageAbort = Nothing
        Dim ia As System.Drawing.Imaging.ImageAttributes
        Dim rcs, rcn As Imaging.ColorMap

        rcs = New Imaging.ColorMap
        rcn = New Imaging.ColorMap
        ia = New System.Drawing.Imaging.ImageAttributes

        rcs.NewColor = Color.FromArgb(0, transparentColor)
        rcs.OldColor = Color.Transparent

        ia.SetRemapTable(New System.Drawing.Imaging.ColorMap() {rcs, rcn})
        cursorImage = image.GetThumbnailImage(image.Width / 2, image.Height / 2, callb, IntPtr.Zero)

        bmpCursor = New Bitmap(cursorImage.Width, cursorImage.Height, System.Drawing.Imaging.PixelFormat.Format64bppArgb)

        Dim fgraf As Graphics = Graphics.FromImage(bmpCursor)
        ' The three destination points give an unskewed rectangle the size of bmpCursor. The image
        ' is copied at its size while the remap table in ia is applied.
        fgraf.DrawImage(cursorImage, New Point() {New Point(0, 0), New Point(bmpCursor.Width, 0), _
                                New Point(0, bmpCursor.Height)}, _
                                New Rectangle(0, 0, bmpCursor.Width, bmpCursor.Height), _
                                GraphicsUnit.Pixel, ia)

        cursorBitmap = CType(bmpCursor.Clone, Bitmap)
        DrawPictureCursor = New Cursor(cursorBitmap.GetHicon)

        cursorImage.Dispose()
        bmpCursor.Dispose()
        cursorBitmap.Dispose()
    End Function
End Module
End Namespace
