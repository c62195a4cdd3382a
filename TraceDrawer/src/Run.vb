Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Xml.Serialization
Imports ZedGraph

''' <summary>
''' Holds one run of measured curves together with its named run properties, chart font and axis
''' settings, text-box and arrow annotations, and the intervals and events set on each curve. Every
''' editing method changes the shared lists and then sets _isDirty, and IsDirty also asks each
''' curve, annotation and chart setting, so one flag shows whether anything needs saving. Methods
''' that change the curve set or the x unit call Update when the instance is an IEvaluationTool, so
''' derived results stay in step. SaveXML and the XML constructor are inverse paths over the same
''' element layout, Clone makes a deep copy through binary serialization, and ExportFile and
''' ExportFileColumns write the visible curves as tab-separated text.
''' </summary>
<Serializable(), XmlInclude(GetType(Overlay)), XmlInclude(GetType(Curve))> Public Class Run
  Implements ICloneable, IDisposable

#Region " Enums and constants "

  ''' <summary>
  ''' Written as the Version attribute of every saved Run element.
  ''' </summary>
  Private Const _FILE_VERSION As String = "1"

  Public Enum AxisType
    Linear
    Log
  End Enum

  Public Enum XAxisUnits
    Days
    Hours
    Minutes
    Seconds
    Other
  End Enum

  Public Enum CurveColorBy
    Name
    Concentration
    Run
    AllSame
    Custom
  End Enum

  Public Enum MiniChartType
    Curves
    Bitmap
  End Enum

  ''' <summary>
  ''' One default property is created for every value except Unknown, which
  ''' GetMandatoryPropertyEnumValue returns for names that are not mandatory.
  ''' </summary>
  Public Enum MandatoryRunProperties
    Filename
    Instrument_type
    Instrument_id
    Solid_support
    Software
    Analysis_time
    Analysis_temp
    Unknown
  End Enum

  Public Const PROPERTY_FILENAME As String = "Filename"
  Public Const PROPERTY_TARGET_SYNONYMS As String = "Target synonyms"
  Public Const PROPERTY_LIGAND_SYNONYMS As String = "Ligand synonyms"

  Public Const PROPERTY_INSTRUMENT_TYPE As String = "Instrument type"
  Public Const PROPERTY_INSTRUMENT_ID As String = "Instrument id"
  Public Const PROPERTY_SOLID_SUPPORT As String = "Solid support"
  Public Const PROPERTY_SOFTWARE As String = "Software"
  Public Const PROPERTY_ANALYSIS_DATE As String = "Analysis date"
  Public Const PROPERTY_ANALYSIS_TEMP As String = "Analysis temp"

#End Region

#Region " Export constants "

  Public Const EXPORT_FILENAME As String = "Export filename"
  Public Const EXPORT_TIME As String = "Export time"
  Public Const EXPORT_RESULT_FILENAME As String = "Result filename"
  Public Const EXPORT_PLOT_NAME As String = "Plot name"
  Public Const EXPORT_X_LABEL As String = "Plot xlabel"
  Public Const EXPORT_Y_LABEL As String = "Plot ylabel"
  Public Const EXPORT_PROPERTY As String = "Property"

  Public Const EXPORT_CURVE As String = "Curve"
  Public Const EXPORT_CURVE_NAME As String = "Curve name"
  Public Const EXPORT_CURVE_PROTECTED As String = "Curve protected"
  Public Const EXPORT_CURVE_TYPE As String = "Curve type"
  Public Const EXPORT_CURVE_LIGAND As String = "Curve ligand"
  Public Const EXPORT_CURVE_CONCENTRATION As String = "Curve concentration (M)"
  ''' <summary>
  ''' Escaped form of EXPORT_CURVE_CONCENTRATION, so the parentheses match literally when the text
  ''' is used as a regular expression.
  ''' </summary>
  Public Const EXPORT_CURVE_CONCENTRATION_REGEX As String = "Curve concentration \(M\)"
  Public Const EXPORT_CURVE_TARGET As String = "Curve target"
  Public Const EXPORT_CURVE_DESCRIPTION As String = "Curve description"
  Public Const EXPORT_CURVE_EVENT As String = "Curve event"
  Public Const EXPORT_CURVE_X_VALUE As String = "X"
  Public Const EXPORT_CURVE_Y_VALUE As String = "Y"

  Private Const TAB As String = vbTab
  Private Const LF As String = vbCrLf

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Seeds _properties with one empty property per mandatory name in the "General" category, and
  ''' only Filename is read-only. Chart fonts and axis settings start as copies of the global
  ''' preferences, so later edits never reach the shared preference objects.
  ''' </summary>
  Public Sub New()

    MyBase.New()

    Dim type As MandatoryRunProperties
    Dim [readonly] As Boolean
    Dim prop As CustomProperty
    For Each type In System.Enum.GetValues(GetType(MandatoryRunProperties))
      If type <> MandatoryRunProperties.Unknown Then
        If type = MandatoryRunProperties.Filename Then
          [readonly] = True
        Else
          [readonly] = False
        End If
        prop = New CustomProperty(GetMandatoryPropertyName(type), "", [readonly], "General")
        _properties.Add(prop)
      End If
    Next
    _chartFonts = [Global]._preferences.ChartFontInfoClone
    _chartAxisInfo = [Global]._preferences.ChartAxisInfoClone

  End Sub

  ''' <summary>
  ''' The display name is the file name without folder or extension, so "run1.xml" gives "run1".
  ''' Fonts and axis info are cloned, so later changes by the caller don't reach this run.
  ''' </summary>
  Public Sub New(ByVal filename As String, ByVal allowCurveAdd As Boolean, ByVal chartFonts As ChartFontInfo, ByVal axisInfo As ChartAxisInfo)

    Me.New()
    _fileName = filename
    Me._displayName = System.IO.Path.GetFileNameWithoutExtension(filename)
    _allowCurvesToBeAdded = allowCurveAdd
    _chartFonts = CType(chartFonts.Clone, ChartFontInfo)
    Me._chartAxisInfo = CType(axisInfo.Clone, ChartAxisInfo)

  End Sub

  Public Sub New(ByVal filename As String, ByVal allowCurveAdd As Boolean, ByVal description As String, ByVal chartFonts As ChartFontInfo, ByVal axisInfo As ChartAxisInfo)

    Me.New(filename, allowCurveAdd, chartFonts, axisInfo)
    _description = description

  End Sub

  ''' <summary>
  ''' Keeps the caller's ArrayList object itself as _curves, so later changes the caller makes to
  ''' that list show up in this run.
  ''' </summary>
  Public Sub New(ByVal filename As String, ByVal allowCurveAdd As Boolean, ByVal curves As ArrayList, ByVal chartFonts As ChartFontInfo, ByVal axisInfo As ChartAxisInfo)

    Me.New(filename, allowCurveAdd, chartFonts, axisInfo)
    _curves = curves

  End Sub

  Public Sub New(ByVal filename As String, ByVal allowCurveAdd As Boolean, ByVal curves As ArrayList, ByVal description As String, ByVal chartFonts As ChartFontInfo, ByVal axisInfo As ChartAxisInfo)

    Me.New(filename, allowCurveAdd, curves, chartFonts, axisInfo)
    _description = description

  End Sub

  ''' <summary>
  ''' _properties is replaced with an empty list after Me.New, so the properties read from XML take
  ''' the place of the default mandatory ones instead of being added beside them.
  ''' </summary>
  Public Sub New(ByVal runNode As XmlElement, ByVal progressForm As ProgressForm)

    Me.New()
    _properties = New ArrayList
    ParseRunXMLNode(runNode, progressForm)

  End Sub

#End Region

