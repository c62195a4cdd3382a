Option Explicit On 

Imports System.Text
Imports System.Configuration
Imports rmathif

<Serializable()> _
Partial Public Class Affinity
  Inherits Overlay
  Implements IEvaluationTool

#Region "XML"
  ''' <summary>
  ''' SaveToolXML writes this on the Evaluation element. LoadXML reads it but copes with older files
  ''' by checking whether optional attributes, such as Finalized, are present.
  ''' </summary>
  Private Const _FILE_VERSION As String = "1" 'The xml file version number (not tool version)
  ''' <summary>
  ''' Serves both as the name of the results element under Evaluation and as the value that
  ''' ClassName returns, so the ClassName attribute and the child element carry the same string.
  ''' </summary>
  Private Const _XML_AFFINITY As String = "Affinity"
  ''' <summary>
  ''' This attribute and the next hold the interval last used to build the concentration series: its
  ''' name and which of its values became the signal.
  ''' </summary>
  Private Const _XML_CURVE_INTERVAL As String = "IntervalName"
  Private Const _XML_CURVE_INTERVAL_VALUE As String = "IntervalValue"
  Private Const _XML_FIT_MODEL As String = "Model"
  Private Const _XML_FIT_ARGUMENTS As String = "FitArguments"
  Private Const _XML_FIT_CALCULATED As String = "Calculated"
  Private Const _XML_CONCENTRATION_CURVE As String = "ConcentrationCurve"
  Private Const _XML_FITTED_CURVE As String = "FittedCurve"
  Private Const _XML_CALCULATED_VALUES As String = "CalculatedValues"
  Private Const _XML_ARGUMENT As String = "Argument"
  Private Const _XML_ARGUMENT_NAME As String = "Name"
  Private Const _XML_ARGUMENT_TYPE As String = "Type"
  ''' <summary>
  ''' The saved file format depends on this exact text. LoadXML reads the attribute with no presence
  ''' check, so changing the string would make files saved earlier fail to load.
  ''' </summary>
  Private Const _XML_ARGUMENT_ALLOW_NEGATIVE As String = "AllowNagative"
  Private Const _XML_ARGUMENT_SCALE As String = "Scale"
  Private Const _XML_ARGUMENT_VALUE As String = "Value"
