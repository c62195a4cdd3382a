#Region "Imports"

Imports Microsoft.VisualBasic

Imports rmathif
Imports rmathif.FitArgument
Imports System.Configuration
Imports System.Xml.XPath
Imports System.Runtime.InteropServices
Imports System.Threading

#End Region ' Imports

<Serializable()> _
Partial Public Class KineticsCompetition
  Inherits Overlay
  Implements IEvaluationTool

#Region " Enums "

  ''' <summary>
  ''' Chooses the target function passed to the fitter in FitCurves, the default argument set built
  ''' by FitModel, GetDefaultFitValues and GetDefaultFitVariableValue, and the top-level key looked
  ''' up in the configuration section.
  ''' </summary>
  Friend Enum CompetitionFitModel
    OneOneCompetition
    OneOneSelfCompetition
  End Enum

#End Region ' Enums

#Region " Constants "

  ''' <summary>
  ''' Written as the Version attribute by SaveToolXML. When LoadXML reads a file whose version is
  ''' "1", it multiplies stored time points by the current x-unit scale factor, the same factor
  ''' ConcentrationChangeAdd applies before storing a time.
  ''' </summary>
  Private Const _FILE_VERSION As String = "2"

  Private Const _XML_KINETICS As String = "Kinetics"
  Private Const _XML_FIT_MODEL As String = "Model"
  Private Const _XML_FIT_CALCULATED As String = "Calculated"
  Private Const _XML_SHOW_ERRORS As String = "ShowErrors"
  Private Const _XML_FITTED_CURVES As String = "FittedCurves"
  Private Const _XML_CONCENTRATIONS_LIGAND_1 As String = "Concentrations1"
  Private Const _XML_CONCENTRATIONS_LIGAND_2 As String = "Concentrations2"
  Private Const _XML_SIGNAL_PROPERTY_VALUE_1 As String = "SignalPropertyValue1"
  Private Const _XML_SIGNAL_PROPERTY_VALUE_2 As String = "SignalPropertyValue2"
  Private Const _XML_FIT_ARGUMENTS As String = "FitArguments"
  Private Const _XML_CALCULATED_VALUES As String = "CalculatedValues"
  Private Const _XML_CALCULATED_CURVE_NAME As String = "CurveName"
  Private Const _XML_ARGUMENT As String = "Argument"
  Private Const _XML_ARGUMENT_NAME As String = "Name"
  Private Const _XML_ARGUMENT_TYPE As String = "Type"
  ''' <summary>
  ''' The attribute text is written and read exactly as it stands, so changing it would stop
  ''' existing saved files from loading.
  ''' </summary>
  Private Const _XML_ARGUMENT_ALLOW_NEGATIVE As String = "AllowNagative"
  Private Const _XML_ARGUMENT_SCALE As String = "Scale"
  Private Const _XML_ARGUMENT_VALUE As String = "Value"
  Private Const _XML_ARGUMENT_PER_SET_ID As String = "PerSetId"

  Private Const _PRINT_TABLE_NAME As String = "result"
  Private Const _PRINT_COLUMN_CURVE_NAME As String = "curve"
  Private Const _PRINT_COLUMN_RESULT_NAME As String = "result"
  Private Const _PRINT_COLUMN_ERROR_NAME As String = "error"

  ''' <summary>
  ''' Appended to a data curve's name to name its fitted curve. Replace(FITTED_SUFFIX, "") maps a
  ''' fitted name back to the data curve name for the per-set lookup, and CalculateResiduals finds a
  ''' curve's fit by adding the suffix.
  ''' </summary>
  Friend Const FITTED_SUFFIX As String = " fitted"
  Friend Const CLASS_NAME As String = "KineticsCompetition"

  ''' <summary>
  ''' Prefix of the undo entry that SetAsFinalized registers, followed by the evaluation's display
  ''' name.
  ''' </summary>
  Private Const _UNDO_FINALIZED_ITEM As String = "Finalized "

  ''' <summary>
  ''' Read once in the constructor. GetConfigParameters treats the section as a Hashtable keyed by
  ''' model name, where each value is a Hashtable of DefaultFitParameter keyed by argument name.
  ''' </summary>
  Private Const _CONFIG_SECTION As String = "kineticsSection"

#End Region ' Constants

#Region " Private Variables "

  ''' <summary>
  ''' Not serialized. It stays Nothing until the TabPage getter supplies the GUI, and SetAsFinalized
  ''' and FitCurves call through it, so TabPage must have run before either is used.
  ''' </summary>
  <NonSerialized()> Private _kineticsMainGUI As IMainGUI
  <NonSerialized()> Private _kineticsForm As KineticsCompetitionTabPageForm

  ''' <summary>
  ''' Selects the fit model. Update sets it to OneOneCompetition the first time curves are present,
  ''' and SignalPropertyValue behaves differently for the self-competition model.
  ''' </summary>
  Private _kineticModel As CompetitionFitModel

  ''' <summary>
  ''' One entry per fit argument. Global arguments hold one value in fitVariable, while Local,
  ''' Constant and PerSet arguments hold one value per visible data curve, in the order
  ''' GetStartValueArray walks them. It stays Nothing until Update or FitModel creates defaults.
  ''' </summary>
  Private _arguments() As FitArgument
  ''' <summary>
  ''' Maps a data curve name to its per-set index. CreateFitCurves passes the index as subSetID,
  ''' FitCurves uses it to pick the fitted value of PerSet arguments, and CreateSummaryDataTable
  ''' uses it to print each set once.
  ''' </summary>
  Private _perSetHash As Hashtable

  ''' <summary>
  ''' Filled by FitCurves from the fitter's display curves and read back from XML. Each name is the
  ''' data curve name plus FITTED_SUFFIX.
  ''' </summary>
  Private _fittedKineticCurves As ArrayList ' holds the curves from the lastest kinetic analysis
  Private _kineticResults As Hashtable ' holds the results from the lastest analysis
  Private _hasResults As Boolean

  Private _finalized As Boolean

  ''' <summary>
  ''' Each table maps a curve name to an ArrayList of ConcentrationChange. Every add re-sorts the
  ''' list, so BinarySearch and the time-ordered walk in CreateFitCurves can rely on the order.
  ''' </summary>
  Private _concentrationChanges1 As New Hashtable
  Private _concentrationChanges2 As New Hashtable
  ''' <summary>
  ''' Initalize sets these to 1 and 0, and SignalPropertyValue also writes them into fit argument
  ''' values.
  ''' </summary>
  Private _signalPropertyValue1 As Double
  Private _signalPropertyValue2 As Double

  Private _inFitStep As Boolean

  ''' <summary>
  ''' When True, Curves returns only the residual curves. The residual list is built lazily by the
  ''' ShowResiduals setter.
  ''' </summary>
  Private _showResiduals As Boolean
  Private _residualCurves As ArrayList

  ''' <summary>
  ''' Not serialized, but SaveToolXML and LoadXML still store it as an attribute. When set,
  ''' CreateResultDataTable adds the error after each value that has one.
  ''' </summary>
  <NonSerialized()> Private _showErrors As Boolean

#End Region ' Private Variables

#Region " Configuration Variables "

  ''' <summary>
  ''' Nothing when the section is absent. GetConfigParameters then reports that no configured
  ''' default exists.
  ''' </summary>
  <NonSerialized()> Private _configuration As Hashtable

#End Region ' Configuration Variables

#Region " Fit Variables "

  ''' <summary>
  ''' WithEvents, so assigning a new RMath in FitCurves hooks the Finished, Aborted and Progress
  ''' handlers at the end of the class.
  ''' </summary>
  <NonSerialized()> Private WithEvents _fitter As RMath
  ''' <summary>
  ''' FitCurves sets this to True before starting the fit, and the Finished or Aborted handler
  ''' clears it to end the polling loop.
  ''' </summary>
  <NonSerialized()> Private _doingFit As Boolean
  <NonSerialized()> Private _fitResults As Boolean
  ''' <summary>
  ''' WithEvents so that the Abort handler can stop or abort the running fit.
  ''' </summary>
  <NonSerialized()> Private WithEvents _progressForm As ProgressForm

#End Region

  ''' <summary>
  ''' The configuration must be loaded before anything asks GetConfigParameters for defaults.
  ''' Initalize then replaces every collection with an empty one.
  ''' </summary>
  Public Sub New()

    _configuration = CType(ConfigurationManager.GetSection(_CONFIG_SECTION), Hashtable)

    Initalize()

  End Sub