#Region " Public methods "

  ''' <summary> A serialization and deserialization clone </summary>
  ''' <remarks> This method is mandatory for the ICloneable interface.  </remarks>
  ''' <exception cref="RunException"></exception>
  Public Overridable Function Clone() As Object Implements System.ICloneable.Clone

    ' Serializes the whole object graph to memory and reads it back, which gives a deep copy of
    ' curves, properties and annotations. Every reachable object must be serializable. _isDirty is
    ' NonSerialized, so the copy's own flag starts False. Any failure is wrapped as a
    ' FailedToCloneRun RunException.
    Dim binForm As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
    Dim oStream As System.IO.MemoryStream = Nothing
    Try
      oStream = New System.IO.MemoryStream
      binForm = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
      binForm.Serialize(oStream, Me)
      oStream.Position = 0
      Return CType(binForm.Deserialize(oStream), Run)
    Catch ex As Exception
      Throw New RunException(RunException.RunExceptionType.FailedToCloneRun, ex)
    Finally
      oStream.Close()
      oStream = Nothing
    End Try

  End Function

  ''' <summary>
  ''' Produces a deep copy that has the same properties, settings and annotations but no curves.
  ''' RemoveAllCurves also marks the copy dirty and updates it if it is an evaluation tool.
  ''' </summary>
  Public Function CloneForReference() As Run

    Dim runClone As Run = CType(Clone(), Run)
    runClone.RemoveAllCurves()
    Return runClone

  End Function

  ''' <summary>
  ''' ID and FilenameIncludingPath both return _fileName, so the copy gets a new identity as well as
  ''' a new file name.
  ''' </summary>
  Public Overridable Function Clone(ByVal filename As String) As Run

    Dim myClone As Run = CType(Clone(), Run)
    myClone._fileName = filename
    Return myClone

  End Function

  ''' <summary>
  ''' Disposes every curve but leaves them in _curves.
  ''' </summary>
  Public Overridable Sub Dispose() Implements System.IDisposable.Dispose

    Dim curve As Curve

    For Each curve In _curves
      curve.Dispose()
    Next

  End Sub

  ''' <summary>
  ''' Saved as the MinichartColor attribute in ARGB integer form.
  ''' </summary>
  Public Property MarkColor() As System.Drawing.Color
    Get
      Return _markColor
    End Get
    Set(ByVal Value As System.Drawing.Color)

      _markColor = Value
      _isDirty = True

    End Set
  End Property

#End Region

#Region " Chart settings "

  Public ReadOnly Property MiniatureChartType() As MiniChartType
    Get

      Return _miniChartType

    End Get
  End Property

  ''' <summary>
  ''' The base class always returns Nothing. Derived types can override it to supply an image.
  ''' </summary>
  Public Overridable ReadOnly Property MiniatureChartBitmap() As Bitmap
    Get
      Return Nothing
    End Get
  End Property

  Public Overridable ReadOnly Property AllowZoom() As Boolean
    Get

      Return True

    End Get
  End Property

  Public Overridable ReadOnly Property TextBoxes() As ArrayList
    Get

      Return _chartTextBoxes

    End Get
  End Property

  Public Overridable ReadOnly Property Arrows() As ArrayList
    Get

      Return _chartArrows

    End Get
  End Property

  ''' <summary>
  ''' The getter returns the stored object itself, so a caller's changes to it go straight into this
  ''' run. The setter stores a clone.
  ''' </summary>
  Public Property AxisInfo() As ChartAxisInfo
    Get

      Return _chartAxisInfo

    End Get
    Set(ByVal Value As ChartAxisInfo)

      _chartAxisInfo = CType(Value.Clone, ChartAxisInfo)

    End Set
  End Property

  Public Property ChartFonts() As ChartFontInfo
    Get

      Return _chartFonts

    End Get
    Set(ByVal Value As ChartFontInfo)

      _chartFonts = CType(Value.Clone, ChartFontInfo)
      _isDirty = True

    End Set
  End Property

#End Region

#Region " Public properties "

  Public Overridable ReadOnly Property DataType() As String
    Get

      Return "Run"

    End Get
  End Property

  ''' <summary>
  ''' Taken from RunCollection for the Run data type. Derived types can override it to use their own
  ''' colour.
  ''' </summary>
  Public Overridable ReadOnly Property BackgroundColor() As System.Drawing.Color
    Get

      Return RunCollection.BackgroundColor(RunCollection.DataType.Run)

    End Get
  End Property

  ''' <summary>
  ''' Reads True as soon as any curve reports a removed event or interval. Setting the property
  ''' writes the same value to every curve.
  ''' </summary>
  Public Property RemovedCurveInterval() As Boolean
    Get

      Dim curve As Curve
      For Each curve In _curves
        If curve.RemovedCurveEventOrInterval Then
          Return True
        End If
      Next

      Return False

    End Get
    Set(ByVal Value As Boolean)

      Dim curve As Curve
      For Each curve In _curves
        curve.RemovedCurveEventOrInterval = Value
      Next

    End Set
  End Property

  ''' <summary>
  ''' Setting the value recolours all curves at once through UpdateCurveColors.
  ''' </summary>
  Public Property ColorBy() As CurveColorBy
    Get

      Return _colorBy

    End Get
    Set(ByVal Value As CurveColorBy)

      _colorBy = Value
      UpdateCurveColors()

    End Set
  End Property

  ''' <summary>
  ''' Only the unit and the label change here, and the curve data is not rescaled; SetXAXisUnit
  ''' rescales the data and then goes through this setter. A time unit rewrites the label, so Hours
  ''' gives "Time (Hours)". Other leaves the current label as it is.
  ''' </summary>
  Public Overridable Property XAxisUnit() As XAxisUnits
    Get

      Return _xAxisUnit

    End Get
    Set(ByVal Value As XAxisUnits)

      _xAxisUnit = Value
      Select Case _xAxisUnit
        Case Run.XAxisUnits.Days, Run.XAxisUnits.Hours, Run.XAxisUnits.Minutes, Run.XAxisUnits.Seconds
          _xAxisLabel = String.Format("Time ({0})", _xAxisUnit.ToString)

        Case Run.XAxisUnits.Other

      End Select

      If TypeOf Me Is IEvaluationTool Then
        CType(Me, IEvaluationTool).Update()
      End If

      _isDirty = True

    End Set
  End Property

  ''' <summary>
  ''' Not overridable, so it always returns the stored unit even where a derived type overrides
  ''' XAxisUnit.
  ''' </summary>
  Public ReadOnly Property XAxisBaseUnit() As XAxisUnits
    Get

      Return _xAxisUnit

    End Get
  End Property

  Public Overridable Property XAxisLabel() As String
    Get

      Return _xAxisLabel

    End Get
    Set(ByVal Value As String)

      _xAxisLabel = Value
      _isDirty = True

    End Set
  End Property

  ''' <summary>
  ''' Backed by the LogScale flag of the x axis in the chart axis info, not by a field of its own.
  ''' </summary>
  Public Property XAxisType() As AxisType
    Get

      If _chartAxisInfo.XAxisInfo.LogScale Then
        Return AxisType.Log
      Else
        Return AxisType.Linear
      End If

    End Get
    Set(ByVal Value As AxisType)

      If Value = AxisType.Log Then
        _chartAxisInfo.XAxisInfo.LogScale = True
      Else
        _chartAxisInfo.XAxisInfo.LogScale = False
      End If

    End Set
  End Property

  Public Overridable Property YAxisLabel() As String
    Get

      Return _yaxisLabel

    End Get
    Set(ByVal Value As String)

      _yaxisLabel = Value
      _isDirty = True

    End Set
  End Property

  Public Property YAxisType() As AxisType
    Get

      If _chartAxisInfo.YAxisInfo.LogScale Then
        Return AxisType.Log
      Else
        Return AxisType.Linear
      End If

    End Get
    Set(ByVal Value As AxisType)

      If Value = AxisType.Log Then
        _chartAxisInfo.YAxisInfo.LogScale = True
      Else
        _chartAxisInfo.YAxisInfo.LogScale = False
      End If

    End Set
  End Property

  ''' <summary>
  ''' The getter returns True if any curve, the chart fonts, the axis info, a text box or an arrow
  ''' is dirty, and otherwise returns the run's own flag. Setting False clears every one of those
  ''' flags. Setting True sets only the run's own flag.
  ''' </summary>
  Public Property IsDirty() As Boolean
    Get

      Dim curve As Curve
      Dim textBox As ChartTextBox
      Dim arrow As ChartArrow

      For Each curve In _curves
        If curve.IsDirty Then
          Return True
        End If
      Next

      If _chartFonts.IsDirty Then Return True
      If _chartAxisInfo.IsDirty Then Return True

      For Each textBox In _chartTextBoxes
        If textBox.IsDirty Then
          Return True
        End If
      Next

      For Each arrow In _chartArrows
        If arrow.IsDirty Then
          Return True
        End If
      Next

      Return _isDirty

    End Get
    Set(ByVal Value As Boolean)

      _isDirty = Value
      If Not _isDirty Then
        Dim curve As Curve
        For Each curve In _curves
          curve.IsDirty = False
        Next

        _chartFonts.IsDirty = False
        _chartAxisInfo.IsDirty = False

        Dim arrow As ChartArrow
        For Each arrow In _chartArrows
          arrow.IsDirty = False
        Next

        Dim textBox As ChartTextBox
        For Each textBox In _chartTextBoxes
          textBox.IsDirty = False
        Next
      End If

    End Set
  End Property

  Public Property DisplayName() As String
    Get

      Return _displayName

    End Get
    Set(ByVal Value As String)
      _displayName = Value
      _isDirty = True
    End Set
  End Property

  ''' <summary>
  ''' Gives only the name and extension from _fileName. FilenameIncludingPath and ID return the full
  ''' stored value.
  ''' </summary>
  Public ReadOnly Property Filename() As String
    Get

      Return System.IO.Path.GetFileName(_fileName)

    End Get
  End Property

  Public ReadOnly Property FilenameIncludingPath() As String
    Get

      Return _fileName

    End Get
  End Property

  Public ReadOnly Property ID() As String
    Get

      Return _fileName

    End Get
  End Property

  Public Property Description() As String
    Get

      Return _description

    End Get
    Set(ByVal Value As String)

      _description = Value
      _isDirty = True

    End Set
  End Property

  ''' <summary>
  ''' Builds a new list of curve clones by going through the overridable Curves property, so
  ''' changing these copies leaves the run untouched.
  ''' </summary>
  Public ReadOnly Property ClonedCurves() As ArrayList
    Get

      Dim orgCurve As Curve, newCurve As Curve
      Dim myCurveClones As New ArrayList

      For Each orgCurve In Curves
        newCurve = CType(orgCurve.Clone, Curve)
        myCurveClones.Add(newCurve)
      Next

      Return myCurveClones

    End Get
  End Property

  Public Overridable ReadOnly Property Curves() As ArrayList
    Get

      Return _curves

    End Get
  End Property