#End Region

  ''' <summary>
  ''' GetStampaResultTables names its print columns with these same strings that
  ''' CreateResultDataTable uses for the DataTable columns.
  ''' </summary>
  Private Const _PRINT_TABLE_NAME As String = "result"
  Private Const _PRINT_TABLE_RESULT_COL As String = "Result"
  Private Const _PRINT_TABLE_VALUE_COL As String = "Value"
  Private Const _PRINT_TABLE_ERROR_COL As String = "Est. error"

  ''' <summary>
  ''' SetAsFinalized appends the display name to this prefix to form the undo entry text.
  ''' </summary>
  Private Const _UNDO_FINALIZED_ITEM As String = "Finalized "

  ''' <summary>
  ''' GetConfigParameters expects this section to be a Hashtable keyed by fit model name. Each entry
  ''' is another Hashtable of DefaultFitParameter keyed by argument name.
  ''' </summary>
  Private Const _CONFIG_SECTION As String = "affinitySection"

  ''' <summary>
  ''' Shown instead of the base label while the fit step is showing the concentration plot rather
  ''' than the sensor traces.
  ''' </summary>
  Private Const _X_AXIS_CONC_LABEL As String = "Concentration (M)"

  Friend Const CLASS_NAME As String = "Affinity/EC50" 'Used to identify this class when searching for a name

  ''' <summary>
  ''' TabPage creates this on first use. It is not serialized, so it is Nothing after
  ''' deserialization, and Update and Dispose check for that.
  ''' </summary>
  <System.NonSerialized()> Private _affinityForm As AffinityTabPageForm
  ''' <summary>
  ''' Set only on the first TabPage read. SetAsFinalized and Affinity_FitCurve use it without
  ''' checking, so TabPage must have been read before they are called.
  ''' </summary>
  <System.NonSerialized()> Private _affinityMainGUI As IMainGUI
  ''' <summary>
  ''' Holds one single-point Curve per curve interval, in ascending ligand concentration.
  ''' IsReplicate suffixes keep the names unique.
  ''' </summary>
  Private _affinityConcentrationCurves As New ArrayList
  ''' <summary>
  ''' The visible points of all concentration curves merged into one curve, which is the data the
  ''' fit uses. It is Nothing when no concentration point is visible.
  ''' </summary>
  Private _affinityConcentrationSingleCurve As Curve
  ''' <summary>
  ''' Only a completed fit or a load sets this. Nothing means there is no fitted result, which
  ''' HasFittedResults reports.
  ''' </summary>
  Private _affinityFittedCurve As Curve = Nothing
  Private _affinityFitModel As AffinityFitModel = AffinityFitModel.Affinity
  ''' <summary>
  ''' An empty string means no interval has been chosen, and then the parameterless
  ''' Affinity_CreateConcentrationCurve does nothing.
  ''' </summary>
  Private _affinityCurveIntervalName As String = ""
  Private _affinityCurveIntervalValue As CurveInterval.CurveInitervalValue = CurveInterval.CurveInitervalValue.Average
  ''' <summary>
  ''' Result entries from the last fit: one per fitted argument, followed by a Chi2 entry.
  ''' </summary>
  Private _affinityResults As New ArrayList
  ''' <summary>
  ''' Once true, GetCurve and EvaluationCurves expose the merged concentration curve instead of the
  ''' per-concentration curves.
  ''' </summary>
  Private _finalized As Boolean

  ''' <summary>
  ''' Starting values for the fit. Update, CreateSingleConcentrationCurve, SaveToolXML and the model
  ''' setter fill it only while it is Nothing, so existing arguments survive a model change.
  ''' </summary>
  Private _arguments() As FitArgument

  ''' <summary>
  ''' Becomes true as soon as a concentration series is built, not only after a fit. It decides
  ''' whether evaluation curves are listed and whether the summary table gets any columns.
  ''' </summary>
  Private _hasResults As Boolean = False

  ''' <summary>
  ''' Together with _showCurves being false, this switches the x-axis label and unit over to
  ''' concentration.
  ''' </summary>
  Private _inFitStep As Boolean
  ''' <summary>
  ''' Kept equal to _showCurves by Affinity_ShowCurves, so curves can be removed only while the
  ''' traces are shown.
  ''' </summary>
  Private _allowCurveRemove As Boolean = True

  ''' <summary>
  ''' Loaded in the constructor. Because it is not serialized, GetConfigParameters reloads it when
  ''' it is Nothing.
  ''' </summary>
  <NonSerialized()> Private _configuration As System.Collections.Hashtable

  ''' <summary>
  ''' When false and results exist, Curves returns the evaluation curves instead of the traces.
  ''' LoadXML sets it to the opposite of the saved results flag.
  ''' </summary>
  <NonSerialized()> Private _showCurves As Boolean = True
  ''' <summary>
  ''' Ensures the main GUI reference is captured only on the first TabPage read.
  ''' </summary>
  <NonSerialized()> Private _handlerAdded As Boolean

  Public Sub New()
    MyBase.New()
    ' If the section is missing, this stores Nothing, and every GetConfigParameters lookup then
    ' returns False. A section of any other type raises InvalidCastException.
    _configuration = DirectCast(ConfigurationManager.GetSection(_CONFIG_SECTION), Collections.Hashtable)
  End Sub

  Public ReadOnly Property AllowCurveRemove() As Boolean Implements IEvaluationTool.AllowCurveRemove
    Get
      Return _allowCurveRemove
    End Get
  End Property

  Public ReadOnly Property PrintImageXML() As System.Xml.XmlElement Implements IEvaluationTool.PrintImageXML
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' No image is offered for printing. The ByRef name is also cleared, so the caller never sees a
  ''' stale name.
  ''' </summary>
  Public Function PrintImage(ByRef imageName As String) As System.Drawing.Bitmap Implements IEvaluationTool.PrintImage
    imageName = Nothing
    Return Nothing
  End Function

  Public ReadOnly Property Finalized() As Boolean Implements IEvaluationTool.Finalized
    Get
      Return _finalized
    End Get
  End Property

  Public ReadOnly Property EvaluationType() As String Implements IEvaluationTool.EvaluationType
    Get
      ' Reports the current model's enum name, for example "EC50HiLo", so the evaluation type
      ' changes whenever the model changes.
      Return _affinityFitModel.ToString
    End Get
  End Property

  Public Sub Initiate(ByVal id As String, ByVal displayName As String) Implements IEvaluationTool.Initiate
    ' These base fields are used later: the display name in the undo text and the summary row.
    _fileName = id
    _displayName = displayName
  End Sub

  Public Sub Update() Implements IEvaluationTool.Update
    ' Set when this call creates the first arguments, so that every trace is then selected in the
    ' graph.
    Dim createArguments As Boolean

    ' On the first update that has traces but no arguments, the model is reset to Affinity before
    ' any defaults are derived.
    If _arguments Is Nothing AndAlso _curves.Count > 0 Then
      _affinityFitModel = AffinityFitModel.Affinity
      ' Default arguments can reference the range of the concentration plot, so they are built
      ' only when that curve exists. Otherwise CreateSingleConcentrationCurve creates them later.
      If Not _affinityConcentrationSingleCurve Is Nothing Then
        _arguments = FitArgumentsAffinity()
      End If
      createArguments = True
    End If
    ' Only the run currently shown in the main view refreshes its interval list.
    If Global._runCollection.CurrentRun Is Me AndAlso Not _affinityForm Is Nothing Then
      _affinityForm.UpdateIntervals()
    End If
    If createArguments Then
      Dim curve As Curve
      For Each curve In _curves
        curve.ZedGraphSelected = True
      Next
    End If
    If Not _affinityForm Is Nothing Then
      ' Rebuilds the series from the stored interval, so the concentration points follow any
      ' change in the traces, such as visibility. It then refreshes the table and the results in
      ' the form.
      Affinity_CreateConcentrationCurve()
      _affinityForm.UpdateConcetrationTable()
      _affinityForm.UpdateResults()
    End If
  End Sub

  Public ReadOnly Property CompanyLicenseCode() As String Implements IEvaluationTool.CompanyLicenseCode
    Get
      Return "LTV"
    End Get
  End Property

  Public ReadOnly Property DisableGeneralTabs() As System.Int32() Implements IEvaluationTool.DisableGeneralTabs
    Get
      ' Each call returns a new two-element array containing 1 and 2.
      Dim disabled(1) As Integer
      disabled(0) = 1
      disabled(1) = 2
      Return disabled
    End Get
  End Property

  ''' <summary>
  ''' The form is created once and reused, so tabPageSize takes effect only on the first call.
  ''' </summary>
  Public ReadOnly Property TabPage(ByVal mainGUI As IMainGUI, ByVal tabPageSize As Size) As TabPage Implements IEvaluationTool.TabPage
    Get
      If Not _handlerAdded Then
        _handlerAdded = True
        _affinityMainGUI = mainGUI

      End If
      If _affinityForm Is Nothing Then
        _affinityForm = New AffinityTabPageForm(Me, tabPageSize)
      End If

      Return _affinityForm._AffinityTabPage
    End Get
  End Property

  Public ReadOnly Property RunID() As String Implements IEvaluationTool.RunID
    Get
      Return ID
    End Get
  End Property

  Public ReadOnly Property Name() As String Implements IEvaluationTool.Name
    Get
      Return CLASS_NAME
    End Get
  End Property

  Public ReadOnly Property ToolDescription() As String Implements IEvaluationTool.ToolDescription
    Get
      Return "Calculates an estimate of the affinity, EC50 or linearity for a curve interval on a concentration series."
    End Get
  End Property

  Public ReadOnly Property ClassName() As String Implements IEvaluationTool.ClassName
    Get
      Return _XML_AFFINITY
    End Get
  End Property

  Public ReadOnly Property PrintTablesStampaXML() As System.Collections.ArrayList Implements IEvaluationTool.PrintTablesStampaXML
    Get
      Return GetStampaResultTables()
    End Get
  End Property

  Public ReadOnly Property PrintTablesValuesStampa() As System.Collections.ArrayList Implements IEvaluationTool.PrintTablesValuesStampa
    Get
      Return GetStampaResultValues()
    End Get
  End Property

  Public ReadOnly Property PrintTablesRTF() As String Implements IEvaluationTool.PrintTablesRTF
    Get
      Return GetRTFResultTables()
    End Get
  End Property

  Public ReadOnly Property SummaryResults() As DataTable Implements IEvaluationTool.SummaryResults
    Get
      Return CreateSummaryDataTable()
    End Get
  End Property

  Public ReadOnly Property HasResults() As Boolean Implements IEvaluationTool.HasResults
    Get
      Return _hasResults
    End Get
  End Property

  ''' <summary>
  ''' Writes one Evaluation element holding the tool's state (interval, model, flags, fit arguments,
  ''' concentration curves, optional fitted curve, result strings), followed by a BaseOverlay
  ''' element with the base data. The dirty flag is cleared only when every step succeeds.
  ''' </summary>
  Public Sub SaveToolXML(ByVal parentNode As System.Xml.XmlNode, ByVal progressForm As ProgressForm) Implements IEvaluationTool.SaveToolXML
    Dim resultsNode As System.Xml.XmlElement
    Dim argument As FitArgument
    Dim argumentNode As System.Xml.XmlElement
    Dim baseParentNode As System.Xml.XmlElement
    Dim concCurve As Curve
    Dim concentrationNode As System.Xml.XmlElement
    Dim evaluationNode As System.Xml.XmlElement
    Dim fitArgumentNode As System.Xml.XmlElement
    Dim result As Result
    Dim valuesNode As System.Xml.XmlElement
    Dim xmlString As New StringBuilder
    Try
      evaluationNode = parentNode.OwnerDocument.CreateElement("Evaluation")
      parentNode.AppendChild(evaluationNode)
      evaluationNode.SetAttribute("ClassName", ClassName)
      evaluationNode.SetAttribute("Assembly", Reflection.Assembly.GetAssembly(GetType(Affinity)).FullName)
      evaluationNode.SetAttribute("Version", _FILE_VERSION)

      resultsNode = parentNode.OwnerDocument.CreateElement(_XML_AFFINITY)
      evaluationNode.AppendChild(resultsNode)
      resultsNode.SetAttribute(_XML_CURVE_INTERVAL, _affinityCurveIntervalName)
      resultsNode.SetAttribute(_XML_CURVE_INTERVAL_VALUE, _affinityCurveIntervalValue.ToString)
      resultsNode.SetAttribute(_XML_FIT_MODEL, _affinityFitModel.ToString)
      resultsNode.SetAttribute(_XML_FIT_CALCULATED, _hasResults.ToString)
      resultsNode.SetAttribute("Finalized", _finalized.ToString)

      fitArgumentNode = parentNode.OwnerDocument.CreateElement(_XML_FIT_ARGUMENTS)
      ' Assigning the property runs its setter, which creates default arguments for the current
      ' model, so the loop below has an array to enumerate.
      If _arguments Is Nothing Then
        Affinity_FitModel = _affinityFitModel
      End If

      resultsNode.AppendChild(fitArgumentNode)
      ' Only the first element of each fitVariable array is written, using the invariant culture,
      ' so the file parses the same way on every locale.
      For Each argument In _arguments
        argumentNode = parentNode.OwnerDocument.CreateElement(_XML_ARGUMENT)
        fitArgumentNode.AppendChild(argumentNode)
        argumentNode.SetAttribute(_XML_ARGUMENT_NAME, argument.name)
        argumentNode.SetAttribute(_XML_ARGUMENT_TYPE, argument.argumentType.ToString)
        argumentNode.SetAttribute(_XML_ARGUMENT_ALLOW_NEGATIVE, argument.allowNegative.ToString)
        argumentNode.SetAttribute(_XML_ARGUMENT_SCALE, argument.scale.ToString(System.Globalization.NumberFormatInfo.InvariantInfo))
        argumentNode.InnerText = argument.fitVariable(0).ToString(System.Globalization.NumberFormatInfo.InvariantInfo)
      Next

      concentrationNode = parentNode.OwnerDocument.CreateElement(_XML_CONCENTRATION_CURVE)
      resultsNode.AppendChild(concentrationNode)
      ' The per-concentration curves are saved even when the tool is finalized. LoadXML rebuilds
      ' the merged curve from them instead of storing it.
      For Each concCurve In _affinityConcentrationCurves
        concCurve.SaveXML(concentrationNode)
      Next

      If Not _affinityFittedCurve Is Nothing Then
        concentrationNode = parentNode.OwnerDocument.CreateElement(_XML_FITTED_CURVE)
        resultsNode.AppendChild(concentrationNode)
        ' The fitted curve is written as the only child of FittedCurve, which is why LoadXML reads
        ' FirstChild.
        _affinityFittedCurve.SaveXML(concentrationNode)
      End If

      valuesNode = parentNode.OwnerDocument.CreateElement(_XML_CALCULATED_VALUES)
      resultsNode.AppendChild(valuesNode)

      ' LoadXML splits this text on line feeds, so the result strings must be separated by them.
      ' Trim removes the outer whitespace.
      For Each result In _affinityResults
        xmlString.Append(result.GetSaveString())
      Next
      valuesNode.InnerText = xmlString.ToString.Trim()

      baseParentNode = parentNode.OwnerDocument.CreateElement("BaseOverlay")
      evaluationNode.AppendChild(baseParentNode)
      ' The base overlay writes its own element inside BaseOverlay. LoadXML expects to find an
      ' Overlay element there.
      MyBase.SaveXML(baseParentNode, progressForm)
      _isDirty = False
    Catch ex As Exception
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Reverses SaveToolXML. The interval, model and calculated attributes are read without presence
  ''' checks and must exist. Finalized is optional and defaults to False.
  ''' </summary>
  Public Sub LoadXML(ByVal evaluationNode As System.Xml.XmlElement, ByVal progressForm As ProgressForm) Implements IEvaluationTool.LoadXML
    Dim argumentNode As System.Xml.XmlNode
    Dim argumentNodeList As System.Xml.XmlNodeList
    Dim baseNode As System.Xml.XmlElement
    Dim concentrationNode As System.Xml.XmlElement
    Dim curve As Curve
    Dim fitArguments As System.Xml.XmlNode
    Dim i As Integer
    Dim resultArray() As String
    Dim resultNodeString As String
    Dim result As Result
    Dim resultsNode As System.Xml.XmlNode
    Dim tmpFitArgument As FitArgument
    Dim valuesNode As System.Xml.XmlElement
    Dim version As String = evaluationNode.GetAttribute("Version")

    resultsNode = evaluationNode.SelectSingleNode(_XML_AFFINITY)

    _affinityCurveIntervalName = resultsNode.Attributes(_XML_CURVE_INTERVAL).Value
    ' Enum.Parse accepts the names that ToString wrote when saving. An unknown name throws
    ' ArgumentException.
    _affinityCurveIntervalValue = DirectCast([Enum].Parse(GetType(CurveInterval.CurveInitervalValue), resultsNode.Attributes(_XML_CURVE_INTERVAL_VALUE).Value), CurveInterval.CurveInitervalValue)
    _affinityFitModel = DirectCast([Enum].Parse(GetType(AffinityFitModel), resultsNode.Attributes(_XML_FIT_MODEL).Value), AffinityFitModel)
    _hasResults = Boolean.Parse(resultsNode.Attributes(_XML_FIT_CALCULATED).Value)
    If Not resultsNode.Attributes("Finalized") Is Nothing Then
      _finalized = Boolean.Parse(resultsNode.Attributes("Finalized").Value)
    Else
      _finalized = False
    End If

    fitArguments = resultsNode.SelectSingleNode(_XML_FIT_ARGUMENTS)
    If Not fitArguments Is Nothing Then
      ' The array is sized to the number of Argument elements; zero elements gives an empty array.
      ' If FitArguments is absent, _arguments keeps its previous value.
      ReDim _arguments(fitArguments.SelectNodes(_XML_ARGUMENT).Count - 1)
      argumentNodeList = fitArguments.SelectNodes(_XML_ARGUMENT)
      For i = 0 To argumentNodeList.Count - 1
        argumentNode = argumentNodeList.Item(i)
        tmpFitArgument = New FitArgument
        tmpFitArgument.name = argumentNode.Attributes(_XML_ARGUMENT_NAME).Value
        tmpFitArgument.argumentType = (DirectCast([Enum].Parse(GetType(FitArgument.FitArgumentType), argumentNode.Attributes(_XML_ARGUMENT_TYPE).Value), FitArgument.FitArgumentType))
        tmpFitArgument.allowNegative = Boolean.Parse(argumentNode.Attributes(_XML_ARGUMENT_ALLOW_NEGATIVE).Value)
        ' Parsed with the invariant culture to match the save, so text such as "1E-06" reads
        ' correctly whatever the machine's decimal separator.
        tmpFitArgument.scale = Double.Parse(argumentNode.Attributes(_XML_ARGUMENT_SCALE).Value, System.Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo)
        ' Each argument gets back a single starting value, because only one value per argument is
        ' saved.
        ReDim tmpFitArgument.fitVariable(0)
        tmpFitArgument.fitVariable(0) = Double.Parse(argumentNode.InnerText, System.Globalization.NumberStyles.Float, System.Globalization.NumberFormatInfo.InvariantInfo)
        _arguments(i) = tmpFitArgument
      Next
    End If

    ' A new list replaces the old one, so a list handed out earlier through ConcentrationCurves
    ' keeps its old content.
    _affinityConcentrationCurves = New ArrayList

    concentrationNode = resultsNode.Item(_XML_CONCENTRATION_CURVE)
    argumentNodeList = concentrationNode.SelectNodes(EXPORT_CURVE)
    ' The loop variable reuses concentrationNode. Each matching child element becomes one
    ' concentration curve.
    For Each concentrationNode In argumentNodeList
      curve = New Curve(concentrationNode)
      _affinityConcentrationCurves.Add(curve)
    Next

    ' Rebuilds the merged curve from the visible loaded points. If no arguments were loaded,
    ' defaults are derived here as well.
    CreateSingleConcentrationCurve()

    concentrationNode = resultsNode.Item(_XML_FITTED_CURVE)
    If Not concentrationNode Is Nothing Then
      _affinityFittedCurve = New Curve(CType(concentrationNode.FirstChild, Xml.XmlElement))
    Else
      _affinityFittedCurve = Nothing
    End If

    _affinityResults = New ArrayList
    valuesNode = resultsNode.Item(_XML_CALCULATED_VALUES)
    ' Results are split on line feeds and empty pieces are skipped. For example, "a", an empty
    ' line and "b" give two results.
    resultArray = valuesNode.InnerText.Split(Chr(10))
    For Each resultNodeString In resultArray
      If resultNodeString.Length > 0 Then
        result = New Result(resultNodeString)
        _affinityResults.Add(result)
      End If
    Next

    ' Both BaseOverlay and the Overlay element inside it are required. If either is missing, Item
    ' returns Nothing and the next call fails.
    baseNode = evaluationNode.Item("BaseOverlay").Item("Overlay")
    MyBase.ParseOverlayXMLNode(baseNode, progressForm)
    ' A file saved with results opens showing the evaluation curves instead of the traces.
    _showCurves = Not _hasResults
    _isDirty = False
  End Sub

  Public ReadOnly Property ShowInGUI() As Boolean Implements IEvaluationTool.ShowInGUI
    Get
      Return True
    End Get
  End Property

  Public Overrides Sub Dispose()
    ' The form is disposed and the fitter reference dropped before the base overlay disposes
    ' itself.
    If Not _affinityForm Is Nothing Then
      _affinityForm.Dispose()
      _affinityForm = Nothing
    End If
    If Not _fitter Is Nothing Then
      _fitter = Nothing
    End If
    MyBase.Dispose()
  End Sub

  Public Overrides ReadOnly Property DataType() As String
    Get
      Return "IEvaluationTool"
    End Get
  End Property

  Public Overrides Function FindCurve(ByVal name As String, ByRef myCurve As Curve) As Boolean
    ' Searches through Curves, so while evaluation curves are shown only those are searched. The
    ' ByRef argument is the loop variable, so on success it holds the match, and on failure it is
    ' set to Nothing.
    For Each myCurve In Curves()
      If myCurve.Name.Equals(name) Then
        Return True
      End If
    Next
    myCurve = Nothing
    Return False
  End Function

  'Can find both base and evaluation curves
  Public Overrides Function GetCurve(ByVal name As String) As Curve
    ' Search order is concentration curves, then the fitted curve, then the base traces. When
    ' finalized, only the merged curve is tried among the concentration curves.
    Dim concentrationCurve As Curve = Nothing

    If _finalized Then
      concentrationCurve = _affinityConcentrationSingleCurve
    Else
      For Each concentrationCurve In _affinityConcentrationCurves
        If concentrationCurve.Name.Equals(name) Then Return concentrationCurve
      Next
    End If

    If Not concentrationCurve Is Nothing AndAlso concentrationCurve.Name.Equals(name) Then
      Return concentrationCurve
    End If

    If Not _affinityFittedCurve Is Nothing AndAlso _affinityFittedCurve.Name.Equals(name) Then
      Return _affinityFittedCurve
    End If
    Return MyBase.GetCurve(name)
  End Function

  Public Overrides ReadOnly Property Curves() As ArrayList
    Get
      ' The traces are hidden only while results exist. Without results, the traces are returned
      ' even if _showCurves is false.
      If _hasResults AndAlso Not _showCurves Then
        Return EvaluationCurves
      End If
      Return _curves
    End Get
  End Property

  Public Overloads ReadOnly Property Curves(ByVal onlyBase As Boolean) As ArrayList
    Get
      ' Builds a new list on every call: evaluation curves first (only when results exist and
      ' onlyBase is false), then the traces.
      Dim curveList As New ArrayList
      If Not onlyBase AndAlso _hasResults Then
        curveList.AddRange(EvaluationCurves)
      End If
      curveList.AddRange(_curves)
      Return curveList
    End Get
  End Property

  Public ReadOnly Property EvaluationCurves() As Collections.ArrayList
    Get
      Dim curve As Curve
      Dim result As New ArrayList
      ' The list is built fresh each call. The fitted curve comes first, then either the merged
      ' curve (when finalized) or every per-concentration curve.
      If Not _affinityFittedCurve Is Nothing Then
        result.Add(_affinityFittedCurve)
      End If
      If _finalized Then
        If Not _affinityConcentrationSingleCurve Is Nothing Then
          result.Add(_affinityConcentrationSingleCurve)
        End If
      Else
        For Each curve In _affinityConcentrationCurves
          result.Add(curve)
        Next
      End If
      Return result
    End Get
  End Property

  Public Overrides Property XAxisLabel() As String
    Get
      ' The label is overridden only during the fit step with traces hidden. The setter always
      ' writes to the base, so the stored label is never replaced.
      If _inFitStep AndAlso Not _showCurves Then
        Return _X_AXIS_CONC_LABEL
      End If
      Return MyBase.XAxisLabel
    End Get
    Set(ByVal value As String)
      MyBase.XAxisLabel = value
    End Set
  End Property

  Public Overrides Property XAxisUnit() As Run.XAxisUnits
    Get
      ' Other is reported during the fit step. Affinity_FitCurve maps Other to the unit "M" for
      ' the fitter.
      If _inFitStep AndAlso Not _showCurves Then
        Return Run.XAxisUnits.Other
      End If
      Return MyBase.XAxisUnit
    End Get
    Set(ByVal value As Run.XAxisUnits)
      MyBase.XAxisUnit = value
    End Set
  End Property


#Region "Affinity-specific properties and methods for the gui"

#Region "Properties for GUI"

  Friend ReadOnly Property ConcentrationSingleCurve() As Curve
    Get
      Return _affinityConcentrationSingleCurve
    End Get
  End Property

  Friend ReadOnly Property ConcentrationCurves() As ArrayList
    Get
      Return _affinityConcentrationCurves
    End Get
  End Property

  Friend ReadOnly Property HasFittedResults() As Boolean
    Get
      Return Not _affinityFittedCurve Is Nothing
    End Get
  End Property

  Friend ReadOnly Property IMainGUI() As IMainGUI
    Get
      Return _affinityMainGUI
    End Get
  End Property

#Region "State variables for export/hiding of evaluation curve"

  Friend Property InFitStep() As Boolean
    Get
      Return _inFitStep
    End Get
    Set(ByVal value As Boolean)
      _inFitStep = value
    End Set
  End Property

#End Region 'State variables for export/hiding

#End Region 'Properties for GUI

#Region "Availible methods for GUI."


#End Region 'Availible methods for GUI

#End Region 'Affinity-specific properties and methods for the gui




#Region "Methods public only to AffinityForm"

#Region "The properties and sub routines that is used by the gui."

#Region "Public variables for setting the tool state"

  Friend Property Affinity_FitArguments() As FitArgument()
    Get
      ' Returns the live array. Affinity_FitCurve scales a copy, so the values kept here stay
      ' unscaled.
      Return _arguments
    End Get
    Set(ByVal value As FitArgument())
      _arguments = value
    End Set
  End Property

#End Region 'Public variables for setting the tool state

#Region "Variables for control of evaluation curve"

  Friend ReadOnly Property Affinity_MainGUI() As IMainGUI
    Get
      Return _affinityMainGUI
    End Get
  End Property

  'The last copied curve interval name
  Friend ReadOnly Property Affinity_CurveIntervalName() As String
    Get
      Return _affinityCurveIntervalName
    End Get
  End Property

  'The last copied curve interval value type
  Friend ReadOnly Property Affinity_CurveIntervalValue() As CurveInterval.CurveInitervalValue
    Get
      Return CType(_affinityCurveIntervalValue, CurveInterval.CurveInitervalValue)
    End Get
  End Property

  'The current model used to fit the result.
  Friend Property Affinity_FitModel() As AffinityFitModel
    Get
      Return _affinityFitModel
    End Get
    Set(ByVal value As AffinityFitModel)
      ' A model change alone keeps any existing arguments. Defaults for the new model appear only
      ' after Affinity_FitArguments is assigned, for example from AffinityGetFitArguments.
      _affinityFitModel = value
      If _arguments Is Nothing Then
        Select Case _affinityFitModel
          Case AffinityFitModel.Affinity
            _arguments = FitArgumentsAffinity()
          Case AffinityFitModel.AffinityAggregation
            _arguments = FitArgumentsAffinityWithAggregation()
          Case AffinityFitModel.AffinityOffset
            _arguments = FitArgumentsAffinityWithOffset()
          Case AffinityFitModel.AffinityOneToTwo
            _arguments = FitArgumentsAffinityoneToTwo()
          Case AffinityFitModel.EC50HiLo
            _arguments = FitArgumentsEC50(True)
          Case AffinityFitModel.EC50LoHi
            _arguments = FitArgumentsEC50(False)
          Case AffinityFitModel.Linear
            _arguments = FitArgumentsLinear()
          Case Else
            Throw New Exception("Unknown fit model")
        End Select
      End If
      ' Marks the tool dirty on every assignment, even when the model is unchanged.
      _isDirty = True
    End Set
  End Property

  Friend Property Affinity_HasResults() As Boolean
    Get
      Return _hasResults
    End Get
    Set(ByVal value As Boolean)
      _hasResults = value
    End Set
  End Property

  Friend Property Affinity_ShowCurves() As Boolean
    Get
      Return _showCurves
    End Get
    Set(ByVal value As Boolean)
      _showCurves = value
      ' Curve removal is allowed only while the traces are shown.
      _allowCurveRemove = _showCurves
    End Set
  End Property

#End Region

#End Region 'Properties for controls on panel

#Region "Sub routines that performs actions for the gui."

  ''' <summary>
  ''' Returns default fit arguments according to the selected model
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Function AffinityGetFitArguments() As FitArgument()
    ' Returns Nothing when there is no merged curve, since defaults such as Xmid come from its
    ' range. It builds fresh defaults each call and leaves _arguments untouched.
    If _affinityConcentrationSingleCurve Is Nothing Then Return Nothing
    Select Case _affinityFitModel
      Case AffinityFitModel.Affinity
        Return FitArgumentsAffinity()
      Case AffinityFitModel.AffinityAggregation
        Return FitArgumentsAffinityWithAggregation()
      Case AffinityFitModel.AffinityOffset
        Return FitArgumentsAffinityWithOffset()
      Case AffinityFitModel.AffinityOneToTwo
        Return FitArgumentsAffinityoneToTwo()
      Case AffinityFitModel.EC50HiLo
        Return FitArgumentsEC50(True)
      Case AffinityFitModel.EC50LoHi
        Return FitArgumentsEC50(False)
      Case AffinityFitModel.Linear
        Return FitArgumentsLinear()
      Case Else
        Throw New Exception("Unknown fit model")
    End Select
  End Function

  ''' <summary>
  ''' Sets the tool as finalized
  ''' </summary>
  ''' <remarks>When finalized the concentration curve is replaced by a concentration / signal curve created from the shown curves</remarks>
  Friend Sub SetAsFinalized()
    ' The undo entry is recorded before the flag changes. The overview and miniature are then
    ' redrawn, so they show only the merged concentration curve.
    _affinityMainGUI.AddUndo(_UNDO_FINALIZED_ITEM & _displayName)
    _finalized = True
    _affinityMainGUI.PopulateOverviewGUI()
    _affinityMainGUI.UpdateMiniature()
  End Sub

  Friend Sub Affinity_HideFitCurve()
    ' Clears the fit curve and the results but leaves _hasResults set.
    _affinityFittedCurve = Nothing
    _affinityResults = New ArrayList
  End Sub

  Friend Sub Affinity_HideConcentrationCurve()
    ' Empties the per-concentration curves only. The merged curve and _hasResults are left
    ' unchanged.
    _affinityConcentrationCurves = New ArrayList
  End Sub

  'Create a new concentration series curve from curves of the same interval
  Friend Sub Affinity_CreateConcentrationCurve(ByVal intervalName As String, ByVal valueType As CurveInterval.CurveInitervalValue)
    Dim concentrationCurve As Curve
    Dim curveInterval As CurveInterval
    Dim i As Integer
    Dim intervals As New ArrayList
    Dim signal As Double

    ' The interval name and value type are stored first, so a later parameterless call and
    ' SaveToolXML reuse them.
    _affinityCurveIntervalName = intervalName
    _affinityCurveIntervalValue = DirectCast(valueType, CurveInterval.CurveInitervalValue)

    Dim curve As Curve
    For Each curve In _curves
      ' Item returns the trace's interval with this name. Traces that lack the interval are
      ' skipped.
      curveInterval = curve(_affinityCurveIntervalName)
      If Not curveInterval Is Nothing Then
        ' The interval inherits the trace's visibility, so a hidden trace produces a hidden point
        ' that is left out of the merged curve.
        curveInterval.Visible = curve.Visible
        intervals.Add(curveInterval)
      End If
    Next

    ' Sorts by ascending ligand concentration. ArrayList.Sort is unstable, so intervals with equal
    ' concentrations may come out in any order.
    intervals.Sort(New CurveIntervalConcentrationComparer)

    _affinityConcentrationCurves = New ArrayList

    For Each curveInterval In intervals
      ' The selected statistic of the interval, for example Average, becomes the y-value of the
      ' point.
      signal = curveInterval(DirectCast(valueType, CurveInterval.CurveInitervalValue))
      concentrationCurve = New Curve(curveInterval.Curve.LigandConcentration.ToString(_preferences.NumberFormatScientific), "", curveInterval.Curve.RunID, Drawing.Color.Blue)
      concentrationCurve.Ligand = curveInterval.Curve.Ligand
      concentrationCurve.LigandConcentration = curveInterval.Curve.LigandConcentration
      concentrationCurve.Target = curveInterval.Curve.Target
      concentrationCurve.Description = String.Format("Curve interval: {0} ({1})", curveInterval.Name, valueType.ToString)
      ' The tag keeps the name of the source trace. The curve's own name is the formatted
      ' concentration.
      concentrationCurve.Tag = curveInterval.Curve.Name
      concentrationCurve.ZedGraphLineVisible = False
      concentrationCurve.ZedGraphSymbolVisible = True
      concentrationCurve.ZedGraphSymbol = ZedGraph.SymbolType.Circle
      concentrationCurve.ZedGraphSymbolFilled = True
      ' Each concentration curve holds exactly one point: the concentration and the signal.
      concentrationCurve.AppendDataPoint(curveInterval.Curve.LigandConcentration, signal)
      concentrationCurve.Visible = curveInterval.Visible

      ' If three traces share the concentration text X, the curves are named X, X(1) and X(2),
      ' each suffix tried upward until unused.
      i = 1
      While IsReplicate(concentrationCurve.Name)
        concentrationCurve.Name = String.Format("{0}({1})", curveInterval.Curve.LigandConcentration.ToString(_preferences.NumberFormatScientific), i.ToString)
        i += 1
      End While
      _affinityConcentrationCurves.Add(concentrationCurve)
    Next

    ' The merged curve is rebuilt. _hasResults becomes true even when no point is visible and the
    ' merged curve ends up as Nothing.
    CreateSingleConcentrationCurve()

    _hasResults = True
  End Sub

  Private Function IsReplicate(ByVal concentration As String) As Boolean
    Dim concCurve As Curve
    For Each concCurve In _affinityConcentrationCurves
      ' The match is exact and case-sensitive, checked against the curves already added in this
      ' build.
      If concCurve.Name.Equals(concentration) Then
        Return True
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Points are appended in list order, which is ascending concentration. For example, visible
  ''' points (1E-7, 5) and (1E-6, 9) plus a hidden one at 1E-5 give a two-point curve.
  ''' </summary>
  Private Sub CreateSingleConcentrationCurve()
    Dim curve As Curve

    _affinityConcentrationSingleCurve = New Curve("Concentration plot", "Concentration / signal plot", ID, Drawing.Color.Blue)
    _affinityConcentrationSingleCurve.ZedGraphLineVisible = False
    _affinityConcentrationSingleCurve.ZedGraphSymbolVisible = True
    _affinityConcentrationSingleCurve.ZedGraphSymbol = ZedGraph.SymbolType.Circle
    _affinityConcentrationSingleCurve.ZedGraphSymbolFilled = True
    For Each curve In _affinityConcentrationCurves
      If curve.Visible Then
        _affinityConcentrationSingleCurve.AppendDataRange(curve.XArray, curve.YArray)
      End If
    Next

    ' An empty merge becomes Nothing. GetNumericalValue and AffinityGetFitArguments treat Nothing
    ' as having no data.
    If _affinityConcentrationSingleCurve.NumberOfPoints = 0 Then
      _affinityConcentrationSingleCurve = Nothing
      Return
    End If

    ' Defaults are created only the first time. Arguments that already exist are kept.
    If _arguments Is Nothing Then
      _arguments = AffinityGetFitArguments()
    End If
  End Sub

  Friend Sub Affinity_CreateConcentrationCurve()
    ' Rebuilds with the last interval and value type, and does nothing until an interval has been
    ' chosen.
    If _affinityCurveIntervalName <> "" Then Affinity_CreateConcentrationCurve(_affinityCurveIntervalName, _affinityCurveIntervalValue)
  End Sub

#Region "Methods for controlling the fit"

#Region "Fitting methods"

  ''' <summary>
  ''' A new instance is created for each fit. WithEvents connects the handlers below to it.
  ''' </summary>
  <NonSerialized()> Private WithEvents _fitter As rmathif.RMath
  <NonSerialized()> Private WithEvents _progressForm As ProgressForm
  ''' <summary>
  ''' The wait loop in Affinity_FitCurve polls this flag, and the Aborted and Finished handlers
  ''' clear it.
  ''' </summary>
  <NonSerialized()> Private _doingFit As Boolean
  ''' <summary>
  ''' True after Finished and false after Aborted. The fit uses it to decide whether results are
  ''' stored.
  ''' </summary>
  <NonSerialized()> Private _fitResults As Boolean

  'Utility function that is used to scale fitvariables
  Private Sub ScaleFitArguments(ByRef arguments() As FitArgument)
    Dim i As Integer
    Dim j As Integer
    Dim scale As Double

    ' Divides each argument's values by its first value, so the fitter works near 1, and stores
    ' that divisor to scale back later. For example, 2E-6 gets scale 2E-6 and becomes 1. A zero
    ' first value keeps scale 1.
    For i = 0 To arguments.Length - 1
      scale = arguments(i).fitVariable(0)
      If scale = 0 Then scale = 1
      arguments(i).scale = scale
      For j = 0 To arguments(i).fitVariable.Length - 1
        arguments(i).fitVariable(j) /= scale
      Next
    Next
  End Sub

  ''' <summary>
  ''' Builds the fitter input from the merged curve, runs the fit while pumping events until a
  ''' handler ends it, then converts the scaled output back into results and a fitted curve. It
  ''' needs the merged curve and the main GUI.
  ''' </summary>
  Friend Sub Affinity_FitCurve(ByVal progressForm As ProgressForm)
    Dim argument As FitArgument
    Dim unit As String = Nothing
    Dim xUnit As String
    Dim curvesC2 As New ArrayList
    Dim curveC2 As New rmathif.CurveXYC
    Dim fitArguments() As FitArgument
    Dim targetfcn As rmathif.RMath.targetfcn

    _fitter = New rmathif.RMath("<RMATH_LICENSE_KEY>")
    _progressForm = progressForm

    ' Each model maps to its own target function in the fitter.
    Select Case _affinityFitModel
      Case AffinityFitModel.Affinity
        targetfcn = rmathif.RMath.targetfcn.Affinity
      Case AffinityFitModel.AffinityAggregation
        targetfcn = rmathif.RMath.targetfcn.AffinityWithAggregation
      Case AffinityFitModel.AffinityOffset
        targetfcn = rmathif.RMath.targetfcn.AffinityWithOffset
      Case AffinityFitModel.AffinityOneToTwo
        targetfcn = rmathif.RMath.targetfcn.AffinityOneToTwo
      Case AffinityFitModel.EC50HiLo
        targetfcn = rmathif.RMath.targetfcn.EC50hilo
      Case AffinityFitModel.EC50LoHi
        targetfcn = rmathif.RMath.targetfcn.EC50lohi
      Case AffinityFitModel.Linear
        targetfcn = rmathif.RMath.targetfcn.Linear
      Case Else
        Throw New Exception("Unknown fit model")
    End Select

    ' Copies the merged curve's points into the fitter's curve type. This requires the merged
    ' curve to exist.
    With _affinityConcentrationSingleCurve
      For i As Integer = 0 To .XArray.Length - 1
        curveC2.Add(.XArray(i), .YArray(i))
      Next
    End With
    curvesC2.Add(curveC2)

    ' The fit works on a copy, so scaling never changes _arguments. The copy then receives fresh
    ' scales.
    fitArguments = CopyFitArguments(_arguments)
    ScaleFitArguments(fitArguments)

    xUnit = GetXUnitShortName(Me.XAxisUnit)
    If Me.XAxisUnit = Run.XAxisUnits.Other Then xUnit = "M"

    ' If preparation fails, a message is shown and the method returns before the GUI is disabled
    ' or the busy flag is set.
    If Not _fitter.FitPrepare(fitArguments, curvesC2, targetfcn, _yaxisLabel, xUnit) Then
      MsgBox("Fit failed!", MsgBoxStyle.Exclamation, "TraceDrawer")
      Return
    End If

    ' With the GUI disabled, the loop checks every 500 ms and lets DoEvents process progress and
    ' abort events. It ends once Finished or Aborted clears _doingFit.
    _affinityMainGUI.EnableGUI(False)
    _doingFit = True
    _fitter.FitStart()
    While _doingFit
      Application.DoEvents()
      System.Threading.Thread.Sleep(500)
    End While
    If _fitResults Then
      ' Each display curve replaces the previous one, so the last curve returned is kept as the
      ' fitted curve.
      For Each curveC2 In _fitter.GetDisplayCurves
        _affinityFittedCurve = New Curve(_affinityFitModel.ToString & " fit", "Curve fitted to the data using " & _affinityFitModel.ToString, ID, Drawing.Color.Black)
        _affinityFittedCurve.AppendDataRange(curveC2.x, curveC2.y)
      Next

      _affinityResults = New ArrayList
      fitArguments = _fitter.FinalFitArguments
      For Each argument In fitArguments
        ' Values and errors are multiplied back by their scale. For example, a fitted 1.5 with
        ' scale 2E-6 gives 3E-6.
        _affinityResults.Add(New Result(argument.name, argument.fitVariable(0) * argument.scale, argument.unit, argument.errorMeasures(0) * argument.scale))
        ' Chi2 takes the squared unit of the last argument named Bmax, Top or m, for example "RU"
        ' becomes "RU^2". If no such argument exists, the unit stays Nothing.
        If argument.name.Equals("Bmax") OrElse argument.name.Equals("Top") OrElse argument.name.Equals("m") Then
          unit = argument.unit & "^2"
        Else
          'Keep the unit for the non-squared values.
        End If
      Next
      _affinityResults.Add(New Result("Chi2", _fitter.GetCHI2, unit))
    End If
    ' The tool is marked dirty and the GUI re-enabled whether the fit finished or was aborted.
    _isDirty = True
    _affinityMainGUI.EnableGUI(True)
  End Sub

  Friend Function CopyFitArguments(ByVal originalFitArguments() As FitArgument) As FitArgument()
    Dim newArguments(originalFitArguments.Length - 1) As FitArgument
    Dim originalFitArgument As FitArgument
    Dim newFitArgument As FitArgument
    For i As Integer = 0 To originalFitArguments.Length - 1
      originalFitArgument = originalFitArguments(i)
      ' Only the name, type, a cloned values array and allowNegative are passed on, so editing the
      ' copy's values never changes the original's array.
      newFitArgument = New FitArgument(originalFitArgument.name, originalFitArgument.argumentType, CType(originalFitArgument.fitVariable.Clone, Double()), originalFitArgument.allowNegative)
      newArguments(i) = newFitArgument
    Next
    Return newArguments
  End Function

  ''' <summary>
  ''' Creates a new initial fit argument with default values
  ''' </summary>
  ''' <param name="model">The fitmodel</param>
  ''' <param name="argumentName">The name of the argument, e.g Bmax, IC50</param>
  ''' <param name="defaultFitParameters">Outputs the default fit argument</param>
  ''' <returns>Returns false if the default values were not found</returns>
  ''' <remarks>Reads parameters from config. This needs to be done since some values are related to the original data. The string value is converted to a numerical value.</remarks>
  Private Function GetConfigParameters(ByVal model As AffinityFitModel, ByVal argumentName As String, ByRef defaultFitParameters As DefaultFitParameter) As Boolean
    Dim modelSection As Hashtable
    Dim defaultParameter As DefaultFitParameter
    'Read the configuration if not initialized
    If _configuration Is Nothing Then
      _configuration = DirectCast(ConfigurationManager.GetSection(_CONFIG_SECTION), Hashtable)
      If _configuration Is Nothing Then Return False
    End If

    ' The model's enum name selects the section and the argument name selects the parameter. A
    ' missing level returns False. The clone keeps callers from altering the cached configuration.
    modelSection = DirectCast(_configuration.Item(model.ToString), Hashtable)
    If modelSection Is Nothing Then Return False
    defaultParameter = DirectCast(modelSection.Item(argumentName), DefaultFitParameter)
    If defaultParameter Is Nothing Then Return False

    defaultFitParameters = DirectCast(defaultParameter.Clone, DefaultFitParameter)
    Return True
  End Function

  ''' <summary>
  ''' Creates a new initial fit argument with default values
  ''' </summary>
  ''' <param name="model">The fitmodel</param>
  ''' <param name="argumentName">The name of the argument, e.g Bmax, IC50</param>
  ''' <param name="value">Outputs the value of the default parameter</param> 
  ''' <param name="scope">Outputs the fit scope of the default parameter </param>
  ''' <param name="allowNegative">Outputs the allow negative of the default parameter </param>
  ''' <returns>Returns false if the default values were not found</returns>
  ''' <remarks>Reads parameters from config. This needs to be done since some values are related to the original data. The string value is converted to a numerical value.
  ''' </remarks>
  Private Function GetConfigParameters(ByVal model As AffinityFitModel, ByVal argumentName As String, ByRef value As Double, ByRef scope As FitArgument.FitArgumentType, ByRef allowNegative As Boolean) As Boolean
    Dim defaultFitParameters As DefaultFitParameter = Nothing
    Dim foundDefaultParameter As Boolean
    ' Unpacks the stored parameter into numbers. When nothing is found, the ByRef outputs are left
    ' as they were.
    foundDefaultParameter = GetConfigParameters(model, argumentName, defaultFitParameters)

    If foundDefaultParameter Then
      value = GetNumericalValue(defaultFitParameters)
      scope = defaultFitParameters.Scope
      allowNegative = defaultFitParameters.AllowNegative
      Return True
    End If
    Return False
  End Function


  Private Function GetNumericalValue(ByVal parameter As DefaultFitParameter) As Double
    Dim val As Double
    ' A plain numeric value is used as it stands. Otherwise the value is a token resolved against
    ' the merged curve's range.
    If StringToDouble(parameter.Value, val, True) Then
      Return val
    End If
    ' Tokens need data: with no merged curve, or with an unknown token, the result is NaN.
    If _affinityConcentrationSingleCurve Is Nothing Then Return Double.NaN

    Select Case parameter.Value
      Case "Xmin", "Cmin"
        val = _affinityConcentrationSingleCurve.XMin
        ' Negative values are flipped when negatives are not allowed, for example a YMin of -3
        ' gives 3. The same rule applies in each case below.
        If val < 0 AndAlso Not parameter.AllowNegative Then val = Math.Abs(val)
        Return val
      Case "Xmax", "Cmax"
        val = _affinityConcentrationSingleCurve.XMax
        If val < 0 AndAlso Not parameter.AllowNegative Then val = Math.Abs(val)
        Return val
      Case "Xmid", "Cmid"
        ' For example, with XMin 1E-8 and XMax 1E-6, Xmid is 5.05E-7 and 1/Xmid is about 1.98E6.
        val = (_affinityConcentrationSingleCurve.XMin + _affinityConcentrationSingleCurve.XMax) / 2
        If val < 0 AndAlso Not parameter.AllowNegative Then val = Math.Abs(val)
        Return val
      Case "Ymin"
        val = _affinityConcentrationSingleCurve.YMin
        If val < 0 AndAlso Not parameter.AllowNegative Then val = Math.Abs(val)
        Return val
      Case "Ymax"
        val = _affinityConcentrationSingleCurve.YMax
        If val < 0 AndAlso Not parameter.AllowNegative Then val = Math.Abs(val)
        Return val
      Case "Ymid"
        val = (_affinityConcentrationSingleCurve.YMin + _affinityConcentrationSingleCurve.YMax) / 2
        If val < 0 AndAlso Not parameter.AllowNegative Then val = Math.Abs(val)
        Return val
      Case "1/Xmid", "1/Cmid"
        val = 1 / ((_affinityConcentrationSingleCurve.XMin + _affinityConcentrationSingleCurve.XMax) / 2)
        ' A zero midpoint makes the division infinite. The fixed value 10000000000 is then
        ' returned, skipping the sign rule.
        If Double.IsInfinity(val) Then Return 10000000000
        If val < 0 AndAlso Not parameter.AllowNegative Then val = Math.Abs(val)
        Return val
      Case "1/Ymid"
        val = 1 / ((_affinityConcentrationSingleCurve.YMin + _affinityConcentrationSingleCurve.YMax) / 2)
        If Double.IsInfinity(val) Then Return 10000000000
        If val < 0 AndAlso Not parameter.AllowNegative Then val = Math.Abs(val)
        Return val
      Case Else
        Return Double.NaN
    End Select
  End Function