#Region " IEvaluationTool "

  ' Allow removing
  Public ReadOnly Property AllowCurveRemove() As Boolean Implements IEvaluationTool.AllowCurveRemove
    Get
      Return True
    End Get
  End Property

  ' Class noy used, returns nothing
  Public ReadOnly Property PrintImageXML() As System.Xml.XmlElement Implements IEvaluationTool.PrintImageXML
    Get
      Return Nothing
    End Get
  End Property

  ' Class noy used, returns nothing
  Public Function PrintImage(ByRef imageName As String) As System.Drawing.Bitmap Implements IEvaluationTool.PrintImage
    imageName = Nothing
    Return Nothing
  End Function

  ' Needs GUI
  Public ReadOnly Property ShowInGUI() As Boolean Implements IEvaluationTool.ShowInGUI
    Get
      Return True
    End Get
  End Property

  Public ReadOnly Property Finalized() As Boolean Implements IEvaluationTool.Finalized
    Get
      Return _finalized
    End Get
  End Property

  Public ReadOnly Property EvaluationType() As String Implements IEvaluationTool.EvaluationType
    Get
      ' The enum member name, so a save and load through [Enum].Parse round-trips the same text.
      Return _kineticModel.ToString
    End Get
  End Property

  Public ReadOnly Property ClassName() As String Implements IEvaluationTool.ClassName
    Get
      Return CLASS_NAME
    End Get
  End Property

  Public ReadOnly Property CompanyLicenseCode() As String Implements IEvaluationTool.CompanyLicenseCode
    Get
      Return "CALLEVEL"
    End Get
  End Property

  Public ReadOnly Property DisableGeneralTabs() As Integer() Implements IEvaluationTool.DisableGeneralTabs
    Get
      Return New Integer() {1, 2, 3}
    End Get
  End Property

  Public ReadOnly Property HasResults() As Boolean Implements IEvaluationTool.HasResults
    Get
      Return _hasResults
    End Get
  End Property

  ''' <summary>
  ''' Stores the id and display name in the inherited fields that RunID, SetAsFinalized and the
  ''' summary row read.
  ''' </summary>
  Public Sub Initiate(ByVal evaluationId As String, ByVal evaluationName As String) Implements IEvaluationTool.Initiate
    _fileName = evaluationId
    _displayName = evaluationName
  End Sub

  Public ReadOnly Property Name() As String Implements IEvaluationTool.Name
    Get
      Return "Kinetics competition"
    End Get
  End Property

  Public ReadOnly Property PrintTablesRTF() As String Implements IEvaluationTool.PrintTablesRTF
    Get
      Return GetRTFResultTables()
    End Get
  End Property

  Public ReadOnly Property PrintTablesStampaXML() As ArrayList Implements IEvaluationTool.PrintTablesStampaXML
    Get
      Return GetStampaResultTables()
    End Get
  End Property

  Public ReadOnly Property PrintTablesValuesStampa() As ArrayList Implements IEvaluationTool.PrintTablesValuesStampa
    Get
      Return GetStampaResultValues()
    End Get
  End Property

  Public ReadOnly Property RunID() As String Implements IEvaluationTool.RunID
    Get
      Return ID
    End Get
  End Property

  ''' <summary>
  ''' Writes an Evaluation element holding a Kinetics element (model, flags, signal values, fit
  ''' arguments, per-set ids, both ligands' concentration changes and, when results exist, the
  ''' fitted curves and calculated values), followed by the base overlay. LoadXML reads back the
  ''' same layout.
  ''' </summary>
  Public Sub SaveToolXML(ByVal parentNode As System.Xml.XmlNode, ByVal progressDialog As ProgressForm) Implements IEvaluationTool.SaveToolXML

    Dim sb As New Text.StringBuilder

    Try

      ' The ClassName and Assembly attributes identify the tool type that produced the element.
      Dim evaluationElem As Xml.XmlElement = parentNode.OwnerDocument.CreateElement("Evaluation")
      parentNode.AppendChild(evaluationElem)
      evaluationElem.SetAttribute("ClassName", ClassName)
      evaluationElem.SetAttribute("Assembly", System.Reflection.Assembly.GetAssembly(GetType(KineticsCompetition)).FullName)
      evaluationElem.SetAttribute("Version", _FILE_VERSION)

      ' Write kinetics
      Dim kineticsElem As Xml.XmlElement = parentNode.OwnerDocument.CreateElement(_XML_KINETICS)
      evaluationElem.AppendChild(kineticsElem)
      kineticsElem.SetAttribute(_XML_FIT_MODEL, _kineticModel.ToString)
      kineticsElem.SetAttribute(_XML_FIT_CALCULATED, _hasResults.ToString())
      kineticsElem.SetAttribute("Finalized", _finalized.ToString())
      kineticsElem.SetAttribute(_XML_SHOW_ERRORS, _showErrors.ToString())
      ' Invariant culture keeps the decimal separator fixed, so the values parse back on a machine
      ' with any regional setting.
      kineticsElem.SetAttribute(_XML_SIGNAL_PROPERTY_VALUE_1, _signalPropertyValue1.ToString(Globalization.NumberFormatInfo.InvariantInfo))
      kineticsElem.SetAttribute(_XML_SIGNAL_PROPERTY_VALUE_2, _signalPropertyValue2.ToString(Globalization.NumberFormatInfo.InvariantInfo))

      Dim fitArgumentsElem As Xml.XmlElement = parentNode.OwnerDocument.CreateElement(_XML_FIT_ARGUMENTS)
      kineticsElem.AppendChild(fitArgumentsElem)

      Dim i As Integer

      ' Store arguments Fit Arguments
      If _arguments IsNot Nothing Then
        For Each fitArg As FitArgument In _arguments
          Dim argElem As Xml.XmlElement = parentNode.OwnerDocument.CreateElement(_XML_ARGUMENT)
          fitArgumentsElem.AppendChild(argElem)
          argElem.SetAttribute(_XML_ARGUMENT_NAME, fitArg.name)
          argElem.SetAttribute(_XML_ARGUMENT_TYPE, fitArg.argumentType.ToString())
          argElem.SetAttribute(_XML_ARGUMENT_ALLOW_NEGATIVE, fitArg.allowNegative.ToString())
          argElem.SetAttribute(_XML_ARGUMENT_SCALE, fitArg.scale.ToString(Globalization.NumberFormatInfo.InvariantInfo))
          ' A fresh builder per argument. The values are tab-separated, for example [1, 2.5] becomes
          ' "1\t2.5" after Trim, which LoadXML splits on tabs.
          sb = New Text.StringBuilder
          For i = 0 To fitArg.fitVariable.Length - 1
            sb.Append(fitArg.fitVariable(i).ToString(Globalization.NumberFormatInfo.InvariantInfo))
            sb.Append(ControlChars.Tab)
          Next
          ' Trim removes the trailing tab, so no empty field is produced when the text is split
          ' again.
          argElem.InnerText = sb.ToString.Trim
        Next
      End If

      ' Store curve names
      Dim perSetIdElem As Xml.XmlElement = parentNode.OwnerDocument.CreateElement(_XML_ARGUMENT_PER_SET_ID)
      fitArgumentsElem.AppendChild(perSetIdElem)
      sb = New Text.StringBuilder
      ' One line per curve, "name<tab>index" ending in a line feed. LoadXML keeps only lines with
      ' exactly two fields.
      For Each entry As DictionaryEntry In _perSetHash
        sb.Append(entry.Key.ToString)
        sb.Append(ControlChars.Tab)
        sb.Append(entry.Value.ToString)
        sb.Append(ControlChars.Lf)
      Next
      ' An empty table gives an empty text, which LoadXML splits into a single one-field line that
      ' it skips.
      perSetIdElem.InnerText = sb.ToString.Trim

      Dim curveName As String
      Dim changeElem As Xml.XmlElement
      Dim change As ConcentrationChange
      Dim concentrationChanges As ArrayList

      ' Store concentration changes 1
      For Each changes1 As DictionaryEntry In _concentrationChanges1
        curveName = CStr(changes1.Key)
        concentrationChanges = CType(changes1.Value, ArrayList)
        changeElem = parentNode.OwnerDocument.CreateElement(_XML_CONCENTRATIONS_LIGAND_1)
        kineticsElem.AppendChild(changeElem)
        changeElem.SetAttribute(EXPORT_CURVE, curveName)
        sb = New Text.StringBuilder
        For Each change In concentrationChanges
          sb.Append(change.TimePoint.ToString(Globalization.NumberFormatInfo.InvariantInfo))
          sb.Append(ControlChars.Tab)
          sb.Append(change.Concentration.ToString(Globalization.NumberFormatInfo.InvariantInfo))
          sb.Append(ControlChars.Lf)
        Next
        changeElem.InnerText = sb.ToString.Trim
      Next

      ' Store concentration changes 2
      For Each changes2 As DictionaryEntry In _concentrationChanges2
        curveName = CStr(changes2.Key)
        concentrationChanges = CType(changes2.Value, ArrayList)
        changeElem = parentNode.OwnerDocument.CreateElement(_XML_CONCENTRATIONS_LIGAND_2)
        kineticsElem.AppendChild(changeElem)
        changeElem.SetAttribute(EXPORT_CURVE, curveName)
        sb = New Text.StringBuilder
        For Each change In concentrationChanges
          sb.Append(change.TimePoint.ToString(Globalization.NumberFormatInfo.InvariantInfo))
          sb.Append(ControlChars.Tab)
          sb.Append(change.Concentration.ToString(Globalization.NumberFormatInfo.InvariantInfo))
          sb.Append(ControlChars.Lf)
        Next
        changeElem.InnerText = sb.ToString.Trim
      Next

      ' Fitted curves and calculated values are written only after a successful fit. LoadXML reads
      ' them only when the Calculated attribute is True.
      If _hasResults = True Then

        ' Store fitted curves
        Dim fittedCurvesElem As Xml.XmlElement = parentNode.OwnerDocument.CreateElement(_XML_FITTED_CURVES)
        kineticsElem.AppendChild(fittedCurvesElem)
        For Each fittedCurve As Curve In _fittedKineticCurves
          fittedCurve.SaveXML(fittedCurvesElem)
        Next

        'store calculated values
        Dim calculatedValuesElem As Xml.XmlElement
        Dim calcResult As Result
        sb = New Text.StringBuilder
        ' One CalculatedValues element per fitted curve name. LoadXML splits its text on line
        ' feeds and builds one Result per line, so the save strings must be separated that way.
        For Each calculated As DictionaryEntry In _kineticResults
          calculatedValuesElem = parentNode.OwnerDocument.CreateElement(_XML_CALCULATED_VALUES)
          kineticsElem.AppendChild(calculatedValuesElem)
          calculatedValuesElem.SetAttribute(_XML_CALCULATED_CURVE_NAME, calculated.Key.ToString)
          sb = New Text.StringBuilder
          For Each calcResult In CType(calculated.Value, ArrayList)
            sb.Append(calcResult.GetSaveString)
          Next
          calculatedValuesElem.InnerText = sb.ToString.Trim
        Next

      End If

      ' Store overlay info
      Dim overlayBaseElem As Xml.XmlElement = parentNode.OwnerDocument.CreateElement("BaseOverlay")
      evaluationElem.AppendChild(overlayBaseElem)
      ' LoadXML later finds the base data through the first Overlay element anywhere below the
      ' evaluation node.
      SaveXML(overlayBaseElem, progressDialog)

      ' Set dirty flag
      _isDirty = False

    Catch ex As Exception
      ' Rethrows the original exception unchanged. The dirty flag is cleared only when the whole
      ' save succeeded.
      Throw
    End Try

  End Sub

  ''' <summary>
  ''' Restores the state written by SaveToolXML in the same order. Every attribute is required:
  ''' Attributes.ItemOf returns Nothing for a missing name, so reading Value throws and the exception
  ''' is rethrown.
  ''' </summary>
  Public Sub LoadXML(ByVal evaluationNode As System.Xml.XmlElement, ByVal progressDialog As ProgressForm) Implements IEvaluationTool.LoadXML

    Try

      ' Version added here later if is going to be used
      Dim version As String = evaluationNode.GetAttribute("Version")

      ' Read kinetics
      Dim kineticsNode As Xml.XmlNode = evaluationNode.SelectSingleNode(_XML_KINETICS)
      ' The model name must match a CompetitionFitModel member, otherwise [Enum].Parse throws.
      _kineticModel = CType([Enum].Parse(GetType(CompetitionFitModel), kineticsNode.Attributes.ItemOf(_XML_FIT_MODEL).Value), CompetitionFitModel)
      _hasResults = Boolean.Parse(kineticsNode.Attributes.ItemOf(_XML_FIT_CALCULATED).Value)
      _finalized = Boolean.Parse(kineticsNode.Attributes.ItemOf("Finalized").Value)

      _showErrors = Boolean.Parse(kineticsNode.Attributes.ItemOf(_XML_SHOW_ERRORS).Value)
      ' Parsed with invariant culture to match how SaveToolXML wrote the value.
      _signalPropertyValue1 = Double.Parse(kineticsNode.Attributes.ItemOf(_XML_SIGNAL_PROPERTY_VALUE_1).Value, Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
      _signalPropertyValue2 = Double.Parse(kineticsNode.Attributes.ItemOf(_XML_SIGNAL_PROPERTY_VALUE_2).Value, Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)

      Dim argumentNode As Xml.XmlNode

      Dim argumentsNode As Xml.XmlNode = kineticsNode.SelectSingleNode(_XML_FIT_ARGUMENTS)

      ' Sized from the number of Argument elements, so the array keeps the saved argument order.
      ReDim _arguments(argumentsNode.SelectNodes(_XML_ARGUMENT).Count - 1)

      Dim fitArg As FitArgument
      Dim fArgs() As String
      Dim varIndex As Integer
      Dim argumentNodes As Xml.XmlNodeList = argumentsNode.SelectNodes(_XML_ARGUMENT)
      Dim argIndex As Integer

      For argIndex = 0 To argumentNodes.Count - 1

        argumentNode = argumentNodes(argIndex)
        fitArg = New FitArgument
        fitArg.name = argumentNode.Attributes.ItemOf(_XML_ARGUMENT_NAME).Value
        fitArg.argumentType = CType([Enum].Parse(GetType(FitArgument.FitArgumentType), argumentNode.Attributes(_XML_ARGUMENT_TYPE).Value), FitArgument.FitArgumentType)
        fitArg.allowNegative = Boolean.Parse(argumentNode.Attributes(_XML_ARGUMENT_ALLOW_NEGATIVE).Value)
        fitArg.scale = Double.Parse(argumentNode.Attributes(_XML_ARGUMENT_SCALE).Value, Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
        ' Rebuilds fitVariable from the tab-separated text. Its length sets how many per-curve
        ' values the argument holds.
        fArgs = argumentNode.InnerText.Split(ControlChars.Tab)
        ReDim fitArg.fitVariable(fArgs.Length - 1)
        For varIndex = 0 To fArgs.Length - 1
          fitArg.fitVariable(varIndex) = Double.Parse(fArgs(varIndex), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo)
        Next
        _arguments(argIndex) = fitArg
      Next


      'Read per set ids
      _perSetHash = New Hashtable
      ' Rebuilds the per-set table from "name<tab>index" lines.
      Dim perSetIdNode As Xml.XmlNode = argumentsNode.SelectSingleNode(_XML_ARGUMENT_PER_SET_ID)
      Dim splitted As String = perSetIdNode.InnerText
      Dim lines() As String = splitted.Split(ControlChars.Lf)
      For Each line As String In lines
        splitted = line
        fArgs = splitted.Split(ControlChars.Tab)
        ' Lines without exactly two fields are skipped, which covers the empty text written for an
        ' empty table.
        If fArgs.Length = 2 Then
          ' Stored as an Integer here, while AddPersetId stores a Double. Every reader converts
          ' with CInt, so both forms work.
          _perSetHash.Add(fArgs(0), CInt(fArgs(1)))
        End If
      Next line


      Dim changesNode As Xml.XmlElement
      'Read concentration changes 1
      _concentrationChanges1 = New Hashtable
      Dim concentrationChanges As ArrayList
      Dim change As ConcentrationChange
      Dim changeStr() As String

      ' Each Concentrations1 element becomes one sorted change list keyed by its curve attribute.
      For Each changesNode In kineticsNode.SelectNodes(_XML_CONCENTRATIONS_LIGAND_1)
        concentrationChanges = New ArrayList
        splitted = changesNode.InnerText
        lines = splitted.Split(ControlChars.Lf)
        For Each line As String In lines
          splitted = line
          changeStr = splitted.Split(ControlChars.Tab)
          If changeStr.Length = 2 Then
            change = New ConcentrationChange(Double.Parse(changeStr(0), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo), _
                                             Double.Parse(changeStr(1), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo))
            ' Version-1 files hold unscaled times. Multiplying by the same factor
            ' ConcentrationChangeAdd uses brings them into the frame the rest of the class
            ' expects.
            If version = "1" Then
              change.TimePoint = change.TimePoint * GetXUnitScaleValue(XAxisUnit)
            End If
            concentrationChanges.Add(change)
          End If
        Next
        ' Sorting restores the time order that BinarySearch and CreateFitCurves depend on,
        ' regardless of the order in the file.
        concentrationChanges.Sort()
        ' Hashtable.Add throws when two elements name the same curve.
        _concentrationChanges1.Add(changesNode.Attributes(EXPORT_CURVE).Value, concentrationChanges)
      Next

      'Read concentration changes 2
      _concentrationChanges2 = New Hashtable
      For Each changesNode In kineticsNode.SelectNodes(_XML_CONCENTRATIONS_LIGAND_2)
        concentrationChanges = New ArrayList
        splitted = changesNode.InnerText
        lines = splitted.Split(ControlChars.Lf)
        For Each line As String In lines
          splitted = line
          changeStr = splitted.Split(ControlChars.Tab)
          If changeStr.Length = 2 Then
            change = New ConcentrationChange(Double.Parse(changeStr(0), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo), _
                                             Double.Parse(changeStr(1), Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.InvariantInfo))
            If version = "1" Then
              change.TimePoint = change.TimePoint * GetXUnitScaleValue(XAxisUnit)
            End If
            concentrationChanges.Add(change)
          End If
        Next
        concentrationChanges.Sort()
        _concentrationChanges2.Add(changesNode.Attributes(EXPORT_CURVE).Value, concentrationChanges)
      Next


      ' Fitted curves and results are rebuilt only when the saved Calculated flag is True.
      ' Otherwise the collections created by Initalize remain.
      If _hasResults Then

        'Read fitted curves
        _fittedKineticCurves = New ArrayList
        ' Each curve element under FittedCurves is handed to the Curve constructor to rebuild one
        ' fitted curve.
        Dim curveNodeList As Xml.XmlNodeList = kineticsNode.SelectSingleNode(_XML_FITTED_CURVES).SelectNodes(EXPORT_CURVE)
        Dim curveNode As Xml.XmlElement
        Dim fittedCurve As Curve
        For Each curveNode In curveNodeList
          fittedCurve = New Curve(curveNode)
          _fittedKineticCurves.Add(fittedCurve)
        Next

        'read calculated values
        _kineticResults = New Hashtable
        Dim valuesNodeList As Xml.XmlNodeList = kineticsNode.SelectNodes(_XML_CALCULATED_VALUES)
        Dim valueNode As Xml.XmlElement
        Dim resultList As ArrayList

        For Each valueNode In valuesNodeList
          resultList = New ArrayList
          splitted = valueNode.InnerText
          lines = splitted.Split(ControlChars.Lf)
          For Each line As String In lines
            splitted = line
            ' Each line of the saved text becomes one Result, in saved order. The positional
            ' lookups in the print and summary tables depend on that order.
            resultList.Add(New Result(splitted))
          Next
          _kineticResults.Add(valueNode.Attributes(_XML_CALCULATED_CURVE_NAME).Value, resultList)
        Next

      End If

      ' Load Overlay _curves
      Dim overlayNode As Xml.XmlElement = CType(evaluationNode.GetElementsByTagName("Overlay").Item(0), Xml.XmlElement)
      ' The base overlay is parsed last, after all kinetics state is in place.
      ParseOverlayXMLNode(overlayNode, progressDialog)

      ' A freshly loaded evaluation starts clean until something edits it.
      _isDirty = False

    Catch ex As Exception
      Throw
    End Try

  End Sub

  Public ReadOnly Property SummaryResults() As System.Data.DataTable Implements IEvaluationTool.SummaryResults
    Get
      Return CreateSummaryDataTable()
    End Get
  End Property

  ''' <summary>
  ''' Remembers the GUI passed on every call. The form is created only once, so tabPageSize matters
  ''' only on the first call.
  ''' </summary>
  Public ReadOnly Property TabPage(ByVal mainGUI As IMainGUI, ByVal tabPageSize As System.Drawing.Size) As System.Windows.Forms.TabPage Implements IEvaluationTool.TabPage
    Get
      _kineticsMainGUI = mainGUI
      If _kineticsForm Is Nothing Then
        _kineticsForm = New KineticsCompetitionTabPageForm(Me, tabPageSize)
      End If

      Return _kineticsForm._kineticsTabPage
    End Get
  End Property

  Public ReadOnly Property ToolDescription() As String Implements IEvaluationTool.ToolDescription
    Get
      Return "Evaluate the kinetics of the competition measurment."
    End Get
  End Property

  ''' <summary>
  ''' Runs each time the curve set may have changed. It creates default arguments on the first run
  ''' and gives every curve a starting concentration change for each ligand, then refreshes the form
  ''' when it exists.
  ''' </summary>
  Public Sub Update() Implements IEvaluationTool.Update

    ' update things that can be changed even if results are calculated
    Dim newEvaluation As Boolean
    ' This is calculated the first time it is run
    If _arguments Is Nothing AndAlso _curves.Count > 0 Then
      ' The first run always starts with the competition model and its default arguments. FitModel
      ' can switch the model later.
      _kineticModel = CompetitionFitModel.OneOneCompetition
      _arguments = FitArgumentsCompetition()
      newEvaluation = True
    End If


    ' A curve without a change list gets a zero-concentration change at its XMin for each ligand,
    ' so every fit curve starts with a defined concentration.
    For Each dataCurve As Curve In _curves
      If _concentrationChanges1.ContainsKey(dataCurve.Name) = False Then
        ' The first argument selects the ligand list: False targets ligand 1 and True targets
        ' ligand 2.
        ConcentrationChangeAdd(False, dataCurve, dataCurve.XMin, 0)
      End If
      If _concentrationChanges2.ContainsKey(dataCurve.Name) = False Then
        ConcentrationChangeAdd(True, dataCurve, dataCurve.XMin, 0)
      End If
      ' Only a brand-new evaluation selects all curves. Later updates leave the user's selection
      ' alone.
      If newEvaluation = True Then
        dataCurve.ZedGraphSelected = True
      End If
    Next

    ' The form exists only after TabPage has been read, so without a form there is nothing to
    ' refresh.
    If Not _kineticsForm Is Nothing Then
      _kineticsForm.UpdateConcentrationTable()
      _kineticsForm.UpdateResults()
    End If

  End Sub