#End Region

#Region " Wierd functions "

  ''' <summary>
  ''' Flattens the intervals of every curve into one new list, in curve order.
  ''' </summary>
  Public ReadOnly Property CurveIntervals() As ArrayList
    Get

      Dim returnList As New ArrayList
      Dim curve As Curve
      For Each curve In _curves
        returnList.AddRange(curve.CurveIntervals)
      Next
      Return returnList

    End Get
  End Property

  Public Property AllowCurveAdd() As Boolean
    Get

      Return _allowCurvesToBeAdded

    End Get
    Set(ByVal Value As Boolean)

      _allowCurvesToBeAdded = Value

    End Set
  End Property

  Public ReadOnly Property GetPropertyNames() As ArrayList
    Get

      Dim returnList As New ArrayList
      Dim prop As CustomProperty
      For Each prop In _properties
        returnList.Add(prop.Name)
      Next
      Return returnList

    End Get
  End Property

  ''' <summary>
  ''' Property lookup here is case-sensitive and returns Nothing when no property has that name.
  ''' </summary>
  Default Public ReadOnly Property GetProperty(ByVal name As String) As CustomProperty
    Get

      Dim myProp As CustomProperty = Nothing
      If FindProperty(name, myProp) Then
        Return myProp
      Else
        Return Nothing
      End If

    End Get
  End Property

  Default Public ReadOnly Property GetProperty(ByVal name As String, ByVal caseSensitive As Boolean) As CustomProperty
    Get

      Dim myProp As CustomProperty = Nothing
      If FindProperty(name, myProp, caseSensitive) Then
        Return myProp
      Else
        Return Nothing
      End If

    End Get
  End Property

  Default Public ReadOnly Property GetProperty(ByVal type As MandatoryRunProperties) As CustomProperty
    Get

      Dim myProp As CustomProperty = Nothing
      If FindProperty(GetMandatoryPropertyName(type), myProp) Then
        Return myProp
      Else
        Return Nothing
      End If

    End Get
  End Property

  ''' <summary>
  ''' Gives an empty string when the mandatory property is absent, so the export header always has a
  ''' value column.
  ''' </summary>
  ReadOnly Property GetPropertyValueString(ByVal type As MandatoryRunProperties) As String
    Get

      Dim myProp As CustomProperty = Nothing
      If FindProperty(GetMandatoryPropertyName(type), myProp) Then
        Return myProp.Value.ToString
      Else
        Return ""
      End If

    End Get
  End Property

  ''' <summary>
  ''' When setReadOnly is True, the stored properties themselves are marked read-only before
  ''' cloning, so the change lasts on this run. Only the clones go into the returned collection.
  ''' </summary>
  ReadOnly Property GetPropertyCollection(ByVal setReadOnly As Boolean) As CustomPropertiesCollection
    Get

      Dim returnCollection As New CustomPropertiesCollection
      Dim prop As CustomProperty
      Dim propClone As CustomProperty

      For Each prop In _properties
        If setReadOnly Then
          prop.IsReadOnly = True
        End If
        propClone = CType(prop.Clone, CustomProperty)
        returnCollection.Add(propClone)
      Next

      Return returnCollection

    End Get
  End Property

  ''' <summary>
  ''' The whole text is built in memory and then written in one go, replacing any file at path. The
  ''' output has header lines, seven mandatory property lines, and then for each visible curve a
  ''' block of metadata lines followed by X/Y pairs.
  ''' </summary>
  Public Sub ExportFile(ByVal path As String)

    Dim fileName As String = path

    'Build text first in a writer.
    Dim runLib As New System.Text.StringBuilder
    Dim numberOfCurves As Integer = 0
    Dim curve As Curve
    Dim i As Integer
    Dim prop As CustomProperty = Nothing
    Dim w As IO.StreamWriter = Nothing

    Try
      ' print the head
      runLib.Append(EXPORT_FILENAME & vbTab & fileName & vbCrLf)
      runLib.Append(EXPORT_TIME & vbTab & Now.ToShortDateString & " " & Now.ToShortTimeString & vbCrLf)
      runLib.Append(EXPORT_RESULT_FILENAME & vbTab & [Global]._runCollection.FileName & " - " & Me.DisplayName & vbCrLf)
      runLib.Append(EXPORT_PLOT_NAME & vbTab & Me.DisplayName & vbCrLf)
      ' Uses the short unit name, for example "Time (min)", and not XAxisLabel. The unit Other
      ' gives "Time ()".
      runLib.Append(EXPORT_X_LABEL & vbTab & "Time (" & GetXUnitShortName(Me.XAxisUnit) & ")" & vbCrLf)
      runLib.Append(EXPORT_Y_LABEL & vbTab & Me.YAxisLabel() & vbCrLf)

      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_temp) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Analysis_temp) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_time) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Analysis_time) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Filename) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_id) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Instrument_id) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_type) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Instrument_type) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Software) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Software) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Solid_support) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Solid_support) & vbCrLf)

      For Each curve In Me.Curves
        If curve.Visible Then

          ' numberOfCurves counts only visible curves and starts at 0, so block numbers have no
          ' gaps.
          runLib.Append(EXPORT_CURVE & vbTab & numberOfCurves.ToString & vbCrLf)
          runLib.Append(EXPORT_CURVE_NAME & vbTab & curve.Name & vbCrLf)
          runLib.Append(EXPORT_CURVE_PROTECTED & vbTab & "FALSE" & vbCrLf)
          runLib.Append(EXPORT_CURVE_TYPE & vbTab & "Curve" & vbCrLf)

          runLib.Append(EXPORT_CURVE_LIGAND & vbTab & curve.Ligand & vbCrLf)
          runLib.Append(EXPORT_CURVE_CONCENTRATION & vbTab & curve.LigandConcentration.ToString("0.0000E0") & vbCrLf)
          runLib.Append(EXPORT_CURVE_TARGET & vbTab & curve.Target & vbCrLf)
          runLib.Append(EXPORT_CURVE_DESCRIPTION & vbTab & curve.Description & vbCrLf)

          runLib.Append(EXPORT_CURVE_X_VALUE & vbTab & EXPORT_CURVE_Y_VALUE & vbCrLf)
          For i = 0 To curve.XArray.Length - 1
            ' Both values use scientific format in the current culture, so 1234.5 becomes
            ' "1.2345E3". XArray and YArray are read at the same index, so every curve needs
            ' YArray to be at least as long as XArray.
            runLib.Append(curve.XArray(i).ToString("0.0000E0") & vbTab & curve.YArray(i).ToString("0.0000E0") & vbCrLf)
          Next
          numberOfCurves += 1

        End If
      Next

      'Write all text at once.
      w = New IO.StreamWriter(fileName, False)
      w.Write(runLib.ToString)
      w.Flush()

    Catch ex As Exception
      Throw ex

    Finally
      ' Close the writers
      If w IsNot Nothing Then w.Close()

    End Try

  End Sub

  ''' <summary>
  ''' Writes the same header as ExportFile, but places the curves side by side. Each visible curve
  ''' takes two columns: nine metadata rows show a label and its value, and then come X and Y data
  ''' rows.
  ''' </summary>
  Public Sub ExportFileColumns(ByVal path As String)

    Dim fileName As String = path

    'Build text first in a writer.
    Dim runLib As New System.Text.StringBuilder
    Dim numberOfCurves As Integer = 0
    Dim curve As Curve
    Dim i As Integer
    Dim index As Integer
    Dim prop As CustomProperty = Nothing
    Dim numberOfPoints As Integer
    Dim w As IO.StreamWriter = Nothing

    Try
      ' print the head
      runLib.Append(EXPORT_FILENAME & vbTab & fileName & vbCrLf)
      runLib.Append(EXPORT_TIME & vbTab & Now.ToShortDateString & " " & Now.ToShortTimeString & vbCrLf)
      runLib.Append(EXPORT_RESULT_FILENAME & vbTab & [Global]._runCollection.FileName & " - " & Me.DisplayName & vbCrLf)
      runLib.Append(EXPORT_PLOT_NAME & vbTab & Me.DisplayName & vbCrLf)
      runLib.Append(EXPORT_X_LABEL & vbTab & "Time (" & GetXUnitShortName(Me.XAxisUnit) & ")" & vbCrLf)
      runLib.Append(EXPORT_Y_LABEL & vbTab & Me.YAxisLabel() & vbCrLf)

      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_temp) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Analysis_temp) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_time) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Analysis_time) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Filename) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_id) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Instrument_id) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_type) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Instrument_type) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Software) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Software) & vbCrLf)
      runLib.Append(EXPORT_PROPERTY & " " & Me.GetMandatoryPropertyName(Run.MandatoryRunProperties.Solid_support) & vbTab & Me.GetPropertyValueString(Run.MandatoryRunProperties.Solid_support) & vbCrLf)

      ' print the curve information
      For i = 0 To 8
        index = 0
        For Each curve In Me.Curves
          If curve.Visible Then
            ' index is the curve's position in the whole list, hidden curves included.
            runLib.Append(GetCurveProperty(i, index, curve) & vbTab)
            If curve.NumberOfPoints > numberOfPoints Then
              numberOfPoints = curve.NumberOfPoints
            End If
          End If
          index += 1
        Next
        runLib.Remove(runLib.Length - 1, 1)
        runLib.Append(vbCrLf)
      Next
      ' print the data
      For i = 0 To numberOfPoints - 1
        For Each curve In Me.Curves
          If curve.Visible Then
            If i < curve.NumberOfPoints Then
              runLib.Append(curve.XArray(i).ToString("0.0000E0") & vbTab & curve.YArray(i).ToString("0.0000E0") & vbTab)
            Else
              runLib.Append(vbTab & vbTab)
            End If
          End If
        Next
        runLib.Remove(runLib.Length - 1, 1)
        runLib.Append(vbCrLf)
      Next

      'Write all text at once.
      w = New IO.StreamWriter(fileName, False)
      w.Write(runLib.ToString)
      w.Flush()

    Catch ex As Exception
      Throw ex

    Finally
      ' Close the writers
      If w IsNot Nothing Then w.Close()

    End Try

  End Sub

  ''' <summary>
  ''' Gives the label and value cells for metadata row id, in the same order as one curve block in
  ''' ExportFile. Row 8 holds the X and Y column headings.
  ''' </summary>
  Private Function GetCurveProperty(ByVal id As Integer, ByVal curveNumber As Integer, ByVal curve As Curve) As String

    Select Case id
      Case 0
        Return EXPORT_CURVE & vbTab & curveNumber.ToString
      Case 1
        Return EXPORT_CURVE_NAME & vbTab & curve.Name
      Case 2
        Return EXPORT_CURVE_PROTECTED & vbTab & "FALSE"
      Case 3
        Return EXPORT_CURVE_TYPE & vbTab & "Curve"
      Case 4
        Return EXPORT_CURVE_LIGAND & vbTab & curve.Ligand
      Case 5
        Return EXPORT_CURVE_CONCENTRATION & vbTab & curve.LigandConcentration.ToString("0.0000E0")
      Case 6
        Return EXPORT_CURVE_TARGET & vbTab & curve.Target
      Case 7
        Return EXPORT_CURVE_DESCRIPTION & vbTab & curve.Description
      Case 8
        Return EXPORT_CURVE_X_VALUE & vbTab & EXPORT_CURVE_Y_VALUE
      Case Else
        Throw New Exception("Unknown property id")
    End Select

  End Function

  ''' <summary>
  ''' Maps the run's axis enum onto the ZedGraph enum of the same name.
  ''' </summary>
  Public Shared Function ZedgraphAxisType(ByVal type As AxisType) As ZedGraph.AxisType

    Select Case type
      Case AxisType.Linear
        Return ZedGraph.AxisType.Linear
      Case AxisType.Log
        Return ZedGraph.AxisType.Log
      Case Else
        Throw New Exception("Unknown axis type")
    End Select

  End Function

  ''' <summary>
  ''' Empty here. Derived types can override this to adjust the full chart after it has been
  ''' updated.
  ''' </summary>
  Public Overridable Sub ModifyChartAfterChartUpdate(ByVal chart As ZedGraphControl)
  End Sub

  Public Overridable Sub ModifyChartAfterMiniatureUpdate(ByVal chart As ZedGraphControl)
  End Sub

  ''' <summary>
  ''' Moves the curves whose names are keys in moveCurveHash, keeping their current order, so that
  ''' they sit just above or just below destinationCurve.
  ''' </summary>
  Public Sub MoveCurves(ByVal moveCurveHash As Hashtable, ByVal destinationCurve As Curve, ByVal above As Boolean)

    ' 1. Find valid curves.
    Dim movingCurves As New ArrayList
    Dim curve As Curve
    For Each curve In _curves
      If moveCurveHash.ContainsKey(curve.Name) Then
        movingCurves.Add(curve)
      End If
    Next
    If movingCurves.Count = 0 Then
      Return
    End If

    ' 2. Find destinationIndex and if above
    Dim destinationIndex As Integer = _curves.IndexOf(destinationCurve)
    Dim orgIndex As Integer = _curves.IndexOf(movingCurves(0))
    If Not above Then
      destinationIndex += 1
    End If
    If destinationIndex < 0 Then
      destinationIndex = 0
    ElseIf destinationIndex > _curves.Count - 1 Then
      destinationIndex = _curves.Count
    End If

    ' 3. Move curves
    Dim tmpCurves As New ArrayList
    ' Rebuilds the list one item at a time. For each moving curve removed before the target,
    ' destinationIndex drops by one, because the list it measures is now shorter. Example:
    ' [A,B,C,D,E], moving B and D above E, start with index 4. A is kept, B is removed (index 3),
    ' C is kept, D is removed (index 2), and then B and D go in, giving [A,C,B,D,E].
    Do Until _curves.Count = 0 AndAlso movingCurves.Count = 0
      If tmpCurves.Count >= destinationIndex AndAlso movingCurves.Count > 0 Then
        tmpCurves.Add(movingCurves(0))
        movingCurves.RemoveAt(0)
        Continue Do
      End If

      If Not moveCurveHash.ContainsKey(CType(_curves(0), Curve).Name) Then
        tmpCurves.Add(_curves(0))
        _curves.RemoveAt(0)
      Else
        _curves.RemoveAt(0)
        destinationIndex -= 1
      End If
    Loop
    _curves = tmpCurves
    _isDirty = True

  End Sub

  Public Sub UpdateID(ByVal id As String)

    _fileName = id

  End Sub

  Public Function ContainsCurveName(ByVal name As String) As Boolean

    Dim tmpCurve As Curve = Nothing
    Return FindCurve(name, tmpCurve)

  End Function

  ''' <summary>
  ''' Adds "(n)" to the name, starting from 2, until the name is free, so "Curve" becomes "Curve(2)"
  ''' and then "Curve(3)" if that name is taken too.
  ''' </summary>
  Public Function GetUniqueCurveName(ByVal name As String) As String

    Dim lastindex As Integer = 1
    Dim newName As String
    'Check the original name
    If ContainsCurveName(name) = False Then
      Return name
    End If

    'loop until we find a unique name
    Do
      lastindex += 1
      newName = name & String.Format("({0})", lastindex.ToString)
    Loop Until ContainsCurveName(newName) = False

    Return newName

  End Function

  Public Shared Function GetUniqueCurveName(ByVal name As String, ByVal curveList As ArrayList) As String

    Dim lastindex As Integer = 1
    Dim newName As String
    'Check the original name
    If ContainsCurveName(name, curveList) = False Then
      Return name
    End If

    'loop until we find a unique name
    Do
      lastindex += 1
      newName = name & String.Format("({0})", lastindex.ToString)
    Loop Until ContainsCurveName(newName, curveList) = False

    Return newName

  End Function

  Public Shared Function GetUniqueCurveName(ByVal name As String, ByVal curveList As List(Of Curve)) As String

    Dim lastindex As Integer = 1
    Dim newName As String
    'Check the original name
    If ContainsCurveName(name, curveList) = False Then
      Return name
    End If

    'loop until we find a unique name
    Do
      lastindex += 1
      newName = name & String.Format("({0})", lastindex.ToString)
    Loop Until ContainsCurveName(newName, curveList) = False

    Return newName

  End Function

  ''' <summary>
  ''' Compares names with a case-sensitive String.Equals and stops at the first match.
  ''' </summary>
  Public Shared Function ContainsCurveName(ByVal name As String, ByVal curveList As ArrayList) As Boolean

    Dim curve As Curve
    For Each curve In curveList
      If curve.Name.Equals(name) Then
        Return True
      End If
    Next

    Return False

  End Function

  Public Shared Function ContainsCurveName(ByVal name As String, ByVal curveList As List(Of Curve)) As Boolean

    Dim curve As Curve
    For Each curve In curveList
      If curve.Name.Equals(name) Then
        Return True
      End If
    Next

    Return False

  End Function

  ''' <summary>
  ''' When containedByAllCurves is True, this returns the latest start of any curve, the first x
  ''' that every curve has reached. Otherwise it returns the earliest start. Starts of 0 and 5 give
  ''' 0 by default and 5 when the flag is set. With no curves it returns Double.MaxValue or
  ''' Double.MinValue.
  ''' </summary>
  Public Function GetMinCurveXValue(Optional ByVal containedByAllCurves As Boolean = False) As Double

    Dim curve As Curve
    Dim minXOfAllCurveStarts As Double = Double.MaxValue
    Dim maxXOfAllCurveStarts As Double = Double.MinValue

    For Each curve In _curves
      If curve.XMin < minXOfAllCurveStarts Then
        minXOfAllCurveStarts = curve.XMin
      End If
      If curve.XMin > maxXOfAllCurveStarts Then
        maxXOfAllCurveStarts = curve.XMin
      End If
    Next

    If containedByAllCurves Then
      Return maxXOfAllCurveStarts
    Else
      Return minXOfAllCurveStarts
    End If

  End Function

  ''' <summary>
  ''' Mirrors GetMinCurveXValue. When containedByAllCurves is True it returns the earliest curve
  ''' end, and otherwise the latest. With no curves it returns Double.MinValue or Double.MaxValue.
  ''' </summary>
  Public Function GetMaxCurveXValue(Optional ByVal containedByAllCurves As Boolean = False) As Double

    Dim myCurve As Curve
    Dim minXOfAllCurveEnds As Double = Double.MaxValue
    Dim maxXOfAllCurveEndss As Double = Double.MinValue

    For Each myCurve In _curves
      If myCurve.XMax > maxXOfAllCurveEndss Then
        maxXOfAllCurveEndss = myCurve.XMax
      End If
      If myCurve.XMax < minXOfAllCurveEnds Then
        minXOfAllCurveEnds = myCurve.XMax
      End If
    Next

    If containedByAllCurves Then
      Return minXOfAllCurveEnds
    Else
      Return maxXOfAllCurveEndss
    End If

  End Function

  ''' <summary>
  ''' Rescales all x data to the new unit. The factor is old seconds per unit divided by new seconds
  ''' per unit, so Minutes to Seconds gives 60/1 = 60 and 2 becomes 120. Both scales are worked out
  ''' before anything changes, so Other throws with the run left as it was.
  ''' </summary>
  Public Sub SetXAXisUnit(ByVal unit As XAxisUnits)

    If XAxisUnit.Equals(unit) Then
      Return
    End If

    Dim oldScale As Double = GetXUnitScaleValue(XAxisUnit)
    Dim newScale As Double = GetXUnitScaleValue(unit)
    Dim scaleFactor As Double = oldScale / newScale

    Dim curve As Curve
    For Each curve In Me.Curves
      curve.ScaleX(scaleFactor)
    Next

    Dim arrow As ChartArrow
    For Each arrow In _chartArrows
      arrow.xAxisScale(scaleFactor)
    Next

    Dim textBox As ChartTextBox
    For Each textBox In _chartTextBoxes
      textBox.xAxisScale(scaleFactor)
    Next

    ' Goes through the XAxisUnit setter, so the label is rewritten and an evaluation tool updates
    ' after the curves are scaled.
    XAxisUnit = unit

  End Sub

#End Region

#Region " XML import and export "

  ''' <summary>
  ''' The Run element is added to the parent first and filled in afterwards. Errors pass on
  ''' unchanged.
  ''' </summary>
  Public Sub SaveXML(ByVal parentNode As XmlNode, ByVal progressForm As ProgressForm)

    Dim runNode As XmlElement
    Try

      runNode = parentNode.OwnerDocument.CreateElement("Run")
      runNode.SetAttribute("Version", _FILE_VERSION)
      parentNode.AppendChild(runNode)
      PopulateRunXMLNode(runNode, progressForm)

    Catch ex As Exception
      Throw

    End Try

  End Sub

#End Region

#Region " XML import export help functions "

  ''' <summary>
  ''' Writes the attributes, Settings, Description, Curves, Properties, TextBoxes and Arrows
  ''' children. ParseRunXMLNode reads them back by these exact names. Progress goes up by one per
  ''' curve, the same count the loader reports.
  ''' </summary>
  Protected Sub PopulateRunXMLNode(ByVal runNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm)

    'Setting node attributes
    runNode.SetAttribute("Name", _fileName)
    runNode.SetAttribute("DisplayName", _displayName)
    runNode.SetAttribute("XAxisUnit", _xAxisUnit.ToString)
    runNode.SetAttribute("XAxisType", _xAxisType.ToString)
    runNode.SetAttribute("XAxis", _xAxisLabel)
    runNode.SetAttribute("YAxis", _yaxisLabel)
    runNode.SetAttribute("YAxisType", _yAxisType.ToString)
    runNode.SetAttribute("CurveAdd", _allowCurvesToBeAdded.ToString)
    runNode.SetAttribute("ColorBy", _colorBy.ToString)
    runNode.SetAttribute("MinichartColor", _markColor.ToArgb.ToString)

    Dim nodeSetting As XmlElement = runNode.OwnerDocument.CreateElement("Settings")
    nodeSetting.AppendChild(runNode.OwnerDocument.ImportNode(_chartFonts.SaveXML, True))
    nodeSetting.AppendChild(runNode.OwnerDocument.ImportNode(_chartAxisInfo.SaveXML, True))
    runNode.AppendChild(nodeSetting)

    Dim nodeDesc As XmlElement = runNode.OwnerDocument.CreateElement("Description")
    nodeDesc.InnerText = _description
    runNode.AppendChild(nodeDesc)

    Dim curveNode As XmlElement = runNode.OwnerDocument.CreateElement("Curves")
    runNode.AppendChild(curveNode)
    Dim curve As Curve
    For Each curve In _curves
      curve.SaveXML(curveNode)
      progressForm.Progress += 1
    Next

    'Add properties to the run
    Dim propertyNode As XmlElement = runNode.OwnerDocument.CreateElement("Properties")
    runNode.AppendChild(propertyNode)
    Dim prop As CustomProperty
    For Each prop In _properties
      prop.SaveXML(propertyNode)
    Next

    ' Create Text
    curveNode = runNode.OwnerDocument.CreateElement("TextBoxes")
    runNode.AppendChild(curveNode)
    Dim textBox As ChartTextBox
    For Each textBox In _chartTextBoxes
      curveNode.AppendChild(runNode.OwnerDocument.ImportNode(textBox.SaveXML, True))
    Next

    ' Create Arrows
    curveNode = runNode.OwnerDocument.CreateElement("Arrows")
    runNode.AppendChild(curveNode)
    Dim arrow As ChartArrow
    For Each arrow In _chartArrows
      curveNode.AppendChild(runNode.OwnerDocument.ImportNode(arrow.SaveXML, True))
    Next

  End Sub

  ''' <summary>
  ''' The XAxisUnit, ColorBy and CurveAdd attributes and the Description, Curves and Properties
  ''' elements must be present and parse. The axis types, mini-chart colour, Settings, TextBoxes and
  ''' Arrows are optional. Any failure becomes a FailedToParseXML RunException carrying the file
  ''' name read so far.
  ''' </summary>
  Protected Sub ParseRunXMLNode(ByVal runNode As XmlElement, ByVal progressForm As ProgressForm)

    'Getting node attributes.
    Dim version As String
    Dim minXOfAllCurveStarts As Double = Double.MaxValue
    Dim maxXOfAllCurveStarts As Double = Double.MinValue
    Dim minXOfAllCurveEnds As Double = Double.MaxValue
    Dim maxXOfAllCurveEndss As Double = Double.MinValue

    Try

      version = runNode.GetAttribute("Version")
      _fileName = runNode.GetAttribute("Name")
      _displayName = runNode.GetAttribute("DisplayName")
      _description = runNode.Item("Description").InnerText
      _xAxisUnit = CType([Enum].Parse(GetType(XAxisUnits), runNode.GetAttribute("XAxisUnit")), XAxisUnits)
      _xAxisLabel = runNode.GetAttribute("XAxis")
      If runNode.HasAttribute("XAxisType") Then
        _xAxisType = CType([Enum].Parse(GetType(AxisType), runNode.GetAttribute("XAxisType")), AxisType)
      End If
      _yaxisLabel = runNode.GetAttribute("YAxis")
      If runNode.HasAttribute("YAxisType") Then
        _yAxisType = CType([Enum].Parse(GetType(AxisType), runNode.GetAttribute("YAxisType")), AxisType)
      End If
      _colorBy = CType([Enum].Parse(GetType(CurveColorBy), runNode.GetAttribute("ColorBy")), CurveColorBy)
      _allowCurvesToBeAdded = Boolean.Parse(runNode.GetAttribute("CurveAdd"))

      If runNode.HasAttribute("MinichartColor") Then
        Dim tmp As String = runNode.GetAttribute("MinichartColor")
        ' A numeric value is taken as an ARGB integer, which is the form PopulateRunXMLNode
        ' writes. Any other text is parsed as a KnownColor name.
        If IsNumeric(tmp) Then
          _markColor = System.Drawing.Color.FromArgb(Integer.Parse(tmp))
        Else
          _markColor = System.Drawing.Color.FromKnownColor(CType([Enum].Parse(GetType(Global.System.Drawing.KnownColor), tmp), System.Drawing.KnownColor))
        End If
      End If

      Dim xml As XmlElement = runNode.Item("Settings")
      If xml IsNot Nothing Then
        ' A settings child that fails to parse is set to Nothing. The checks after the loop then
        ' replace it, or a missing one, with a copy of the global preferences.
        For Each xml In xml.ChildNodes
          Select Case True
            Case xml.Name.Equals("ChartAxisInfo")
              Try
                _chartAxisInfo = New ChartAxisInfo(xml)
              Catch ex As Exception
                _chartAxisInfo = Nothing
              End Try
            Case xml.Name.Equals("ChartFontInfo")
              Try
                _chartFonts = New ChartFontInfo(xml)
              Catch ex As Exception
                _chartFonts = Nothing
              End Try
          End Select
        Next
      End If
      If _chartAxisInfo Is Nothing Then _chartAxisInfo = [Global]._preferences.ChartAxisInfoClone
      If _chartFonts Is Nothing Then _chartFonts = [Global]._preferences.ChartFontInfoClone

      ' Parse curves
      Dim curveList As XmlNodeList = runNode.Item("Curves").GetElementsByTagName(EXPORT_CURVE)
      Dim curve As Curve
      For Each xml In curveList
        curve = New Curve(xml)
        _curves.Add(curve)
        progressForm.Progress += 1
      Next

      ' Parse properties
      Dim propNodes As XmlNodeList = runNode.Item("Properties").GetElementsByTagName(EXPORT_PROPERTY)
      Dim prop As CustomProperty
      For Each xml In propNodes
        prop = New CustomProperty(xml)
        _properties.Add(prop)
      Next

      'Parse text
      Dim nodeList As XmlElement = runNode.Item("TextBoxes")
      If nodeList IsNot Nothing Then
        propNodes = nodeList.GetElementsByTagName("ChartTextBox")
        Dim textBox As ChartTextBox
        For Each xml In propNodes
          textBox = New ChartTextBox(xml)
          _chartTextBoxes.Add(textBox)
        Next
      End If

      'Parse arrows
      nodeList = runNode.Item("Arrows")
      If nodeList IsNot Nothing Then
        propNodes = nodeList.GetElementsByTagName("ChartArrow")
        Dim arrow As ChartArrow
        For Each xml In propNodes
          arrow = New ChartArrow(xml)
          _chartArrows.Add(arrow)
        Next
      End If

    Catch ex As Exception
      Throw New RunException(RunException.RunExceptionType.FailedToParseXML, _fileName, ex)

    End Try

  End Sub