#End Region 'Fitting methods

#End Region

#End Region 'Sub routines for gui

#Region "Print data methods"

  Private Function GetStampaResultTables() As ArrayList
    Dim resultTables As New ArrayList
    Dim runColumns(2) As PrintTools.TableColumn
    Dim dataTable As DataTable
    Dim tblSize As Integer
    Dim tableXMLFormat As Xml.XmlElement
    Dim colSizes() As Integer

    ' Widths are computed from the current results. When their sum passes 727, only the first
    ' column shrinks. For example, 500, 150 and 120 sum to 770, so the first column becomes 457.
    dataTable = CreateResultDataTable()
    colSizes = PrintTools.CalculatePrintColumnWidths(dataTable)
    For Each size As Integer In colSizes
      tblSize += size
    Next
    runColumns(0).name = _PRINT_TABLE_RESULT_COL
    If tblSize > 727 Then
      runColumns(0).width = 727 - colSizes(1) - colSizes(2)
    Else
      runColumns(0).width = colSizes(0)
    End If
    runColumns(0).align = "Left"
    runColumns(0).label = _PRINT_TABLE_RESULT_COL

    runColumns(1).name = _PRINT_TABLE_VALUE_COL
    runColumns(1).label = _PRINT_TABLE_VALUE_COL
    runColumns(1).width = colSizes(1)
    runColumns(1).align = "Right"

    runColumns(2).name = _PRINT_TABLE_ERROR_COL
    runColumns(2).label = _PRINT_TABLE_ERROR_COL
    runColumns(2).width = colSizes(2)
    runColumns(2).align = "Right"

    tableXMLFormat = PrintTools.CreateStampaTable(_PRINT_TABLE_NAME, 50, 550, 727, 25, _PRINT_TABLE_NAME, "", runColumns, Drawing.Color.Black)
    resultTables.Add(tableXMLFormat)

    Return resultTables
  End Function

  Private Function GetStampaResultValues() As ArrayList
    Dim resultTables As New ArrayList
    Dim dataTable As DataTable

    ' The values table matches the layout from GetStampaResultTables because both come from
    ' CreateResultDataTable.
    dataTable = CreateResultDataTable()
    resultTables.Add(dataTable)

    Return resultTables
  End Function

  Private Function GetRTFResultTables() As String
    Dim dataTable As DataTable

    dataTable = CreateResultDataTable()
    ' Builds the rich text from a fresh result table on every call.
    Return PrintTools.BuildTableRTF(dataTable, True, False)
  End Function

