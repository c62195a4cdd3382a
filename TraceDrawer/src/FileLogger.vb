Imports System.Text
Imports System.IO
Imports System.Xml


'**************************************************************
' Class: FileLogger
'
' Description: The class is used for writing log/error files.
'
'**************************************************************
Public Class FileLogger
    'Variables/constants declaration.
    Private Const _NEW_LINE As String = Chr(13) & Chr(10)
    ''' <summary>
    ''' The XPath constants below are read from a root element named config.
    ''' </summary>
    Private Const _ERROR_FILE As String = "ERROR.log"
    Private Const _DEBUG_FILE As String = "DEBUG.log"
    Private Const _CONFIG_FILE As String = "log.config"
    Private Const _XML_IS_DEBUG_ENABLED As String = "config/debugEnabled"
    Private Const _XML_FILE_SIZE As String = "config/fileSize"
    Private Const _XML_NUMBER_OF_FILES As String = "config/numberOfFiles"
    Private Const _XML_PATH As String = "config/path"

    ''' <summary>
    ''' Set from the config file if it names a path, before the directory is created.
    ''' </summary>
    Private _logPath As String
    Private _exceptionLogFile As String
    Private _debugLogFile As String
    Private _isDebugEnabled As Boolean = False
    ''' <summary>
    ''' Size in bytes above which a log is rotated.
    ''' </summary>
    Private _fileSize As Integer = 500000
    ''' <summary>
    ''' Total file count per log, the current file included; a value of 1 or less turns rotation
    ''' off, so the file keeps growing.
    ''' </summary>
    Private _numberOfFiles As Integer = 2

    'Properties
    Public ReadOnly Property IsDebugEnabled() As Boolean
        Get
            Return _isDebugEnabled
        End Get
    End Property

#Region "Constructor"
    ''' <summary>
    ''' LoadConfig must run before the directory is created and the file names are built, so a
    ''' configured path takes effect.
    ''' </summary>
    Sub New()

        'Sets the log path for the logfile.
        _logPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Gartelor Instruments AB\TraceDrawer")
        'Load configuration file.
        LoadConfig()
        'Check if the location for log files exist.
        Try
            ' Creates the whole folder chain, and does nothing if it already exists.
            Directory.CreateDirectory(_logPath)
        Catch
            'Logging is not configured correctly, rollback of to default path.
            _logPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Gartelor Instruments AB\TraceDrawer")
            Try
                Directory.CreateDirectory(_logPath)
            Catch
            End Try
        End Try
        'Set the log filenames.
        _exceptionLogFile = Path.Combine(_logPath, _ERROR_FILE) '"ERROR.log"
        ' File names are fixed here from the final _logPath; later changes to the path would not
        ' move them.
        _debugLogFile = Path.Combine(_logPath, _DEBUG_FILE) '"DEBUG.log"

    End Sub
#End Region

#Region "Methods"

    Public Sub ExceptionLog(ByVal ex As System.Exception)
        ExceptionLog(ex, Nothing)
    End Sub
    ''' <summary>
    ''' Builds the entry once and writes it to the error log, and also to the debug log when debug
    ''' is on; with no Catch, IO failures reach the caller.
    ''' </summary>
    Public Sub ExceptionLog(ByVal ex As System.Exception, ByVal arguments As String())
        Dim logFileTextStream As StreamWriter = Nothing
        Dim logFileReader As StreamReader
        Dim tempText As StringBuilder = New StringBuilder
        Dim logText As StringBuilder = New StringBuilder

        Try
            tempText.Append(Now.ToShortDateString & " ")
            tempText.Append(Now.ToLongTimeString & " ERROR: ")
            tempText.Append(ex.ToString)
            tempText.Append(_NEW_LINE)
            If (Not arguments Is Nothing) Then
                Dim argument As String
                tempText.Append("Arguments: {")
                For Each argument In arguments
                    tempText.Append(argument)
                    tempText.Append(", ")
                Next
                ' Removes the separator after the last argument, so "a, b, " ends as "{a, b}".
                If arguments.Length > 0 Then tempText.Remove(tempText.Length - 2, 2)
                tempText.Append("}")
                tempText.Append(_NEW_LINE)
            End If
            ' The new entry goes first and the old contents follow, so each file lists the newest
            ' entry at the top and is rewritten in full on every call.
            logText.Append(tempText.ToString)
            'Check if logfile exist, if yes then open and read data.
            If File.Exists(_exceptionLogFile) Then
                'Read the logfile.
                logFileReader = New StreamReader(_exceptionLogFile)
                logText.Append(logFileReader.ReadToEnd().TrimEnd)
                logFileReader.Close()
            End If
            'Write data to the logfile.
            logFileTextStream = New StreamWriter(_exceptionLogFile, False)
            logFileTextStream.WriteLine(logText.ToString())
            logFileTextStream.Close()
            If _isDebugEnabled Then
                logText = New StringBuilder
                logText.Append(tempText.ToString)
                'Check if logfile exist, if yes then open and read data.
                If File.Exists(_debugLogFile) Then
                    'Read the logfile.
                    logFileReader = New StreamReader(_debugLogFile)
                    logText.Append(logFileReader.ReadToEnd().TrimEnd)
                    logFileReader.Close()
                End If
                'Write data to the logfile.
                logFileTextStream = New StreamWriter(_debugLogFile, False)
                logFileTextStream.WriteLine(logText.ToString())
                logFileTextStream.Close()
                ' Rotation is checked after the write, so the file that crosses the limit is the
                ' one rotated out.
                If _numberOfFiles > 1 Then
                    CheckLogFileSize(False)
                End If
            End If
            If _numberOfFiles > 1 Then
                CheckLogFileSize(True)
            End If
        Finally
            ' Closes the writer if a failure happened between opening and closing it.
            If Not logFileTextStream Is Nothing Then
                logFileTextStream.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing unless debug is enabled in the config; otherwise prepends one DEBUG entry, like
    ''' ExceptionLog.
    ''' </summary>
    Public Sub DebugLog(ByVal text As String)
        Dim logFileTextStream As StreamWriter = Nothing
        Dim logFileReader As StreamReader = Nothing
        Dim logText As StringBuilder = New StringBuilder

        Try
            If Not _isDebugEnabled Then
                Return 'Debug flag not active, so do nothing.
            End If
            logText.Append(Now.ToShortDateString & " ")
            logText.Append(Now.ToLongTimeString & " DEBUG: ")
            logText.Append(text)
            logText.Append(_NEW_LINE)
            'Check if logfile exist, if yes then open and read data.
            If File.Exists(_debugLogFile) Then
                'Read the logfile.
                logFileReader = New StreamReader(_debugLogFile)
                logText.Append(logFileReader.ReadToEnd().TrimEnd)
                logFileReader.Close()
            End If
            'Write data to the logfile.
            logFileTextStream = New StreamWriter(_debugLogFile, False)
            logFileTextStream.WriteLine(logText.ToString())
            logFileTextStream.Close()
            If _numberOfFiles > 1 Then
                CheckLogFileSize(False)
            End If
        Finally
            If Not logFileTextStream Is Nothing Then
                logFileTextStream.Close()
            End If
        End Try
    End Sub
    Private Sub LoadConfig()
        Try
            ' The config file is looked up next to the executable; without it all defaults stay.
            Dim configFile As String = Path.Combine(Application.StartupPath, _CONFIG_FILE)
            If File.Exists(configFile) Then
                Dim doc As XmlDocument
                Dim element As XmlNode
                doc = New XmlDocument
                ' No resolver, so external resources such as DTDs are not fetched while loading.
                doc.XmlResolver = Nothing
                doc.Load(configFile)
                element = doc.SelectSingleNode(_XML_IS_DEBUG_ENABLED)
                If Not element Is Nothing Then
                    Try
                        ' Each setting is parsed on its own and a bad value silently keeps the
                        ' default; CBool accepts "True", "False" or a number.
                        _isDebugEnabled = CBool(element.InnerText)
                    Catch ex As Exception
                    End Try
                End If
                element = doc.SelectSingleNode(_XML_FILE_SIZE)
                If Not element Is Nothing Then
                    Try
                        ' The configured size is in thousands of bytes; e.g. 500 gives 500000.
                        _fileSize = CInt(element.InnerText) * 1000
                    Catch ex As Exception
                    End Try
                End If
                element = doc.SelectSingleNode(_XML_NUMBER_OF_FILES)
                If Not element Is Nothing Then
                    Try
                        _numberOfFiles = CInt(element.InnerText)
                    Catch ex As Exception
                    End Try
                End If
                element = doc.SelectSingleNode(_XML_PATH)
                If Not element Is Nothing Then
                    Try
                        _logPath = element.InnerText
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Shifts numbered files up by one when the current log exceeds _fileSize; e.g. with 3 files,
    ''' ERROR.log2 is deleted, ERROR.log1 becomes ERROR.log2 and ERROR.log becomes ERROR.log1, and
    ''' the next write starts a fresh ERROR.log.
    ''' </summary>
    Private Sub CheckLogFileSize(ByVal exceptionLog As Boolean)
        Dim fi As FileInfo
        Dim i As Integer
        Dim file1 As String
        Dim file2 As String
        Try
            If exceptionLog Then
                file1 = _exceptionLogFile
            Else
                file1 = _debugLogFile
            End If
            fi = New FileInfo(file1)
            If fi.Length > _fileSize Then
                'Delete last file.
                file1 = LogFilePath(exceptionLog, _numberOfFiles - 1)
                ' Deleting the oldest file first frees its name, so File.Move does not fail on an
                ' existing target.
                If File.Exists(file1) = True Then
                    File.Delete(file1)
                End If
                'Move one file.
                For i = _numberOfFiles - 1 To 1 Step -1
                    file1 = LogFilePath(exceptionLog, i - 1)
                    If File.Exists(file1) Then
                        file2 = LogFilePath(exceptionLog, i)
                        File.Move(file1, file2)
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Number 0 gives the plain name; other numbers are appended after the extension, e.g. 2 gives
    ''' DEBUG.log2.
    ''' </summary>
    Private Function LogFilePath(ByVal exceptionLogFile As Boolean, ByVal fileNumber As Integer) As String
        Dim number As String = ""
        If fileNumber > 0 Then
            number = fileNumber.ToString
        End If
        If exceptionLogFile Then
            Return Path.Combine(_logPath, _ERROR_FILE & number)
        Else
            Return Path.Combine(_logPath, _DEBUG_FILE & number)
        End If
    End Function

#End Region

End Class