#End Region ' IEvaluationTool

  ''' <summary>
  ''' A clone of the base state with its own fit argument array, so editing the clone's values does
  ''' not change the original's values.
  ''' </summary>
  Public Overrides Function Clone() As Object

    Dim clonedRun As KineticsCompetition = CType(MyBase.Clone(), KineticsCompetition)

    ' Copy fit arguments
    clonedRun.FitArguments = CopyFitArguments(FitArguments)

    Return clonedRun

  End Function

  ''' <summary>
  ''' Disposes the form and drops the fitter reference, then lets the base release the rest.
  ''' </summary>
  Public Overrides Sub Dispose()

    If Not _kineticsForm Is Nothing Then
      _kineticsForm.Dispose()
      _kineticsForm = Nothing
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

  ''' <summary>
  ''' Searches the fitted curves first, then the residual curves, then the base. On a match the
  ''' ByRef loop variable already holds the curve that was found.
  ''' </summary>
  Public Overrides Function FindCurve(ByVal curveName As String, ByRef myCurve As Curve) As Boolean

    If Not _fittedKineticCurves Is Nothing OrElse _fittedKineticCurves.Count > 0 Then
      For Each myCurve In _fittedKineticCurves
        If myCurve.Name.Equals(curveName) Then
          Return True
        End If
      Next
    End If

    If Not _residualCurves Is Nothing OrElse _residualCurves.Count > 0 Then
      For Each myCurve In _residualCurves
        If myCurve.Name.Equals(curveName) Then
          Return True
        End If
      Next
    End If

    ' Data curves are found only after the fitted and residual lists give no match.
    Return MyBase.FindCurve(curveName, myCurve)

  End Function

  Public Overrides Function GetCurve(ByVal curveName As String) As Curve

    Dim foundCurve As Curve = Nothing
    If FindCurve(curveName, foundCurve) = True Then
      Return foundCurve
    End If

    Return MyBase.GetCurve(curveName)

  End Function

  ''' <summary>
  ''' In residual mode only residual curves are returned. Otherwise fitted curves, when present,
  ''' come before the data curves.
  ''' </summary>
  Public Overloads Overrides ReadOnly Property Curves() As ArrayList
    Get
      Dim curveList As New ArrayList()
      ' The residual list can be empty if ShowResiduals has not been set yet.
      If _showResiduals = True Then
        curveList.AddRange(_residualCurves)
      Else
        If _hasResults Then
          curveList.AddRange(_fittedKineticCurves)
        End If
        curveList.AddRange(_curves)
      End If
      Return curveList
    End Get
  End Property

  ' Return fit curves
  Public Overloads ReadOnly Property Curves(ByVal onlyBase As Boolean) As ArrayList
    Get
      ' With onlyBase True only the data curves are returned. The start-value, curve-set and
      ' residual code relies on this to ignore derived curves.
      Dim curveList As New ArrayList()

      ' Residuals are included only when results exist, unlike the parameterless Curves.
      If onlyBase = False Then
        ' Add residual curves
        If _hasResults AndAlso _showResiduals = True Then
          curveList.AddRange(_residualCurves)
        End If

        ' Add fitted curves
        If _hasResults Then
          curveList.AddRange(_fittedKineticCurves)
        End If

      End If

      curveList.AddRange(_curves)
      Return curveList
    End Get
  End Property

  ''' <summary>
  ''' Setting this builds the residual list the first time it is empty. ClearFittedResults empties
  ''' the list, so the next set rebuilds it from the new fit.
  ''' </summary>
  Friend Property ShowResiduals() As Boolean
    Get
      Return _showResiduals
    End Get
    Set(ByVal Value As Boolean)
      _showResiduals = Value

      ' Create residual curves if they are not created ever before
      If _residualCurves Is Nothing OrElse _residualCurves.Count = 0 Then
        ' Built only when the list is empty, so residuals are not duplicated across toggles.
        CalculateResiduals()
      End If
    End Set
  End Property

  ''' <summary>
  ''' The getter returns the stored value for the selected ligand. The setter also copies the value
  ''' into every element of one fit argument, so the stored value and the fit start value stay
  ''' equal.
  ''' </summary>
  Friend Property SignalPropertyValue(ByVal ligand2 As Boolean) As Double
    Get
      If ligand2 = True Then
        Return _signalPropertyValue2
      Else
        Return _signalPropertyValue1
      End If

    End Get
    Set(ByVal Value As Double)

      ' The self-competition model always resets the values to 1 and 0 and ignores the value
      ' passed in.
      If _kineticModel = CompetitionFitModel.OneOneSelfCompetition Then
        _signalPropertyValue1 = 1
        _signalPropertyValue2 = 0
        Exit Property
      End If

      Dim i As Integer
      Dim index As Integer
      ' Ligand 2 writes the argument at position 6 and ligand 1 the one at position 3. This relies
      ' on the argument order of the default competition set.
      If ligand2 = True Then
        _signalPropertyValue2 = Value
        index = 6
      Else
        _signalPropertyValue1 = Value
        index = 3
      End If

      ' Before arguments exist only the field is updated, and the argument values come from the
      ' defaults later.
      If Not _arguments Is Nothing Then
        For i = 0 To _arguments(index).fitVariable.Length - 1
          _arguments(index).fitVariable(i) = Value
        Next
      End If
    End Set
  End Property


  ''' <summary>
  ''' Filters Curves(onlyBase) down to visible curves. GetStartValueArray uses it with True, so
  ''' per-curve start values follow the visible data curves in order.
  ''' </summary>
  Friend ReadOnly Property VisibleCurves(ByVal onlyBase As Boolean) As ArrayList
    Get
      Dim visibleList As New ArrayList
      For Each dataCurve As Curve In Curves(onlyBase)
        If dataCurve.Visible = True Then
          visibleList.Add(dataCurve)
        End If
      Next
      Return visibleList
    End Get
  End Property

  Friend Property ShowErrors() As Boolean
    Get
      Return _showErrors
    End Get
    Set(ByVal Value As Boolean)
      _showErrors = Value
    End Set
  End Property

  Friend Property InFitStep() As Boolean
    Get
      Return _inFitStep
    End Get
    Set(ByVal Value As Boolean)
      _inFitStep = Value
    End Set
  End Property


  ' Property for conformance input
  Public ReadOnly Property PerSetIds() As Hashtable
    Get
      Return _perSetHash
    End Get
  End Property

  ' Property for argument input
  Public Property FitArguments() As FitArgument()
    Get
      Return _arguments
    End Get
    Set(ByVal Value As FitArgument())
      ' Replacing the arguments marks the evaluation dirty. Editing elements of the returned array
      ' in place does not.
      _arguments = Value
      _isDirty = True
    End Set
  End Property

  Public ReadOnly Property FitResults() As Hashtable
    Get
      Return _kineticResults
    End Get
  End Property

  Public ReadOnly Property ConcentrationChanges(ByVal ligand2 As Boolean) As Hashtable
    Get
      If ligand2 = True Then
        Return _concentrationChanges2
      Else
        Return _concentrationChanges1
      End If

    End Get
  End Property

  ''' <summary>
  ''' Changing the model builds default arguments only when none exist. An existing argument array
  ''' is kept as it is.
  ''' </summary>
  Friend Property FitModel() As CompetitionFitModel
    Get
      Return _kineticModel
    End Get
    Set(ByVal Value As CompetitionFitModel)
      _kineticModel = Value
      ' Arguments are created here only when none exist, for example when the model is chosen
      ' before any curve is present.
      If _arguments Is Nothing Then
        Select Case _kineticModel
          Case CompetitionFitModel.OneOneCompetition
            _arguments = FitArgumentsCompetition()
          Case CompetitionFitModel.OneOneSelfCompetition
            _arguments = FitArgumentsSelfCompetition()
        End Select
      End If

    End Set
  End Property

  Friend ReadOnly Property IMainGUI() As IMainGUI
    Get
      Return _kineticsMainGUI
    End Get
  End Property