#End Region 'Print data methods

#Region "Data table creators"

#Region "Creates the data table with results"

  Private Function CreateResultDataTable() As DataTable
    Dim dataTable As DataTable
    Dim resultString As String

    dataTable = New DataTable(_PRINT_TABLE_NAME)
    dataTable.Columns.Add(New DataColumn(_PRINT_TABLE_RESULT_COL))
    dataTable.Columns.Add(New DataColumn(_PRINT_TABLE_VALUE_COL))
    dataTable.Columns.Add(New DataColumn(_PRINT_TABLE_ERROR_COL))

    Dim result As Result
    For Each result In _affinityResults
      ' A row label becomes "Name (unit)" when a unit exists. The error cell stays empty when a
      ' result has no error measure, as with Chi2.
      If result.HasUnit Then
        resultString = String.Format("{0} ({1})", result.Name, result.Unit)
      Else
        resultString = result.Name
      End If
      If result.HasErrorMeasure Then
        dataTable.Rows.Add(New Object() {resultString, result.Value.ToString(_preferences.NumberFormatScientific), result.ErrorMeasure.ToString(_preferences.NumberFormatScientific)})
      Else
        dataTable.Rows.Add(New Object() {resultString, result.Value.ToString(_preferences.NumberFormatScientific), ""})
      End If
    Next

    Return dataTable
  End Function