#End Region

#Region " Chart annotations "

  ''' <summary>
  ''' Removing an existing entry before adding it keeps the list free of duplicates and moves that
  ''' annotation to the end.
  ''' </summary>
  Public Overridable Sub AddTextBox(ByVal textBox As ChartTextBox)

    If _chartTextBoxes.Contains(textBox) Then
      _chartTextBoxes.Remove(textBox)
    End If
    _chartTextBoxes.Add(textBox)

  End Sub

  Public Overridable Sub RemoveTextBox(ByVal textBox As ChartTextBox)

    _chartTextBoxes.Remove(textBox)
    _isDirty = True

  End Sub

  Public Overridable Sub AddArrow(ByVal arrow As ChartArrow)

    If _chartArrows.Contains(arrow) Then
      _chartArrows.Remove(arrow)
    End If
    _chartArrows.Add(arrow)

  End Sub

  Public Overridable Sub RemoveArrow(ByVal arrow As ChartArrow)

    _chartArrows.Remove(arrow)
    _isDirty = True

  End Sub

#End Region

#Region " Curve events and intervals "

  ''' <summary>
  ''' Each curve gets its own CurveEvent. The non-short-circuit And tries every curve even after a
  ''' failure, and the result is True only if all of them accepted the event.
  ''' </summary>
  Public Function AddCurveEvents(ByVal eventName As String, ByVal eventTime As Double, ByVal makeNameUnique As Boolean) As Boolean

    Dim curve As Curve
    Dim returnValue As Boolean = True

    For Each curve In _curves
      returnValue = returnValue And curve.AddCurveEvent(New CurveEvent(eventName, eventTime, curve), makeNameUnique)
    Next
    Return returnValue

  End Function

  Public Sub RemoveCurveIntervals(ByVal name As String)

    Dim curve As Curve
    For Each curve In _curves
      curve.RemoveCurveInterval(name)
    Next

    If TypeOf Me Is IEvaluationTool Then
      CType(Me, IEvaluationTool).Update()
    End If
    _isDirty = True

  End Sub

  Public Sub RemoveCurveInterval(ByVal name As String, ByVal curve As Curve)

    curve.RemoveCurveInterval(name)

    If TypeOf Me Is IEvaluationTool Then
      CType(Me, IEvaluationTool).Update()
    End If
    _isDirty = True

  End Sub

  ''' <summary>
  ''' Adds a named interval to the curves picked by the visible and selected filters; with both
  ''' flags False, every curve gets it. A failure on one curve adds a line to the message and does
  ''' not stop the others. The return is "" when all succeed, or else the trimmed lines.
  ''' </summary>
  Public Function AddCurveIntervals(ByVal name As String, ByVal startValue As Double, ByVal endValue As Double, ByVal visibleCurvesOnly As Boolean, ByVal selectedCurvesOnly As Boolean) As String

    Dim addInterval As Boolean
    Dim errorMSG As String = Nothing
    Dim curve As Curve
    Dim interval As CurveInterval

    For Each curve In _curves
      Try
        If (visibleCurvesOnly AndAlso selectedCurvesOnly) Then
          addInterval = curve.Visible AndAlso curve.ZedGraphSelected
        ElseIf visibleCurvesOnly Then
          addInterval = curve.Visible
        ElseIf selectedCurvesOnly Then
          addInterval = curve.ZedGraphSelected
        Else
          addInterval = True
        End If

        If addInterval Then
          interval = New CurveInterval(name, startValue, endValue, curve)
          If interval Is Nothing Then
            errorMSG &= "Curve """ & curve.Name & """ is missing data." & ControlChars.NewLine
          End If

          If Not curve.AddCurveInterval(interval) Then
            errorMSG &= "Curve """ & curve.Name & """ already have an interval with the name." & ControlChars.NewLine
          End If
        End If

      Catch ex As CurveIntervalException
        errorMSG &= "Curve """ & curve.Name & """ is missing data." & ControlChars.NewLine
      Catch ex As Exception
        errorMSG &= "Curve """ & curve.Name & """ can't create the interval." & ControlChars.NewLine
      End Try

    Next

    If TypeOf Me Is IEvaluationTool Then
      CType(Me, IEvaluationTool).Update()
    End If

    If errorMSG Is Nothing Then
      Return ""
    Else
      Return errorMSG.Trim
    End If

  End Function

  ''' <summary>
  ''' Same filtering and error reporting as the other overload, but each new interval is built from
  ''' the curve's own interval named baseIntervalName. A curve without that interval is reported and
  ''' skipped.
  ''' </summary>
  Public Function AddCurveIntervals(ByVal name As String, ByVal startValue As Double, ByVal endValue As Double, ByVal baseIntervalName As String, ByVal visibleCurvesOnly As Boolean, ByVal selectedCurvesOnly As Boolean) As String

    Dim addInterval As Boolean
    Dim errorMSG As String = Nothing
    Dim baseInterval As CurveInterval
    Dim curve As Curve
    Dim interval As CurveInterval

    For Each curve In _curves
      Try
        If (visibleCurvesOnly AndAlso selectedCurvesOnly) Then
          addInterval = curve.Visible AndAlso curve.ZedGraphSelected
        ElseIf visibleCurvesOnly Then
          addInterval = curve.Visible
        ElseIf selectedCurvesOnly Then
          addInterval = curve.ZedGraphSelected
        Else
          addInterval = True
        End If
        If addInterval Then
          baseInterval = curve(baseIntervalName)
          If baseInterval IsNot Nothing Then

            interval = New CurveInterval(name, startValue, endValue, baseInterval, curve)
            If interval Is Nothing Then
              errorMSG &= "Curve """ & curve.Name & """ is missing data." & ControlChars.NewLine
            End If

            If Not curve.AddCurveInterval(interval) Then
              errorMSG &= "Curve """ & curve.Name & """ already have an interval with the name." & ControlChars.NewLine
            End If
          Else
            errorMSG &= "Curve """ & curve.Name & """ is missing the base interval." & ControlChars.NewLine
          End If
        End If

      Catch ex As CurveIntervalException
        errorMSG &= "Curve """ & curve.Name & """ is missing data." & ControlChars.NewLine
      Catch ex As Exception
        errorMSG &= "Curve """ & curve.Name & """ can't create the interval." & ControlChars.NewLine
      End Try

    Next

    If TypeOf Me Is IEvaluationTool Then
      CType(Me, IEvaluationTool).Update()
    End If

    If errorMSG Is Nothing Then
      Return ""
    Else
      Return errorMSG.Trim
    End If

  End Function

  ''' <summary>
  ''' Returns at most one interval per curve: the one whose name matches, read through the curve's
  ''' default indexer.
  ''' </summary>
  Public Function GetCurveIntervals(ByVal name As String) As ArrayList

    Dim tempInterval As CurveInterval
    Dim returnList As New ArrayList
    Dim curve As Curve
    For Each curve In Curves
      tempInterval = curve(name)
      If tempInterval IsNot Nothing Then
        returnList.Add(tempInterval)
      End If
    Next

    Return returnList

  End Function

  Public Function GetCurveIntervals() As ArrayList

    Dim tempInterval As CurveInterval
    Dim returnList As New ArrayList
    Dim curve As Curve
    For Each curve In Curves
      For Each tempInterval In curve.CurveIntervals
        returnList.Add(tempInterval)
      Next
    Next

    Return returnList

  End Function

#End Region

#Region " Property functions "

  ''' <summary>
  ''' No duplicate check is made. FindProperty returns the first name match, so a later property
  ''' with the same name is shadowed.
  ''' </summary>
  Public Sub AddProperty(ByVal newProperty As CustomProperty)

    _properties.Add(newProperty)
    _isDirty = True

  End Sub

  ''' <summary>
  ''' Mandatory properties are never removed, only blanked to "", so every mandatory name stays
  ''' present. Other names are removed. An unknown name does nothing.
  ''' </summary>
  Public Sub RemoveProperty(ByVal name As String)

    Dim prop As CustomProperty = Nothing
    If FindProperty(name, prop) Then
      If GetMandatoryPropertyEnumValue(name) = MandatoryRunProperties.Unknown Then
        _properties.Remove(prop)
      Else
        prop.Value = ""
      End If
      _isDirty = True
    End If

  End Sub

  ''' <summary>
  ''' Replaces the stored object with newProperty, which moves it to the end of the list. An unknown
  ''' name throws UnknownProperty.
  ''' </summary>
  Public Sub UpdateProperty(ByVal newProperty As CustomProperty)

    Dim prop As CustomProperty = Nothing
    If FindProperty(newProperty.Name, prop) Then
      _properties.Remove(prop)
      _properties.Add(newProperty)
      _isDirty = True
    Else
      Throw New RunException(RunException.RunExceptionType.UnknownProperty, newProperty.Name)
    End If

  End Sub

  Public Sub UpdatePropertyValue(ByVal name As String, ByVal isReadonly As Boolean)

    Dim prop As CustomProperty = Nothing
    If FindProperty(name, prop) Then
      prop.IsReadOnly = isReadonly
      _isDirty = True
    Else
      Throw New RunException(RunException.RunExceptionType.UnknownProperty, name)
    End If

  End Sub

  Public Sub UpdatePropertyValue(ByVal name As String, ByVal value As String)

    Dim prop As CustomProperty = Nothing
    If FindProperty(name, prop) Then
      prop.Value = value
      _isDirty = True
    Else
      Throw New RunException(RunException.RunExceptionType.UnknownProperty, name)
    End If

  End Sub

  ''' <summary>
  ''' Updates the value and read-only flag in place if the name exists, and otherwise adds a new
  ''' property. The run is marked dirty either way.
  ''' </summary>
  Public Sub UpdateOrAddPropertyValue(ByVal name As String, ByVal value As String, ByVal isReadOnly As Boolean)

    Dim prop As CustomProperty = Nothing
    If FindProperty(name, prop) Then
      prop.Value = value
      prop.IsReadOnly = isReadOnly
    Else
      AddProperty(New CustomProperty(name, value, isReadOnly))
    End If
    _isDirty = True

  End Sub

  Public Sub UpdateOrAddPropertyValue(ByVal newProperty As CustomProperty)

    Dim prop As CustomProperty = Nothing
    If FindProperty(newProperty.Name, prop) Then
      prop.Value = newProperty.Value
      prop.IsReadOnly = newProperty.IsReadOnly
    Else
      AddProperty(newProperty)
    End If
    _isDirty = True

  End Sub

  ''' <summary>
  ''' Both calls look the name up, so an unknown name throws on the first call before anything has
  ''' changed.
  ''' </summary>
  Public Sub UpdatePropertyValue(ByVal name As String, ByVal value As String, ByVal isReadOnly As Boolean)

    UpdatePropertyValue(name, value)
    UpdatePropertyValue(name, isReadOnly)

  End Sub

  ''' <summary>
  ''' Maps a stored name back to its enum value. The name "Analysis date" maps to Analysis_time.
  ''' </summary>
  Public Function GetMandatoryPropertyEnumValue(ByVal name As String) As MandatoryRunProperties

    Select Case name
      Case PROPERTY_ANALYSIS_TEMP
        Return MandatoryRunProperties.Analysis_temp
      Case PROPERTY_ANALYSIS_DATE
        Return MandatoryRunProperties.Analysis_time
      Case PROPERTY_INSTRUMENT_ID
        Return MandatoryRunProperties.Instrument_id
      Case PROPERTY_INSTRUMENT_TYPE
        Return MandatoryRunProperties.Instrument_type
      Case PROPERTY_SOFTWARE
        Return MandatoryRunProperties.Software
      Case PROPERTY_SOLID_SUPPORT
        Return MandatoryRunProperties.Solid_support
      Case PROPERTY_FILENAME
        Return MandatoryRunProperties.Filename
      Case Else
        Return MandatoryRunProperties.Unknown
    End Select

  End Function

  Public Function GetMandatoryPropertyName(ByVal type As MandatoryRunProperties) As String

    Select Case type
      Case MandatoryRunProperties.Analysis_temp
        Return PROPERTY_ANALYSIS_TEMP
      Case MandatoryRunProperties.Analysis_time
        Return PROPERTY_ANALYSIS_DATE
      Case MandatoryRunProperties.Instrument_id
        Return PROPERTY_INSTRUMENT_ID
      Case MandatoryRunProperties.Instrument_type
        Return PROPERTY_INSTRUMENT_TYPE
      Case MandatoryRunProperties.Software
        Return PROPERTY_SOFTWARE
      Case MandatoryRunProperties.Solid_support
        Return PROPERTY_SOLID_SUPPORT
      Case MandatoryRunProperties.Filename
        Return PROPERTY_FILENAME
      Case Else ' MandatoryRunProperties.Unknown
        Return ""
    End Select

  End Function

#End Region

#Region " Curve functions "

  Public Function ContainsCurve(ByVal name As String) As Boolean

    Dim tmpCurve As Curve = Nothing
    Return FindCurve(name, tmpCurve)

  End Function

  Public Function ContainsCurve(ByVal curve As Curve) As Boolean

    Return ContainsCurve(curve.Name)

  End Function

  Public Overridable Function GetCurve(ByVal name As String) As Curve

    Dim tmpCurve As Curve = Nothing
    If FindCurve(name, tmpCurve) Then
      Return tmpCurve
    Else
      Return Nothing
    End If

  End Function

  ''' <summary>
  ''' Clears the list without disposing the curves.
  ''' </summary>
  Public Sub RemoveAllCurves()

    _curves.Clear()

    If TypeOf Me Is IEvaluationTool Then
      CType(Me, IEvaluationTool).Update()
    End If
    _isDirty = True

  End Sub

  ''' <summary>
  ''' An unknown name removes nothing, but the evaluation update still runs and the run is still
  ''' marked dirty.
  ''' </summary>
  Public Overridable Sub RemoveCurve(ByVal curveName As String)

    Dim curve As Curve = Nothing
    If FindCurve(curveName, curve) Then
      If Not curve Is Nothing Then
        _curves.Remove(curve)
      End If
    End If

    If TypeOf Me Is IEvaluationTool Then
      CType(Me, IEvaluationTool).Update()
    End If
    _isDirty = True

  End Sub

  Public Overridable Sub RemoveCurve(ByVal curve As Curve)

    _curves.Remove(curve)

    If TypeOf Me Is IEvaluationTool Then
      CType(Me, IEvaluationTool).Update()
    End If
    _isDirty = True

  End Sub

  Public Overridable Sub RemoveCurves(ByVal curves As ArrayList)

    Dim curve As Curve
    For Each curve In curves
      _curves.Remove(curve)
    Next

    If TypeOf Me Is IEvaluationTool Then
      CType(Me, IEvaluationTool).Update()
    End If
    _isDirty = True

  End Sub

  Public Sub ClearAllCurveOffsets(ByVal xOffset As Boolean, ByVal yOffset As Boolean)

    Dim curve As Curve
    For Each curve In _curves
      If xOffset Then
        curve.OffsetX = 0
      End If
      If yOffset Then
        curve.OffsetY = 0
      End If
    Next
    _isDirty = True

  End Sub

  ''' <summary>
  ''' Throws CurveNotFound when no curve has that name.
  ''' </summary>
  Public Sub SetCurveOffset(ByVal curveName As String, ByVal xOffset As Double, ByVal yOffset As Double)

    Dim curve As Curve = Nothing
    If FindCurve(curveName, curve) Then
      If Not curve Is Nothing Then
        curve.OffsetX = xOffset
        curve.OffsetY = yOffset
      Else
        Throw New RunException(RunException.RunExceptionType.CurveNotFound, curveName)
      End If
      _isDirty = True
    Else
      Throw New RunException(RunException.RunExceptionType.CurveNotFound, curveName)
    End If

  End Sub

  Public Sub SetOffsetAllCurves(ByVal xOffset As Double, ByVal yOffset As Double)

    Dim curve As Curve
    For Each curve In _curves
      curve.OffsetX = xOffset
      curve.OffsetY = yOffset
    Next
    _isDirty = True

  End Sub

  ''' <summary>
  ''' OffsetY is reset to 0 before YArray(0) is read, so the new offset is the negative of that
  ''' first value; a first Y of 12.5 gives −12.5. A curve with no points throws an index error.
  ''' </summary>
  Public Sub SetOffsetAllCurvesZeroStartY()

    Dim curve As Curve
    Dim yOffset As Double
    For Each curve In _curves
      curve.OffsetY = 0
      yOffset = -curve.YArray(0)
      curve.OffsetY = yOffset
    Next
    _isDirty = True

  End Sub

  Public Sub SetOffsetAllCurvesZeroStartX()

    Dim curve As Curve
    Dim xOffset As Double
    For Each curve In _curves
      curve.OffsetX = 0
      xOffset = -curve.XArray(0)
      curve.OffsetX = xOffset
    Next
    _isDirty = True

  End Sub

  ''' <summary>
  ''' The run must allow adding, and the name must not be in use. For an Overlay, addSource decides
  ''' whether a source reference to the curve is recorded.
  ''' </summary>
  Public Sub AddCurve(ByVal curve As Curve, ByVal addSource As Boolean)

    If Not _allowCurvesToBeAdded Then
      Throw New RunException(RunException.RunExceptionType.CurveAddNotAllowed)
    End If

    If ContainsCurveName(curve.Name) Then
      Throw New RunException(RunException.RunExceptionType.CurveAlreadyExists, curve.Name)
    End If

    _curves.Add(curve)

    If TypeOf Me Is IEvaluationTool Then
      CType(Me, IEvaluationTool).Update()
    End If
    If TypeOf Me Is Overlay Then
      If addSource Then
        CType(Me, Overlay).AddSourceReference(curve)
      End If
    End If

    _isDirty = True

  End Sub

  Public Sub AddCurve(ByVal curve As Curve)

    AddCurve(curve, True)

  End Sub

  ''' <summary>
  ''' Every name is checked against the run and against the other names in the batch before any
  ''' curve is added, so a clash leaves the run unchanged.
  ''' </summary>
  Public Sub AddCurves(ByVal curveslist As ArrayList)

    Dim curve As Curve
    Dim toBeAddedName As New Generic.List(Of String)

    If Not _allowCurvesToBeAdded Then
      Throw New RunException(RunException.RunExceptionType.CurveAddNotAllowed)
    End If

    For Each curve In curveslist
      If ContainsCurveName(curve.Name) OrElse toBeAddedName.Contains(curve.Name) Then
        Throw New RunException(RunException.RunExceptionType.CurveAlreadyExists)
      Else
        toBeAddedName.Add(curve.Name)
      End If
    Next

    _curves.AddRange(curveslist)
    If TypeOf Me Is IEvaluationTool Then
      CType(Me, IEvaluationTool).Update()
    End If
    _isDirty = True

  End Sub

  Public Sub RenameCurve(ByVal curve As Curve, ByVal newName As String)

    curve.Name = newName
    _isDirty = True

  End Sub

  ''' <summary>
  ''' Seconds per unit, used to work out rescaling factors. Other throws.
  ''' </summary>
  Public Shared Function GetXUnitScaleValue(ByVal unit As XAxisUnits) As Double

    Select Case unit
      Case XAxisUnits.Days
        Return 86400
      Case XAxisUnits.Hours
        Return 3600
      Case XAxisUnits.Minutes
        Return 60
      Case XAxisUnits.Seconds
        Return 1
      Case Else
        Throw New Exception("Unknown X axis unit")
    End Select

  End Function

  Public Shared Function GetXUnitShortName(ByVal unit As XAxisUnits) As String

    Select Case unit
      Case XAxisUnits.Days
        Return "days"
      Case XAxisUnits.Hours
        Return "h"
      Case XAxisUnits.Minutes
        Return "min"
      Case XAxisUnits.Seconds
        Return "s"
      Case Else
        Return ""
    End Select

  End Function

  Public Sub RemoveCurveGaps()

    Dim curve As Curve
    For Each curve In _curves
      curve.RemoveGaps()
    Next

  End Sub

  ''' <summary>
  ''' A new ColorRotator is made on each call, so the colour sequence starts over every time.
  ''' Concentration and Run give curves with equal keys the same colour; concentrations of 1E-6,
  ''' 2E-6 and 1E-6 get colours c1, c2 and c1. Custom leaves the colours alone, but the run is still
  ''' marked dirty.
  ''' </summary>
  Protected Sub UpdateCurveColors()

    Dim rotator As New ColorRotator
    Dim color As Color
    Dim curve As Curve
    Dim colorHash As New Hashtable

    Select Case _colorBy
      Case CurveColorBy.AllSame
        color = rotator.GetNextColor
        For Each curve In Curves
          curve.ZedGraphColor = color
        Next
      Case CurveColorBy.Name
        For Each curve In Curves
          curve.ZedGraphColor = rotator.GetNextColor
        Next
      Case CurveColorBy.Concentration
        For Each curve In Curves
          ' The key is the concentration's string form, so values are grouped by their text and
          ' not by numeric tolerance.
          If colorHash.ContainsKey(curve.LigandConcentration.ToString) Then
            curve.ZedGraphColor = CType(colorHash(curve.LigandConcentration.ToString), Color)
          Else
            color = rotator.GetNextColor
            curve.ZedGraphColor = color
            colorHash.Add(curve.LigandConcentration.ToString, color)
          End If
        Next
      Case CurveColorBy.Run
        For Each curve In Curves
          If colorHash.ContainsKey(curve.RunID) Then
            curve.ZedGraphColor = CType(colorHash(curve.RunID), Color)
          Else
            color = rotator.GetNextColor
            curve.ZedGraphColor = color
            colorHash.Add(curve.RunID, color)
          End If
        Next
      Case CurveColorBy.Custom
    End Select
    _isDirty = True

  End Sub

#End Region

#Region " Finding properties and curves "

  Private Function FindProperty(ByVal name As String, ByRef myProperty As CustomProperty) As Boolean

    Return FindProperty(name, myProperty, True)

  End Function

  ''' <summary>
  ''' The loop variable is the ByRef parameter, so on a match it already holds the found property.
  ''' When nothing matches it is set to Nothing. The case-insensitive mode compares both names in
  ''' lower case.
  ''' </summary>
  Private Function FindProperty(ByVal name As String, ByRef myProperty As CustomProperty, ByVal caseSensitive As Boolean) As Boolean

    'Slow algorithm
    For Each myProperty In _properties
      If caseSensitive Then
        If myProperty.Name.Equals(name) Then
          Return True
        End If
      Else
        If myProperty.Name.ToLower.Equals(name.ToLower) Then
          Return True
        End If
      End If
    Next

    myProperty = Nothing
    Return False

  End Function

  ''' <summary>
  ''' Matches names case-sensitively and returns the first curve found.
  ''' </summary>
  Public Overridable Function FindCurve(ByVal name As String, ByRef myCurve As Curve) As Boolean

    Dim tmpCurve As Curve

    For Each tmpCurve In _curves
      If tmpCurve.Name.Equals(name) Then
        myCurve = tmpCurve
        Return True
      End If
    Next

    myCurve = Nothing
    Return False

  End Function

#End Region

#Region " Member variables "

  ' Local member variables
  <NonSerialized()> Protected _isDirty As Boolean
  ''' <summary>
  ''' Serves as the run's ID as well as its file path; UpdateID and Clone(filename) change it.
  ''' </summary>
  Protected _fileName As String = ""
  Protected _displayName As String
  Protected _description As String = ""
  Protected _xAxisUnit As XAxisUnits = XAxisUnits.Minutes
  ''' <summary>
  ''' The default matches the label that the XAxisUnit setter would give for the default Minutes
  ''' unit.
  ''' </summary>
  Protected _xAxisLabel As String = "Time (Minutes)"
  Protected _xAxisType As AxisType = AxisType.Linear

  Protected _yaxisLabel As String = ""
  Protected _yAxisType As AxisType = AxisType.Linear

  Protected _curves As New ArrayList

  Protected _allowCurvesToBeAdded As Boolean = True

  Protected _properties As New ArrayList
  Protected _colorBy As CurveColorBy
  Protected _chartFonts As ChartFontInfo
  Protected _chartAxisInfo As ChartAxisInfo
  Protected _chartTextBoxes As New ArrayList
  Protected _chartArrows As New ArrayList
  Protected _miniChartType As MiniChartType = MiniChartType.Curves
  ''' <summary>
  ''' Empty until set. SaveXML writes it as ARGB, so Empty is saved as 0.
  ''' </summary>
  Protected _markColor As System.Drawing.Color = Drawing.Color.Empty

#End Region

End Class