#Region " Public Methods "

  ''' <summary>
  ''' Drops change lists whose curve can no longer be found through GetCurve.
  ''' </summary>
  Friend Sub UpdateConcentrationChanges()

    Dim curveName As String
    ' Names are gathered first and removed afterwards, because a Hashtable cannot change while its
    ' keys are being enumerated.
    Dim tmpArr As New ArrayList

    ' Remove ligand 1 changes 
    For Each curveName In _concentrationChanges1.Keys
      ' GetCurve also searches fitted and residual curves, so a list survives as long as any curve
      ' of that name exists.
      If GetCurve(curveName) Is Nothing Then
        tmpArr.Add(curveName)
      End If
    Next
    ' The collected names are removed after the enumeration has finished.
    For Each curveName In tmpArr
      _concentrationChanges1.Remove(curveName)
    Next

    ' Remove ligand 2 changes 
    For Each curveName In _concentrationChanges2.Keys
      If GetCurve(curveName) Is Nothing Then
        tmpArr.Add(curveName)
      End If
    Next
    For Each curveName In tmpArr
      _concentrationChanges2.Remove(curveName)
    Next

  End Sub

  ''' <summary>
  ''' Case-sensitive prefix test that decides the number format for an argument name. For example
  ''' "ka1" and "KD2" use the scientific format, while "Bmax" and "Chi2" use the normal one.
  ''' </summary>
  Friend Shared Function UseScientificNotation(ByVal argumentName As String) As Boolean
    If argumentName.StartsWith("ka") OrElse _
       argumentName.StartsWith("kd") OrElse _
       argumentName.StartsWith("kt") OrElse _
       argumentName.StartsWith("nB") OrElse _
       argumentName.StartsWith("vol") OrElse _
       argumentName.StartsWith("KD") Then
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Needs the main GUI from TabPage. The undo entry is registered before the flag changes, then
  ''' the overview and miniature are redrawn.
  ''' </summary>
  Friend Sub SetAsFinalized()
    _kineticsMainGUI.AddUndo(_UNDO_FINALIZED_ITEM & _displayName)
    _finalized = True

    _kineticsMainGUI.PopulateOverviewGUI()
    _kineticsMainGUI.UpdateMiniature()
  End Sub

  ' Create a deep copy of fit arguments
  Friend Function CopyFitArguments(ByVal originalFitArguments As FitArgument()) As FitArgument()

    ' Builds new FitArgument objects with the same name, type and allowNegative and a cloned value
    ' array. Later changes to the values of either array do not reach the other.
    Dim fitArgArray(originalFitArguments.Length - 1) As FitArgument
    Dim i As Integer
    For i = 0 To originalFitArguments.Length - 1
      Dim fromFitArg As FitArgument = originalFitArguments(i)
      ' Clone gives a separate Double array, which ScaleFitArguments can then change in place.
      Dim toFitArg As New FitArgument(fromFitArg.name, fromFitArg.argumentType, CType(fromFitArg.fitVariable.Clone, Double()), fromFitArg.allowNegative)
      fitArgArray(i) = toFitArg
    Next

    Return fitArgArray

  End Function

  ''' <summary>
  ''' Replaces any existing index for the curve instead of throwing on a duplicate key. The index is
  ''' read elsewhere with CInt, so 1.5 would become 2 and 2.5 also 2 under banker's rounding.
  ''' </summary>
  Friend Sub AddPersetId(ByVal curveName As String, ByVal perSetId As Double)
    If _perSetHash.ContainsKey(curveName) = True Then
      _perSetHash.Remove(curveName)
    End If
    _perSetHash.Add(curveName, perSetId)
    _isDirty = True
  End Sub

  ''' <summary>
  ''' Starts an empty table, which is needed before GetStartValueArray adds indices again, since
  ''' Hashtable.Add throws on an existing key. It does not mark the evaluation dirty.
  ''' </summary>
  Friend Sub ClearPerSetIds()
    _perSetHash = New Hashtable
  End Sub

  ''' <summary>
  ''' Builds the whole default set for the model and returns the first value of the argument with
  ''' that name. When no name matches, the function ends without Return and yields 0.
  ''' </summary>
  Friend Function GetDefaultFitVariableValue(ByVal model As CompetitionFitModel, ByVal argumentName As String) As Double
    Dim tmpFitArguments As FitArgument()

    ' Use create function to obtain the default value for the arguments
    Select Case model
      Case CompetitionFitModel.OneOneCompetition
        tmpFitArguments = FitArgumentsCompetition()

      Case CompetitionFitModel.OneOneSelfCompetition
        tmpFitArguments = FitArgumentsSelfCompetition()

      Case Else
        Throw New KineticException(KineticException.KineticExceptionType.UnknownFitModel)
    End Select

    Dim i As Integer
    ' Names are compared exactly, including case.
    For i = 0 To tmpFitArguments.Length - 1
      If tmpFitArguments(i).name.Equals(argumentName) = True Then
        Return tmpFitArguments(i).fitVariable(0)
      End If
    Next

  End Function

  ''' <summary>
  ''' Returns a fresh default argument set each call, so callers may change it freely.
  ''' </summary>
  Friend Function GetDefaultFitValues(ByVal model As CompetitionFitModel) As FitArgument()

    ' Use create function
    Select Case model
      Case CompetitionFitModel.OneOneCompetition
        Return FitArgumentsCompetition()

      Case CompetitionFitModel.OneOneSelfCompetition
        Return FitArgumentsSelfCompetition()

      Case Else
        Throw New KineticException(KineticException.KineticExceptionType.UnknownFitModel)
    End Select

  End Function

  ' Remove concentration change
  Friend Function ConcentrationChangeRemove(ByVal ligand2 As Boolean, ByVal curveName As String, ByVal timePoint As Double) As Boolean

    ' Picks the list for the ligand. A curve without a list yields Nothing.
    Dim changes As ArrayList
    If ligand2 = False Then
      changes = CType(_concentrationChanges1.Item(curveName), ArrayList)
    Else
      changes = CType(_concentrationChanges2.Item(curveName), ArrayList)
    End If

    ' With no list or an empty list, the method reports True.
    If changes Is Nothing OrElse changes.Count = 0 Then
      ' Nothing to remove
      Return True
    End If

    ' The probe carries only the time point, and the search relies on the same ConcentrationChange
    ' ordering used by Sort. The time must be in the stored, scaled frame.
    Dim change As New ConcentrationChange(timePoint, 0)

    Dim index As Integer = changes.BinarySearch(change)

    ' Only a match above index 0 is removed. A match at index 0, the first change, falls through
    ' to the final Return False, so the first change is never removed here.
    If index > 0 Then
      ' Change found
      changes.RemoveAt(index)
      _isDirty = True
      Return True

    ElseIf index < 0 Then

      ' Changes not found, check if first change belongs to xMin
      change = CType(changes.Item(0), ConcentrationChange)
      ' When no change matches, the result is False if the first change sits at the curve's XMin
      ' and True otherwise.
      If Not change Is Nothing AndAlso change.TimePoint = GetCurve(curveName).XMin Then
        Return False
      Else
        Return True
      End If

    End If

    ' Nothing to remove
    Return False

  End Function

  ''' <summary>
  ''' Sets the concentration of the change at timePoint, or inserts a new change when addMissing is
  ''' True. A list must exist for the curve, since BinarySearch runs on it directly.
  ''' </summary>
  Friend Sub ConcentrationChangeUpdate(ByVal ligand2 As Boolean, ByVal curveName As String, ByVal timePoint As Double, ByVal value As Double, ByVal addMissing As Boolean)

    Dim changes As ArrayList
    If ligand2 = False Then
      changes = CType(_concentrationChanges1.Item(curveName), ArrayList)
    Else
      changes = CType(_concentrationChanges2.Item(curveName), ArrayList)
    End If

    ' Used both as the search probe and as the new entry when nothing is found.
    Dim change As New ConcentrationChange(timePoint, value)

    ' Update change
    Dim index As Integer = changes.BinarySearch(change)

    ' A found entry is changed in place. Its time stays the same, so the sort order holds.
    If index >= 0 Then
      ' Change found
      change = CType(changes.Item(index), ConcentrationChange)
      change.Concentration = value

    ElseIf addMissing = True Then

      ' Change not found add
      change.Concentration = value
      ' Re-sorting after the append keeps the list ordered for later searches.
      changes.Add(change)
      changes.Sort()

    End If

    ' Marked dirty even when no change was found and none was added.
    _isDirty = True

  End Sub

  ''' <summary>
  ''' Adds one change for a ligand. The time must lie within the curve's x range in the current
  ''' unit, and it is then stored multiplied by the x-unit scale factor. With a factor of 60, for
  ''' example, time 2 is stored as 120. Adding a second change at the same stored time throws.
  ''' </summary>
  Friend Sub ConcentrationChangeAdd(ByVal ligand2 As Boolean, ByVal dataCurve As Curve, ByVal time As Double, ByVal concentration As Double)

    Dim change As ConcentrationChange

    ' The range check uses the unscaled time against the curve's own XMin and XMax.
    If time < dataCurve.XMin OrElse time > dataCurve.XMax Then
      Throw New KineticException(KineticException.KineticExceptionType.ConcentrationChangeOutsideCurve, dataCurve.Name)
    End If

    ' CreateFitCurves compares these stored times with the curve x values while the unit is
    ' switched to seconds, so every stored time must be in that frame.
    Dim newChange As New ConcentrationChange(time * GetXUnitScaleValue(XAxisUnit), concentration)

    Dim changes As ArrayList
    ' False selects the ligand 1 table, True the ligand 2 table. Both branches follow the same
    ' rules.
    If ligand2 = False Then

      ' Adjust data
      If _concentrationChanges1.ContainsKey(dataCurve.Name) = True Then

        ' curve exists, check if it is allowed to add the new one
        changes = CType(_concentrationChanges1.Item(dataCurve.Name), ArrayList)
        ' Exact equality of stored times. A time that differs only by rounding passes as a new
        ' change.
        For Each change In changes
          If change.TimePoint = newChange.TimePoint Then
            Throw New KineticException(KineticException.KineticExceptionType.OneConcentrationChangePerTimePointAllowed, dataCurve.Name)
          End If
        Next

        ' Allowed to add, add it and sort
        changes.Add(newChange)
        ' Sorting right after the append keeps the list in time order.
        changes.Sort()

      Else

        ' Curve does not exist, add
        changes = New ArrayList
        changes.Add(newChange)
        _concentrationChanges1.Add(dataCurve.Name, changes)

      End If

    Else

      ' Adjust data
      If _concentrationChanges2.ContainsKey(dataCurve.Name) = True Then

        ' curve exists, check if it is allowed to add the new one
        changes = CType(_concentrationChanges2.Item(dataCurve.Name), ArrayList)
        For Each change In changes
          If change.TimePoint = newChange.TimePoint Then
            Throw New KineticException(KineticException.KineticExceptionType.OneConcentrationChangePerTimePointAllowed, dataCurve.Name)
          End If
        Next

        ' Allowed to add, add it and sort
        changes.Add(newChange)
        changes.Sort()

      Else

        ' Curve does not exist, add
        changes = New ArrayList
        changes.Add(newChange)
        _concentrationChanges2.Add(dataCurve.Name, changes)

      End If

    End If

    ' Any successful add marks the evaluation dirty.
    _isDirty = True

  End Sub

  ''' <summary>
  ''' Replaces every result collection with an empty one. FitCurves appends to the existing result
  ''' table, so this should run before a new fit to avoid doubled entries.
  ''' </summary>
  Friend Sub ClearFittedResults()
    _fittedKineticCurves = New ArrayList
    _residualCurves = New ArrayList
    _kineticResults = New Hashtable
    _hasResults = False
  End Sub

  ''' <summary>
  ''' Runs a complete fit. It builds the fitter and fit curves, scales a copy of the arguments,
  ''' starts the fitter and pumps messages until an event ends the fit. On success it stores fitted
  ''' curves and per-curve Results rescaled to real units, then adds KD and Chi2 entries.
  ''' </summary>
  Friend Sub FitCurves(ByVal progressDialog As ProgressForm)

    Dim fittedCurvesTmp As New ArrayList
    Dim fitArgs() As FitArgument
    Dim unit As String = ""

    ' A new fitter for every fit. This also rebinds the WithEvents handlers to the new instance.
    _fitter = New RMath("<RMATH_LICENSE_KEY>")
    _progressForm = progressDialog

    ' Check arguments
    If _arguments Is Nothing OrElse _arguments.Length = 0 Then
      ' Thrown before the GUI is disabled, so nothing needs restoring.
      Throw New KineticException(KineticException.KineticExceptionType.FitArgumentsMissing)
    End If

    ' Create fit curves
    fittedCurvesTmp = CreateFitCurves()

    ' CreateFitCurves has already run by now. It reads GetUndefinedValue from the fitter, so the
    ' fitter had to be created first.
    Dim targetFunction As RMath.targetfcn

    ' Get the target function to fit
    Select Case _kineticModel
      ' The model decides which built-in target function the fitter evaluates.
      Case CompetitionFitModel.OneOneCompetition
        targetFunction = RMath.targetfcn.KineticsOneOneCMP
      Case CompetitionFitModel.OneOneSelfCompetition
        targetFunction = RMath.targetfcn.KineticsOneOneSelfCMP
      Case Else
        Throw New KineticException(KineticException.KineticExceptionType.UnknownFitModel)
    End Select

    ' The fit works on a copy, so the scaling below never changes the stored start values.
    fitArgs = CopyFitArguments(_arguments)
    ' Scale fit arguments
    ScaleFitArguments(fitArgs)

    ' A preparation failure throws while the GUI is still enabled.
    If _fitter.FitPrepare(fitArgs, fittedCurvesTmp, targetFunction, _yaxisLabel) = False Then
      Throw New KineticException(KineticException.KineticExceptionType.FitFailed)
    End If

    ' The GUI stays disabled while the fit runs and is enabled again at the end of this method.
    _kineticsMainGUI.EnableGUI(False)

    ' Set before the fit starts, so a Finished or Aborted event that arrives quickly is not
    ' overwritten and the loop cannot wait forever.
    _doingFit = True

    ' Run fit
    _fitter.FitStart()

    ' Wait for thread to end
    While _doingFit = True
      ' Pumps window messages so progress updates and the Abort button keep working while the
      ' fitter runs. The loop ends when a fitter event clears the flag.
      Application.DoEvents()
      Thread.Sleep(500)
    End While

    ' Set only by the Finished handler. After an abort, no fitted curves or values are stored.
    If _fitResults = True Then

      ' Update fitted _curves
      _hasResults = True

      ' Get fitted curves
      _fittedKineticCurves = New ArrayList
      Dim fittedCurveXYC As CurveXYC
      Dim fittedCurve As Curve

      For Each fittedCurveXYC In _fitter.GetDisplayCurves
        ' Named after the data curve plus the suffix, which lets CalculateResiduals and FindCurve
        ' find it.
        fittedCurve = New Curve(fittedCurveXYC.id & FITTED_SUFFIX, "Kinetic fit to curve " & fittedCurveXYC.id, ID, Color.Black)
        fittedCurve.AppendDataRange(fittedCurveXYC.x, fittedCurveXYC.y)
        ' The fit curves were built in seconds, so x is multiplied by 1/factor to return to the
        ' current display unit.
        fittedCurve.ScaleX((1 / Run.GetXUnitScaleValue(XAxisUnit)))
        _fittedKineticCurves.Add(fittedCurve)
      Next

      Dim setIndex As Integer
      Dim tmpResult As Result = Nothing
      Dim resultList As ArrayList
      Dim curveName As String

      ' Get fitted arguments
      fitArgs = _fitter.FinalFitArguments

      ' For every argument, each fitted curve gets one Result. Values and errors are multiplied by
      ' the argument's scale to undo ScaleFitArguments. For example, a start value of 5e5 gives
      ' scale 5e5, and a fitted 1.2 is reported as 6e5.
      For Each fitArg As FitArgument In fitArgs

        ' Add fit argument values
        setIndex = 0

        ' Local and Constant values are taken by position, so the n-th display curve gets the n-th
        ' value. This relies on the fitter returning curves in the order they were prepared.
        For Each fittedCurve In _fittedKineticCurves

          Select Case fitArg.argumentType
            Case FitArgument.FitArgumentType.Global
              ' A Global value is the same for every curve, always taken from index 0.
              tmpResult = New Result(fitArg.name, fitArg.fitVariable(0) * fitArg.scale, fitArg.unit, fitArg.errorMeasures(0) * fitArg.scale, Result.Scope.Global)
            Case FitArgument.FitArgumentType.Local
              tmpResult = New Result(fitArg.name, fitArg.fitVariable(setIndex) * fitArg.scale, fitArg.unit, fitArg.errorMeasures(setIndex) * fitArg.scale, Result.Scope.Local)
              setIndex += 1
            Case FitArgument.FitArgumentType.Constant
              ' Constant arguments were not fitted, so their error is cleared and flagged as
              ' absent.
              tmpResult = New Result(fitArg.name, fitArg.fitVariable(setIndex) * fitArg.scale, fitArg.unit, fitArg.errorMeasures(setIndex) * fitArg.scale, Result.Scope.Constant)
              tmpResult.ErrorMeasure = 0
              tmpResult.HasErrorMeasure = False
              setIndex += 1
            Case FitArgument.FitArgumentType.PerSet
              curveName = fittedCurve.Name.Replace(FITTED_SUFFIX, "")
              ' The per-set index comes from the data curve name, so curves that share an index
              ' report the same value.
              tmpResult = New Result(fitArg.name, fitArg.fitVariable(CInt(_perSetHash(curveName))) * fitArg.scale, fitArg.unit, fitArg.errorMeasures(CInt(_perSetHash(curveName))) * fitArg.scale, Result.Scope.PerSet)
          End Select

          ' Results are appended in argument order. Every curve's list then has the same layout,
          ' which the print and summary tables read by position.
          If _kineticResults.ContainsKey(fittedCurve.Name) = True Then
            resultList = CType(_kineticResults.Item(fittedCurve.Name), ArrayList)
            resultList.Add(tmpResult)
          Else
            resultList = New ArrayList
            resultList.Add(tmpResult)
            _kineticResults.Add(fittedCurve.Name, resultList)
          End If
        Next

        ' Only set one x unit
        If fitArg.name.Equals("Bmax") = True OrElse _
          fitArg.name.Equals("Bmax") = True OrElse _
          fitArg.name.Equals("Bzero") = True OrElse _
          fitArg.name.Equals("Bmax") = True Then

          ' Chi2 is given the Bmax or Bzero unit squared. If both are present, the later argument
          ' decides.
          unit = fitArg.unit & "^2"
        End If

      Next

    ' Calculate and add KD and KD error and Chi2
    UpdateResultsWithKD()

    ' Chi2 is appended last to every curve's list, after the KD entries.
    Dim results As ArrayList
    For Each results In _kineticResults.Values
      results.Add(New Result("Chi2", _fitter.GetCHI2, unit))
    Next
    End If

    ' The property setter, not the field, so the base can react to the change.
    IsDirty = True

    ' Re-enables the GUI that was disabled before the fit started.
    _kineticsMainGUI.EnableGUI(True)

  End Sub

  ''' <summary>
  ''' Adds a derived KD Result to each curve's result list, placed right after the rate constants it
  ''' comes from.
  ''' </summary>
  Private Sub UpdateResultsWithKD()

    Dim i As Integer
    Dim kdIndex As Integer
    Dim kaIndex2 As Integer
    Dim hasKa As Boolean
    Dim hasKdr As Boolean
    Dim kaResult As Result = Nothing
    Dim hasKa2 As Boolean
    Dim kaResult2 As Result = Nothing
    Dim hasKd As Boolean
    Dim kdResult As Result = Nothing
    Dim hasKd2 As Boolean
    Dim kdResult2 As Result = Nothing

    Dim kdResults As Result
    ' The found flags are reset for each curve, so a pair is only combined when both appear in the
    ' same list.
    For Each curveResults As ArrayList In _kineticResults.Values
      hasKa = False
      hasKd = False
      hasKa2 = False
      hasKd2 = False
      hasKdr = False
      ' The competition model combines ka1/kd1 and ka2/kd2 separately. Any other model combines a
      ' single ka/kd pair.
      Select Case _kineticModel

        Case KineticsCompetition.CompetitionFitModel.OneOneCompetition
          ' Get ka1 and kd1 and ka2 and kd2
          For i = 0 To curveResults.Count - 1
            ' The ElseIf order matters: a name is claimed by the first pattern it contains.
            kdResults = CType(curveResults.Item(i), Result)
            If kdResults.Name.Contains("ka1") = True Then
              ' Save ka _results
              kaResult = kdResults
              hasKa = True
              kdIndex = i
            ElseIf kdResults.Name.Contains("kd1") = True Then
              ' Save kd _results
              kdResult = kdResults
              hasKd = True
              kdIndex = i
            ElseIf kdResults.Name.Contains("ka2") = True Then
              ' Save ka2 _results
              kaResult2 = kdResults
              hasKa2 = True
              kaIndex2 = i
            ElseIf kdResults.Name.Contains("kd2") = True Then
              ' Save kd2 _results
              kdResult2 = kdResults
              hasKd2 = True
              kaIndex2 = i
            End If
          Next

          ' Calculate KD1
          If hasKa = True AndAlso hasKd = True Then
            ' KD1 goes after the later of ka1 and kd1.
            kdResults = CalculateKDResult(kaResult, kdResult)
            curveResults.Insert(kdIndex + 1, kdResults)
            hasKdr = True
          End If

          ' Calculate KD2
          If hasKa2 = True AndAlso hasKd2 = True Then
            kdResults = CalculateKDResult(kaResult2, kdResult2)
            ' Inserting KD1 moves later items down by one. For [ka1, kd1, ka2, kd2], KD1 lands at
            ' 2 and the ka2/kd2 index moves from 3 to 4, so KD2 is inserted at 5.
            If hasKdr = True Then
              kaIndex2 += 1
            End If
            ' KD2 goes after the later of ka2 and kd2.
            curveResults.Insert(kaIndex2 + 1, kdResults)
          End If


        Case Else
          ' Get ka and kd
          For i = 0 To curveResults.Count - 1
            kdResults = CType(curveResults.Item(i), Result)
            ' Contains("ka") also matches numbered names, so the last matching ka and kd in the
            ' list are the ones combined.
            If kdResults.Name.Contains("ka") = True Then
              ' Save ka _results
              kaResult = kdResults
              hasKa = True
              kdIndex = i
            ElseIf kdResults.Name.Contains("kd") = True Then
              ' Save kd _results
              kdResult = kdResults
              hasKd = True
              kdIndex = i
            End If

          Next

          ' Calculate KD
          If hasKa = True AndAlso hasKd = True Then
            ' Same placement rule as KD1: directly after the later rate constant.
            kdResults = CalculateKDResult(kaResult, kdResult)
            curveResults.Insert(kdIndex + 1, kdResults)
          End If

      End Select

    Next

  End Sub

  ''' <summary>
  ''' KD = kd/ka, with the error taken as half the spread between the extreme ratios. For example,
  ''' ka = 1e5 ± 1e4 and kd = 1e-3 ± 1e-4 give KD = 1e-8, an upper bound of 1.1e-3/9e4 ≈ 1.222e-8, a
  ''' lower bound of 9e-4/1.1e5 ≈ 8.18e-9, and an error of ≈ 2.02e-9.
  ''' </summary>
  Private Function CalculateKDResult(ByVal kaRes As Result, ByVal kdRes As Result) As Result

    Dim value As Double
    Dim errorMeasure As Double
    Dim kdName As String

    ' set name
    If kaRes.Name.EndsWith("1") Then
      ' The KD name follows the ka name's trailing digit: "1" gives KD1, "2" gives KD2, and any
      ' other ending gives KD.
      kdName = "KD1"
    ElseIf kaRes.Name.EndsWith("2") Then
      kdName = "KD2"
    Else
      kdName = "KD"
    End If

    ' calculate kd/ka
    value = kdRes.Value / kaRes.Value
    ' The subtraction here and the addition on the next line cancel value, leaving upper minus
    ' lower before the halving.
    errorMeasure = (kdRes.Value + kdRes.ErrorMeasure) / (kaRes.Value - kaRes.ErrorMeasure) - value
    errorMeasure = errorMeasure + value - (kdRes.Value - kdRes.ErrorMeasure) / (kaRes.Value + kaRes.ErrorMeasure)


    ' get error
    errorMeasure /= 2

    Dim resultScope As Result.Scope

    ' The KD inherits whichever scope has the greater enum value.
    If kdRes.ResultScope > kaRes.ResultScope Then
      resultScope = kdRes.ResultScope
    Else
      resultScope = kaRes.ResultScope
    End If

    ' The unit is always "M", whatever units the rate constants carry.
    Return New Result(kdName, value, "M", errorMeasure, resultScope)

  End Function


  ''' <summary>
  ''' Normalizes each argument so its first value is 1 and records the divisor in scale. s1 is set
  ''' to 1 and s2 is divided by the old s1 value first. For example, s1 = 2 and s2 = [0.5, 1] give
  ''' s1 = [1] with scale 1, and s2 = [1, 2] with scale 0.25.
  ''' </summary>
  Private Sub ScaleFitArguments(ByRef arguments As FitArgument())

    Dim i As Integer
    Dim j As Integer
    Dim sv As Double

    ' sv is only set when s1 is reached, so s1 must come before s2 in the array for the division
    ' to use it.
    For i = 0 To arguments.Length - 1

      ' Every s1 value becomes 1, so its scale below is 1.
      If arguments(i).name.Equals("s1") = True Then
        sv = arguments(i).fitVariable(0)
        For j = 0 To arguments(i).fitVariable.Length - 1
          arguments(i).fitVariable(j) = 1
        Next
      End If

      ' s2 becomes relative to the original first s1 value.
      If arguments(i).name.Equals("s2") = True Then
        For j = 0 To arguments(i).fitVariable.Length - 1
          arguments(i).fitVariable(j) = arguments(i).fitVariable(j) / sv
        Next
      End If

      ' The first value is the divisor for every value of the argument, so values of the same
      ' argument keep their ratios.
      Dim scale As Double = arguments(i).fitVariable(0)

      ' Scale
      If scale = 0 Then
        ' if scale is 0 set it to 1
        scale = 1
      End If
      ' FitCurves multiplies results by this scale to return them to real units.
      arguments(i).scale = scale

      For j = 0 To arguments(i).fitVariable.Length - 1
        arguments(i).fitVariable(j) = arguments(i).fitVariable(j) / scale
      Next
    Next

  End Sub

  ' Function that parses the Concentration and adds a curve extension with an arrayList with each concentration
  ' new arraylist for each concentration change that contains the incentration and the usefull data usefull data
  Private Function CreateFitCurves() As ArrayList

    ' Builds one CurveXYC per visible data curve, holding x, y and both ligand concentrations in
    ' force at each point. Extra points with undefined y mark every concentration step, so the
    ' fitter sees the jumps.
    Dim fittedCurves As New ArrayList
    Dim changes1 As ArrayList
    Dim changes2 As ArrayList
    Dim tmpC1 As Double
    Dim tmpC2 As Double
    Dim newFitCurve As CurveXYC = New CurveXYC
    Dim dataCurve As Curve
    Dim time1 As Double
    Dim time2 As Double
    Dim i As Integer
    Dim change1Index As Integer
    Dim change2Index As Integer
    Dim tmpY As Double

    ' Temporary change to sec while creating the fitting curves
    Dim oldUnit As Run.XAxisUnits = XAxisUnit
    ' The x values must be in seconds to match the stored change times. The previous unit is
    ' restored before returning.
    SetXAXisUnit(Run.XAxisUnits.Seconds)

    ' Walks all data curves and skips invisible ones, the same visible order GetStartValueArray
    ' used for per-curve start values.
    For Each dataCurve In _curves
      changes1 = CType(_concentrationChanges1.Item(dataCurve.Name), ArrayList)
      changes2 = CType(_concentrationChanges2.Item(dataCurve.Name), ArrayList)

      tmpC1 = 0
      tmpC2 = 0

      ' Curves with no concentration lists still work, since the sentinel keeps their
      ' concentrations at 0.
      If dataCurve.Visible = True Then
        newFitCurve = New CurveXYC
        newFitCurve.id = dataCurve.Name
        ' Only curves in the per-set table get a subSetID.
        If _perSetHash.ContainsKey(dataCurve.Name) Then
          newFitCurve.subSetID = CInt(_perSetHash(dataCurve.Name))
        End If

        ' Add all data to fittedcurves object
        change1Index = 0
        ' Double.MaxValue means no more changes, so no x value can match it.
        time1 = Double.MaxValue
        If Not changes1 Is Nothing AndAlso changes1.Count > 0 Then
          time1 = CType(changes1(change1Index), ConcentrationChange).TimePoint
        End If

        change2Index = 0
        time2 = Double.MaxValue
        If Not changes2 Is Nothing AndAlso changes2.Count > 0 Then
          time2 = CType(changes2(change2Index), ConcentrationChange).TimePoint
        End If

        ' Each data point can consume at most one change per ligand.
        For i = 0 To dataCurve.XArray.Length - 1

          ' Concentration change 1
          If dataCurve.XArray(i) = time1 Then
            ' concentration change time
            ' remove concentration change line
            ' The point is added last to make the clipping work
            If i > 0 Then
              ' Adds a point just before the change time, one thousandth of the sample step
              ' earlier, with undefined y and the old concentration. For x = 10 after 9, the point
              ' sits at 9.999 and the new concentration starts at 10.
              newFitCurve.Add(dataCurve.XArray(i) - (dataCurve.XArray(i) - dataCurve.XArray(i - 1)) / 1000, _fitter.GetUndefinedValue, tmpC1)
            End If

            ' Update concentration change
            ' Add change points
            tmpC1 = CType(changes1(change1Index), ConcentrationChange).Concentration
            ' new data row
            change1Index += 1
            ' Moves on to the next change time, or to the sentinel when the list is used up.
            If change1Index <= changes1.Count - 1 Then
              time1 = CType(changes1(change1Index), ConcentrationChange).TimePoint
            Else
              time1 = Double.MaxValue
            End If

          ElseIf dataCurve.XArray(i) > time1 Then

            ' Add change points
            tmpC1 = CType(changes1(change1Index), ConcentrationChange).Concentration
            ' The change fell between two samples, so a point at the exact change time carries the
            ' new concentration with undefined y.
            newFitCurve.Add(time1, _fitter.GetUndefinedValue, tmpC1)
            ' new data row
            change1Index += 1
            If change1Index <= changes1.Count - 1 Then
              time1 = CType(changes1(change1Index), ConcentrationChange).TimePoint
            Else
              time1 = Double.MaxValue
            End If
          End If

          ' Concentration change 2
          If dataCurve.XArray(i) = time2 Then
            ' concentration change time
            ' remove concentration change line
            ' The point is added last to make the clipping work
            If i > 0 Then
              ' The same boundary point for ligand 2, carrying its old concentration.
              newFitCurve.Add(dataCurve.XArray(i) - (dataCurve.XArray(i) - dataCurve.XArray(i - 1)) / 1000, _fitter.GetUndefinedValue, tmpC2)
            End If
            tmpC2 = CType(changes2(change2Index), ConcentrationChange).Concentration
            ' new data row
            change2Index += 1
            If change2Index <= changes2.Count - 1 Then
              time2 = CType(changes2(change2Index), ConcentrationChange).TimePoint
            Else
              time2 = Double.MaxValue
            End If
          ElseIf dataCurve.XArray(i) > time2 Then
            ' Add change points
            tmpC2 = CType(changes2(change2Index), ConcentrationChange).Concentration
            newFitCurve.Add(time2, _fitter.GetUndefinedValue, tmpC2)
            ' new data row
            change2Index += 1
            If change2Index <= changes2.Count - 1 Then
              time2 = CType(changes2(change2Index), ConcentrationChange).TimePoint
            Else
              time2 = Double.MaxValue
            End If
          End If

          ' set y data
          If dataCurve.YArray(i) = Double.MaxValue Then
            ' Double.MaxValue in the data marks a missing y, which is passed to the fitter as its
            ' undefined value.
            tmpY = _fitter.GetUndefinedValue
          Else
            tmpY = dataCurve.YArray(i)
          End If

          ' Set curve value
          newFitCurve.Add(dataCurve.XArray(i), tmpY, tmpC1, tmpC2)

        Next

        ' Only visible curves reach the fitter.
        fittedCurves.Add(newFitCurve)

      End If

    Next

    ' Change back unit
    SetXAXisUnit(oldUnit)

    ' The x unit has been restored by the time the list is returned.
    Return fittedCurves

  End Function

  ''' <summary>
  ''' Returns a clone of the configured default for the model and argument, so callers can change it
  ''' without touching the configuration. It returns False when the section, the model entry or the
  ''' argument entry is missing.
  ''' </summary>
  Private Function GetConfigParameters(ByVal model As CompetitionFitModel, ByVal argumentName As String, ByRef defaultFitParameters As DefaultFitParameter) As Boolean

    ' look in config
    If _configuration Is Nothing Then
      Return False
    End If

    ' The model key is the enum member name.
    Dim modelHash As Hashtable = CType(_configuration(model.ToString), Hashtable)
    If modelHash Is Nothing Then
      Return False
    End If

    Dim defaultFit As DefaultFitParameter = CType(modelHash(argumentName), DefaultFitParameter)
    If defaultFit Is Nothing Then
      Return False
    End If

    ' found
    defaultFitParameters = CType(defaultFit.Clone, DefaultFitParameter)

    Return True

  End Function

  ''' <summary>
  ''' Unpacks the configured default into a value text, a scope and allowNegative. The value text is
  ''' later read by GetNumericalValue.
  ''' </summary>
  Private Function GetConfigParameters(ByVal model As CompetitionFitModel, ByVal argumentName As String, ByRef valueType As String, ByRef scope As FitArgument.FitArgumentType, ByRef allowNegative As Boolean) As Boolean

    ' look in config
    Dim defaultFitParameters As DefaultFitParameter = Nothing
    ' Returns False and leaves the ByRef outputs unchanged when no configured default exists.
    Dim argumentFound As Boolean = GetConfigParameters(model, argumentName, defaultFitParameters)
    If argumentFound = True Then

      ' found
      valueType = defaultFitParameters.Value
      ' The scope decides whether GetStartValueArray produces one value or one value per visible
      ' curve.
      scope = defaultFitParameters.Scope
      allowNegative = defaultFitParameters.AllowNegative

      Return True
    End If

    Return False

  End Function

  ''' <summary>
  ''' Turns a value text into a start value for one curve. A number string is used as it is.
  ''' Keywords map to the curve's extent, for example "Xmid" with x from 0 to 100 gives 50 and
  ''' "1/Xmid" gives 0.02. Any other text gives NaN.
  ''' </summary>
  Private Function GetNumericalValue(ByVal valueType As String, ByVal dataCurve As Curve) As Double

    Dim value As Double
    ' A numeric text takes priority over the keywords.
    If Global.StringToDouble(valueType, value, True) = True Then
      Return value
    End If

    ' The C keywords use the x extent, the same as the X ones.
    Select Case valueType
      Case "Xmin", "Cmin"
        Return dataCurve.XMin
      Case "Xmax", "Cmax"
        Return dataCurve.XMax
      Case "Xmid", "Cmid"
        Return (dataCurve.XMin + dataCurve.XMax) / 2
      Case "Ymin"
        Return dataCurve.YMin
      Case "Ymax"
        Return dataCurve.YMax
      Case "Ymid"
        Return (dataCurve.YMin + dataCurve.YMax) / 2
      Case "1/Xmid", "1/Cmid"
        Return 1 / ((dataCurve.XMin + dataCurve.XMax) / 2)
      Case "1/Ymid"
        Return 1 / ((dataCurve.YMin + dataCurve.YMax) / 2)
    End Select

    Return Double.NaN

  End Function

  ''' <summary>
  ''' Same keywords as the per-curve overload, evaluated over the combined extent of all data
  ''' curves, visible or not.
  ''' </summary>
  Private Function GetNumericalValue(ByVal valueType As String) As Double

    Dim maxX As Double = Double.MinValue
    Dim minX As Double = Double.MaxValue
    Dim maxY As Double = Double.MinValue
    Dim minY As Double = Double.MaxValue
    Dim value As Double
    Dim dataCurve As Curve

    ' A numeric text is returned before any curve is examined.
    If Global.StringToDouble(valueType, value, True) = True Then
      Return value
    End If

    ' With no data curves, the minimum and maximum stay at their opposite extremes, so the derived
    ' values are not meaningful.
    For Each dataCurve In Curves(True)
      If dataCurve.XMax > maxX Then
        maxX = dataCurve.XMax
      End If
      If dataCurve.XMin < minX Then
        minX = dataCurve.XMin
      End If
      If dataCurve.YMax > maxY Then
        maxY = dataCurve.YMax
      End If
      If dataCurve.YMin < minY Then
        minY = dataCurve.YMin
      End If
    Next

    Select Case valueType
      Case "Xmin", "Cmin"
        Return minX
      Case "Xmax", "Cmax"
        Return maxX
      Case "Xmid", "Cmid"
        Return (minX + maxX) / 2
      Case "Ymin"
        Return minY
      Case "Ymax"
        Return maxY
      Case "Ymid"
        Return (minY + maxY) / 2
      Case "1/Xmid", "1/Cmid"
        Return 1 / ((minX + maxX) / 2)
      Case "1/Ymid"
        Return 1 / ((minY + maxY) / 2)
    End Select

    Return Double.NaN

  End Function

  ''' <summary>
  ''' Builds the fitVariable array for a scope: one value for Global, one value per visible data
  ''' curve for the other scopes.
  ''' </summary>
  Private Function GetStartValueArray(ByVal scope As FitArgument.FitArgumentType, ByVal valueType As String) As Double()

    Dim startValues() As Double = Nothing
    Dim dataCurve As Curve
    Dim i As Integer

    ' Use value 
    Select Case scope
      ' A Global value uses the extent of all data curves.
      Case FitArgumentType.Global
        ReDim startValues(0)
        startValues(0) = GetNumericalValue(valueType)

      Case FitArgumentType.Local, FitArgumentType.Constant, FitArgumentType.PerSet
        ' The array length must equal the number of visible curves so that it lines up with the
        ' fit curves.
        ReDim startValues(VisibleCurves(True).Count - 1)
        i = 0
        For Each dataCurve In VisibleCurves(True)
          ' Copy curve value
          startValues(i) = GetNumericalValue(valueType, dataCurve)
          ' Each visible curve gets its own set index, its position. Hashtable.Add throws if the
          ' curve is already present, so ClearPerSetIds must run before the table is rebuilt.
          If scope = FitArgumentType.PerSet Then
            _perSetHash.Add(dataCurve.Name, i)
          End If
          i = i + 1
        Next

    End Select

    Return startValues

  End Function

  ''' <summary>
  ''' Reports the largest YMax and the number of visible data curves. With no visible curve, yMax
  ''' becomes 0 instead of Double.MinValue.
  ''' </summary>
  Private Sub GetCurveSetData(ByRef yMax As Double, ByRef numberOfCurves As Integer)

    yMax = Double.MinValue
    numberOfCurves = 0

    Dim dataCurve As Curve
    For Each dataCurve In Curves(True)
      If dataCurve.Visible = True Then
        If dataCurve.YMax > yMax Then
          yMax = dataCurve.YMax
        End If
        numberOfCurves += 1
      End If
    Next

    ' No visible data
    If yMax = Double.MinValue Then
      yMax = 0
    End If

  End Sub

  ''' <summary>
  ''' Resets every collection and flag to an empty, unfitted state. The fit arguments are left for
  ''' Update or FitModel to create.
  ''' </summary>
  Private Sub Initalize()

    _fittedKineticCurves = New ArrayList
    _kineticResults = New Hashtable
    _concentrationChanges1 = New Hashtable
    _concentrationChanges2 = New Hashtable
    _hasResults = False

    _perSetHash = New Hashtable
    _showResiduals = False
    _residualCurves = New ArrayList
    ' Signal values start at 1 and 0, the same pair SignalPropertyValue forces for the
    ' self-competition model.
    _signalPropertyValue1 = 1
    _signalPropertyValue2 = 0

    _showErrors = False

  End Sub

  ''' <summary>
  ''' Builds a single summary row. The first cell is the display name, followed by one cell per
  ''' result position, with cells joined by "@" and split at the end. Global results print once,
  ''' Local and Constant results join all curves' values with "; ", and PerSet results print once
  ''' per set index.
  ''' </summary>
  Private Function CreateSummaryDataTable() As DataTable

    Dim dt As New DataTable("result")

    Dim entry As DictionaryEntry
    Dim results As ArrayList
    Dim rCount As Integer
    Dim cName As String = Nothing

    ' Without results, the table has no columns and no rows.
    If _hasResults = True Then
      dt.Columns.Add(New DataColumn("Evaluation", GetType(String)))

      Dim headerDone As Boolean = False
      Dim tmpStr As String
      Dim myResult As Result
      Dim added As New ArrayList
      Dim perSetId As Integer
      Dim resultsCount As Integer

      ' "@" separates the cells, so the display name becomes the first cell.
      tmpStr = DisplayName & "@"
      rCount = 0
      ' rCount walks result positions. Every curve's list must have the same length, since
      ' resultsCount comes from the last list read.
      Do
        ' Add the argument name once
        For Each entry In _kineticResults
          results = CType(entry.Value, ArrayList)
          resultsCount = results.Count
          ' Each curve's list is read at the same position, which relies on every list having the
          ' same layout.
          myResult = CType(results.Item(rCount), Result)

          ' The column header is taken from the first curve's result at this position.
          If headerDone = False Then
            If myResult.HasUnit = True Then
              cName = String.Format("{0} ({1})", myResult.Name, myResult.Unit)
            Else
              cName = myResult.Name
            End If
            dt.Columns.Add(New DataColumn(cName, GetType(String)))
            headerDone = True
          End If

          Select Case myResult.ResultScope
            Case Result.Scope.Global
              If UseScientificNotation(myResult.Name) Then
                tmpStr &= myResult.Value.ToString(Global._preferences.NumberFormatScientific)
              Else
                tmpStr &= myResult.Value.ToString(Global._preferences.NumberFormat)
              End If
              ' A Global value is identical for all curves, so only the first curve's value is
              ' printed.
              Exit For
            Case Result.Scope.Local
              If UseScientificNotation(myResult.Name) Then
                tmpStr &= myResult.Value.ToString(Global._preferences.NumberFormatScientific) & "; "
              Else
                tmpStr &= myResult.Value.ToString(Global._preferences.NumberFormat) & "; "
              End If
            Case Result.Scope.Constant
              If UseScientificNotation(myResult.Name) Then
                tmpStr &= myResult.Value.ToString(Global._preferences.NumberFormatScientific) & "; "
              Else
                tmpStr &= myResult.Value.ToString(Global._preferences.NumberFormat) & "; "
              End If
            Case Result.Scope.PerSet
              ' The fitted curve name minus the suffix gives the data curve whose set index is
              ' used.
              perSetId = CInt(_perSetHash(CStr(entry.Key).Replace(FITTED_SUFFIX, "")))
              ' Column name plus set index is remembered, so curves sharing a set print one value.
              ' For example, three curves with sets 0, 0 and 1 print two values.
              If added.IndexOf(cName & perSetId.ToString) < 0 Then
                If UseScientificNotation(myResult.Name) Then
                  tmpStr &= myResult.Value.ToString(Global._preferences.NumberFormatScientific) & "; "
                Else
                  tmpStr &= myResult.Value.ToString(Global._preferences.NumberFormat) & "; "
                End If
                added.Add(cName & perSetId.ToString)
              End If
          End Select
        Next

        ' Removes the trailing separator left after the last value.
        If tmpStr.LastIndexOf("; ") = tmpStr.Length - 2 Then
          tmpStr = tmpStr.Substring(0, tmpStr.Length - 2)
        End If
        tmpStr &= "@"
        headerDone = False
        rCount += 1
      Loop While rCount < resultsCount
      ' The last "@" is dropped before splitting, so the number of cells matches the columns.
      dt.Rows.Add(tmpStr.Substring(0, tmpStr.Length - 1).Split("@"c))

    End If

    Return dt

  End Function

  '  Get rtf table containing the evaluation result
  Private Function GetRTFResultTables() As String

    ' The same result table used for printing, rendered as RTF.
    Dim resultTable As DataTable = CreateResultDataTable()

    Return PrintTools.BuildTableRTF(resultTable, True, False)

  End Function

  ''' <summary>
  ''' Splits the result columns into several print tables when they do not fit across the page,
  ''' repeating the curve-name column in each. For example, widths [100, 300, 300, 200] give one
  ''' table with columns 1–2 and a second with column 3.
  ''' </summary>
  Private Function GetStampaResultTables() As ArrayList

    Dim tables As New ArrayList
    Dim items As Integer = 0

    Dim resultTable As DataTable = CreateResultDataTable()
    ' widths(0) is the curve-name column, which every table includes.
    Dim widths As Integer() = PrintTools.CalculatePrintColumnWidths(resultTable)

    ' Kinetic values starts always at col 1
    ' Kinetic values ends always at last col
    Dim startCol As Integer = 1
    ' Width of page
    Dim totalWidth As Integer = 0
    Dim colCount As Integer
    For colCount = 1 To resultTable.Columns.Count - 1
      ' A new table starts when the name column, the columns already taken and this column
      ' together would pass 727.
      If widths(0) + totalWidth + widths(colCount) > 727 Then

        ' Attach table to printout
        tables.Add(CreateStampaResultTable(items, resultTable, widths, startCol, colCount - 1))
        ' next table
        items += 1
        ' Set width to header
        startCol = colCount
        ' Reset width
        totalWidth = 0
      End If
      ' The column that caused the break becomes the first width of the next table.
      totalWidth += widths(colCount)
    Next

    ' Add last table
    tables.Add(CreateStampaResultTable(items, resultTable, widths, startCol, colCount - 1))

    ' After the loop, colCount equals the column count, so the last table ends at the final
    ' column.
    Return tables

  End Function

  ''' <summary>
  ''' Builds the column layout for one print table. Data-table column indices are shifted down by
  ''' one because column 0 holds the curve name and has no Result. Headers come from the first
  ''' curve's result list.
  ''' </summary>
  Private Function CreateStampaResultTable(ByVal tableNumber As Integer, ByVal dt As DataTable, ByVal widths As Integer(), ByVal startCol As Integer, ByVal endCol As Integer) As System.Xml.XmlElement

    ' Create the column information
    Dim c As Integer
    Dim colName As String
    ' Entry 0 is always the curve-name column, and the result columns follow from entry 1.
    Dim cols(1) As PrintTools.TableColumn

    cols(0).name = _PRINT_COLUMN_CURVE_NAME
    cols(0).label = EXPORT_CURVE_NAME
    cols(0).width = widths(0)
    cols(0).align = "Left"

    ' startCol = 1 resresents the first col in result data table 
    ' here the first col in the result excel spreed sheet is 0 = Evaluation
    startCol -= 1

    ' The end col (if last table) is the last column in the result data table (the last curve)
    endCol -= 1

    Dim tableCounter As Integer = 1
    Dim results As ArrayList
    Dim colResult As Result

    For Each results In _kineticResults.Values

      ' One entry per result column in the range plus the name column. For the range 3..3, the
      ' range becomes 2..2 after the shift and cols gets two entries.
      ReDim Preserve cols(endCol - startCol + 1)

      ' c is a result-list index here, so results(c) gives the Result shown in data-table column c
      ' + 1.
      For c = startCol To endCol
        colResult = CType(results(c), Result)
        If colResult.HasUnit = True Then
          colName = String.Format("{0} ({1})", colResult.Name, colResult.Unit)
        Else
          colName = colResult.Name
        End If

        cols(tableCounter).name = colName
        cols(tableCounter).label = colName
        ' Adding one back gives the data-table column index used for widths.
        cols(tableCounter).width = widths(c + 1)
        cols(tableCounter).align = "Right"
        tableCounter += 1
      Next

      ' Only the first curve's list is needed, because every curve's list has the same layout.
      Exit For

    Next

    Return PrintTools.CreateStampaTable(_PRINT_TABLE_NAME & tableNumber, 50, 550, 727, 25, _PRINT_TABLE_NAME, "", cols, Color.Black)

  End Function


  ''' <summary>
  ''' The print data is the single result table wrapped in a list.
  ''' </summary>
  Private Function GetStampaResultValues() As ArrayList

    Dim data As New ArrayList

    ' print datatable
    Dim dt As DataTable = CreateResultDataTable()
    data.Add(dt)

    Return data

  End Function

  ''' <summary>
  ''' Builds one row per fitted curve: the curve name, then every Result formatted by
  ''' UseScientificNotation, with "(±error)" added when errors are shown. The columns are created
  ''' from the first curve's list only.
  ''' </summary>
  Private Function CreateResultDataTable() As DataTable

    Dim dt As New DataTable(_PRINT_TABLE_NAME)
    Dim curveResults As DictionaryEntry
    ' Cleared after the first row, so later curves only add row values.
    Dim addedColumns As Boolean = True
    Dim colName As String
    Dim results As Result
    Dim resultTextList As ArrayList
    Dim resultText As String
    Dim rowList As New ArrayList

    dt.Columns.Add(New DataColumn(_PRINT_COLUMN_CURVE_NAME))

    ' each curve row
    For Each curveResults In _kineticResults
      ' The first cell is the fitted curve name.
      rowList = New ArrayList
      rowList.Add(CStr(curveResults.Key))
      resultTextList = CType(curveResults.Value, ArrayList)


      ' Create value names
      For Each results In resultTextList
        ' Column headers include the unit in parentheses when the result has one.
        If addedColumns = True Then

          ' get column header names
          If results.HasUnit = True Then
            colName = String.Format("{0} ({1})", results.Name, results.Unit)
          Else
            colName = results.Name
          End If
          dt.Columns.Add(New DataColumn(colName))
        End If

        ' Errors always use the scientific format, even when the value itself does not.
        If UseScientificNotation(results.Name) = True Then
          resultText = results.Value.ToString(Global._preferences.NumberFormatScientific)
          If _showErrors = True AndAlso results.HasErrorMeasure = True Then
            resultText = String.Format("{0} (±{1})", resultText, results.ErrorMeasure.ToString(Global._preferences.NumberFormatScientific))
          End If
          rowList.Add(New DataColumn(resultText))
        Else
          resultText = results.Value.ToString(Global._preferences.NumberFormat)
          If _showErrors = True AndAlso results.HasErrorMeasure = True Then
            resultText = String.Format("{0} (±{1})", resultText, results.ErrorMeasure.ToString(Global._preferences.NumberFormatScientific))
          End If
          rowList.Add(New DataColumn(resultText))
        End If

      Next

      addedColumns = False

      ' Each row's value count must match the columns made from the first curve.
      dt.Rows.Add(rowList.ToArray)

    Next

    Return dt

  End Function

  ''' <summary>
  ''' Adds, for each visible data curve that has a fitted partner, a residual curve equal to the
  ''' data curve minus its fit. Each residual uses the data curve's color and is appended to the
  ''' existing list.
  ''' </summary>
  Private Sub CalculateResiduals()

    Dim dataCurve As Curve
    Dim fitCurve As Curve
    Dim resCurve As Curve

    ' Create residual curves
    For Each dataCurve In Curves(True)
      If dataCurve.Visible = True Then
        ' The fit is found by data curve name plus the suffix. Curves that were not fitted get no
        ' residual.
        fitCurve = GetCurve(dataCurve.Name & FITTED_SUFFIX)
        If Not fitCurve Is Nothing Then
          ' The result keeps the data curve's name with " residual" added, so it does not collide
          ' with the fitted or data names.
          resCurve = dataCurve.Subtract(dataCurve.Name & " residual", fitCurve)
          resCurve.Description = dataCurve.Name & " fit residual"
          resCurve.ZedGraphColor = dataCurve.ZedGraphColor
          _residualCurves.Add(resCurve)
        End If
      End If
    Next

  End Sub

  ''' <summary>
  ''' Clears both flags, which ends the wait loop in FitCurves without storing any results.
  ''' </summary>
  Private Sub _fitter_Aborted(ByVal msg As String) Handles _fitter.Aborted

    Try
      ' Cleared first so that the waiting loop ends.
      _doingFit = False
      _fitResults = False
    Catch ex As Exception
      OnException(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Marks the fit as successful whether or not the fitter reports convergence. The converged flag
  ''' and results text are not used.
  ''' </summary>
  Private Sub _fitter_Finished(ByVal converged As Boolean, ByVal results As String) Handles _fitter.Finished

    _doingFit = False
    ' Read by FitCurves right after the wait loop ends.
    _fitResults = True

  End Sub

  ' Event that is receiving the fit progress
  Private Sub _fitter_Progress(ByVal iteration As Integer, ByVal chi2 As Double, ByVal progress As String) Handles _fitter.Progress

    ' A Static local keeps its value between events, so the progress position cycles 0 to 99
    ' across iterations and fits.
    Static count As Integer

    ' Only the text before the first "|" is shown as the operation.
    _progressForm.ProgressOperationThreadSafe(progress.Split("|"c)(0))
    _progressForm.ProgressThreadSafe(count)
    count += 1


    ' Wraps the counter at 100 so the progress position restarts from 0.
    If count = 100 Then
      count = 0
    End If
    ' Keeps the dialog responsive while progress events arrive.
    Application.DoEvents()

  End Sub

  ''' <summary>
  ''' The first press asks the fitter to stop after the current iteration and relabels the button. A
  ''' later press asks for confirmation and then aborts the fit, which leads to the Aborted handler
  ''' and no results.
  ''' </summary>
  Private Sub _progressForm_Abort() Handles _progressForm.Abort

    Try
      ' The button text records which stage the user is in.
      If _progressForm.ProgressAbortButtonText = "Stop" Then
        _fitter.FitStop()
        _progressForm.ProgressOperation = "Waiting for the current iteration to finish..."
        _progressForm.ProgressAbortButtonText = "Abort"
      Else
        ' Aborting discards the fit, so it is only done after the user confirms.
        If MsgBox("The fit will be aborted and no result obtained." & ControlChars.Lf & _
                  "Do you want to abort the fit?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TraceDrawer") = _
           MsgBoxResult.Yes Then
          _fitter.FitAbort()
          _progressForm.ProgressOperation = "Aborting the fit process..."
        End If
      End If

    Catch ex As Exception
      OnException(ex)
    End Try

  End Sub

#End Region

End Class