#End Region 'Creates the data table with results

#Region "Creates the summary data table"

  Private Function CreateSummaryDataTable() As DataTable
    Dim dataTable As DataTable
    Dim resultString As String

    dataTable = New DataTable(_PRINT_TABLE_NAME)

    ' Without results the table has no columns. With results but no fit, it has only the
    ' Evaluation column and the display name.
    If _hasResults Then

      dataTable.Columns.Add(New DataColumn("Evaluation", GetType(String)))
      Dim allResults As String = DisplayName & "@"

      Dim result As Result
      For Each result In _affinityResults
        If result.HasUnit Then
          resultString = String.Format("{0} ({1})", result.Name, result.Unit)
        Else
          resultString = result.Name
        End If
        dataTable.Columns.Add(New DataColumn(resultString, GetType(String)))
        allResults &= result.Value.ToString(_preferences.NumberFormatScientific) & "@"
      Next
      dataTable.Rows.Add(allResults.Substring(0, allResults.Length - 1).Split("@"c))
    End If
    Return dataTable
  End Function

#End Region 'Creates the data table with summary results

#End Region 'Data table creators

#End Region 'Methods public only to AffinityForm

#Region "Enumeration of different fit models."

  ''' <summary>
  ''' These names are written to and parsed from saved files, so renaming one stops files that use
  ''' it from loading.
  ''' </summary>
  Friend Enum AffinityFitModel
    Affinity
    AffinityAggregation
    AffinityOffset
    AffinityOneToTwo
    EC50HiLo
    EC50LoHi
    Linear
  End Enum

#End Region 'Enumeration of different fit models.

#Region "Eventhandlers for the tool"

  Private Sub _fitter_Aborted(ByVal msg As String) Handles _fitter.Aborted
    ' Ends the wait loop in Affinity_FitCurve with no results stored.
    Try
      _doingFit = False
      _fitResults = False
    Catch ex As Exception
      OnException(ex)
    End Try
  End Sub

  Private Sub _fitter_Finished(ByVal converged As Boolean, ByVal results As String) Handles _fitter.Finished
    ' Any finish counts as a result, whatever the converged flag says.
    _doingFit = False
    _fitResults = True
  End Sub

  ''' <summary>
  ''' A counter driving the progress bar. It wraps from 99 back to 0.
  ''' </summary>
  Private i As Integer
  Private Sub _fitter_Progress(ByVal iteration As Integer, ByVal chi2 As Double, ByVal progress As String) Handles _fitter.Progress
    ' Only the text before the first "|" of the progress string is shown.
    _progressForm.ProgressOperationThreadSafe(progress.Split(New Char() {"|"c})(0))
    _progressForm.ProgressThreadSafe(i)
    i += 1
    If i = 100 Then
      i = 0
    End If
  End Sub

  Private Sub _progressForm_Abort() Handles _progressForm.Abort
    Try
      Dim res As MsgBoxResult
      ' The button works in two stages. The first press asks the fitter to stop after the current
      ' iteration and relabels the button Abort. A later press asks for confirmation and then
      ' aborts with no result.
      If _progressForm.ProgressAbortButtonText = "Stop" Then
        _fitter.FitStop()
        _progressForm.ProgressOperation = "Waiting for the current iteration to finish..."
        _progressForm.ProgressAbortButtonText = "Abort"
      Else
        res = MsgBox("The fit will be aborted and no result obtained." & Chr(10) & "Do you want to abort the fit?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TraceDrawer")
        If res = MsgBoxResult.Yes Then
          _fitter.FitAbort()
          _progressForm.ProgressOperation = "Aborting the fit process..."
        End If
      End If
    Catch ex As Exception
      OnException(ex)
    End Try
  End Sub

#End Region

#Region "Classes used for ordering of curve intervals"

  Private Class CurveIntervalConcentrationComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
      Dim curveInterval1 As CurveInterval = DirectCast(x, CurveInterval)
      Dim curveInterval2 As CurveInterval = DirectCast(y, CurveInterval)

      ' The sign of the concentration difference gives an ascending order. Equal concentrations
      ' return 0.
      If curveInterval1.Curve.LigandConcentration - curveInterval2.Curve.LigandConcentration > 0 Then
        Return 1
      ElseIf curveInterval1.Curve.LigandConcentration - curveInterval2.Curve.LigandConcentration < 0 Then
        Return -1
      Else
        Return 0
      End If
    End Function
  End Class

#End Region 'Classes used for ordering of curve intervals

End Class
